Imports System.Globalization
Imports System.Runtime.CompilerServices

''' <summary>
''' The program's texts in its five languages. Texts are looked up by key; bound controls and
''' OnChange actions follow a change of language at once.
''' </summary>
Public NotInheritable Class Loc
    Private Shared ReadOnly _texts As New Dictionary(Of AppLanguage, Dictionary(Of String, String))
    Private Shared _language As AppLanguage = AppLanguage.English
    Private Shared _culture As CultureInfo = CultureFor(AppLanguage.English)

    ''' <summary>
    ''' The table holds its owners weakly, so an action that refers to its own control does not
    ''' keep that control alive. The list exists only because the table cannot be enumerated.
    ''' </summary>
    Private Shared ReadOnly _actions As New ConditionalWeakTable(Of Object, List(Of Action))
    Private Shared ReadOnly _owners As New List(Of WeakReference)

    ''' <summary>Raised after every bound text and OnChange action has followed a change.</summary>
    Public Shared Event LanguageChanged As EventHandler

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Language As AppLanguage
        Get
            Return _language
        End Get
    End Property

    Public Shared ReadOnly Property Culture As CultureInfo
        Get
            Return _culture
        End Get
    End Property

    ''' <summary>
    ''' The text for key in the current language, else in English, else the key itself.
    ''' </summary>
    Public Shared Function T(key As String) As String
        Dim text As String = Nothing
        If TextsFor(_language).TryGetValue(key, text) OrElse TextsFor(AppLanguage.English).TryGetValue(key, text) Then Return text
        Return key
    End Function

    Public Shared Function F(key As String, ParamArray args() As Object) As String
        Return String.Format(_culture, T(key), args)
    End Function

    Public Shared Sub SetLanguage(lang As AppLanguage)
        _language = lang
        _culture = CultureFor(lang)
        ' Owners that are gone or disposed are dropped instead of called.
        For Each owner In _owners.ToList()
            Dim target = owner.Target
            Dim list As List(Of Action) = Nothing
            If target Is Nothing OrElse IsDisposed(target) OrElse Not _actions.TryGetValue(target, list) Then
                _owners.Remove(owner)
                Continue For
            End If
            For Each action In list.ToList()
                action()
            Next
        Next
        RaiseEvent LanguageChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Reads a code such as "fr" or a name such as "French", in any letter case; anything else is
    ''' English.
    ''' </summary>
    Public Shared Function Parse(text As String) As AppLanguage
        Dim value = If(text, "").Trim()
        For Each lang As AppLanguage In [Enum].GetValues(GetType(AppLanguage))
            If String.Equals(value, lang.ToString(), StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, CodeFor(lang), StringComparison.OrdinalIgnoreCase) Then Return lang
        Next
        Return AppLanguage.English
    End Function

    ''' <summary>The language's name in itself, for the language pickers.</summary>
    Public Shared Function NativeName(lang As AppLanguage) As String
        Select Case lang
            Case AppLanguage.French : Return "Français"
            Case AppLanguage.Spanish : Return "Español"
            Case AppLanguage.German : Return "Deutsch"
            Case AppLanguage.Italian : Return "Italiano"
            Case Else : Return "English"
        End Select
    End Function

    Public Shared Sub Bind(c As Control, key As String)
        OnChange(c, Sub() c.Text = T(key))
    End Sub

    Public Shared Sub Bind(item As ToolStripItem, key As String)
        Register(item, Sub() item.Text = T(key))
    End Sub

    Public Shared Sub BindTip(tip As ToolTip, c As Control, key As String)
        OnChange(c, Sub() tip.SetToolTip(c, T(key)))
    End Sub

    ''' <summary>Fills the items with the texts of keys, keeping the selection on a refill.</summary>
    Public Shared Sub BindItems(combo As ComboBox, keys() As String)
        OnChange(combo, Sub()
                            Dim selected = combo.SelectedIndex
                            combo.Items.Clear()
                            combo.Items.AddRange(keys.Select(Function(k) CObj(T(k))).ToArray())
                            If selected >= 0 AndAlso selected < combo.Items.Count Then combo.SelectedIndex = selected
                        End Sub)
    End Sub

    ''' <summary>Runs action now and after each change of language while the control lives.</summary>
    Public Shared Sub OnChange(c As Control, action As Action)
        Register(c, action)
    End Sub

    Private Shared Sub Register(owner As Object, action As Action)
        action()
        Dim list As List(Of Action) = Nothing
        If Not _actions.TryGetValue(owner, list) Then
            list = New List(Of Action)
            _actions.Add(owner, list)
            _owners.Add(New WeakReference(owner))
        End If
        list.Add(action)
    End Sub

    Private Shared Function IsDisposed(owner As Object) As Boolean
        Dim c = TryCast(owner, Control)
        If c IsNot Nothing Then Return c.IsDisposed
        Dim item = TryCast(owner, ToolStripItem)
        Return item IsNot Nothing AndAlso item.IsDisposed
    End Function

    Private Shared Function CodeFor(lang As AppLanguage) As String
        Select Case lang
            Case AppLanguage.French : Return "fr"
            Case AppLanguage.Spanish : Return "es"
            Case AppLanguage.German : Return "de"
            Case AppLanguage.Italian : Return "it"
            Case Else : Return "en"
        End Select
    End Function

    Private Shared Function CultureFor(lang As AppLanguage) As CultureInfo
        Select Case lang
            Case AppLanguage.French : Return New CultureInfo("fr-FR")
            Case AppLanguage.Spanish : Return New CultureInfo("es-ES")
            Case AppLanguage.German : Return New CultureInfo("de-DE")
            Case AppLanguage.Italian : Return New CultureInfo("it-IT")
            Case Else : Return New CultureInfo("en-GB")
        End Select
    End Function

    ''' <summary>
    ''' One embedded file per language, read on first use: a line per key, "key=text", where \n
    ''' stands for a line break.
    ''' </summary>
    Private Shared Function TextsFor(lang As AppLanguage) As Dictionary(Of String, String)
        Dim texts As Dictionary(Of String, String) = Nothing
        If _texts.TryGetValue(lang, texts) Then Return texts
        texts = New Dictionary(Of String, String)
        Using stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream($"Texts.{CodeFor(lang)}.txt")
            If stream IsNot Nothing Then
                Using reader As New IO.StreamReader(stream, Text.Encoding.UTF8)
                    Do
                        Dim line = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        Dim cut = line.IndexOf("="c)
                        If cut > 0 Then texts(line.Substring(0, cut)) = line.Substring(cut + 1).Replace("\n", Environment.NewLine)
                    Loop
                End Using
            End If
        End Using
        _texts(lang) = texts
        Return texts
    End Function
End Class
