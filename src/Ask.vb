' Wraps MessageBox so every standard prompt shows text formatted through Loc.F from a resource key
' and its arguments, under the fixed caption "PC Sunscreen". The boolean helpers return True only
' for Yes, while YesNoCancel hands back the raw DialogResult for three-way choices. Text builds
' the private TextPromptDialog on the shared DialogBase shell and returns the typed string, or
' Nothing when the dialog closes any way other than OK.
Imports System.Windows.Forms.VisualStyles

''' <summary>Localized standard prompts.</summary>
Public NotInheritable Class Ask
    Private Sub New()
    End Sub

    Public Shared Function YesNo(owner As IWin32Window, messageKey As String, ParamArray args() As Object) As Boolean
        Return MessageBox.Show(owner, Loc.F(messageKey, args), "PC Sunscreen",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Like YesNo, but with a warning icon and No as the default button, so pressing Enter on this
    ''' prompt declines.
    ''' </summary>
    Public Shared Function YesNoWarning(owner As IWin32Window, messageKey As String, ParamArray args() As Object) As Boolean
        Return MessageBox.Show(owner, Loc.F(messageKey, args), "PC Sunscreen",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                               MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    Public Shared Function YesNoCancel(owner As IWin32Window, messageKey As String, ParamArray args() As Object) As DialogResult
        Return MessageBox.Show(owner, Loc.F(messageKey, args), "PC Sunscreen",
                               MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
    End Function

    Public Shared Sub Info(owner As IWin32Window, messageKey As String, ParamArray args() As Object)
        MessageBox.Show(owner, Loc.F(messageKey, args), "PC Sunscreen", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Shared Sub Warn(owner As IWin32Window, messageKey As String, ParamArray args() As Object)
        MessageBox.Show(owner, Loc.F(messageKey, args), "PC Sunscreen", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Public Shared Sub [Error](owner As IWin32Window, messageKey As String, ParamArray args() As Object)
        MessageBox.Show(owner, Loc.F(messageKey, args), "PC Sunscreen", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>Show a one-line input prompt. Returns Nothing if cancelled.</summary>
    Public Shared Function Text(owner As IWin32Window, titleKey As String,
                                promptKey As String, Optional initial As String = "",
                                Optional password As Boolean = False) As String
        Using dlg As New TextPromptDialog(titleKey, promptKey, initial, password)
            ' The Return inside Using reads Value before the dialog is disposed; Escape, the
            ' Cancel button or closing the window all fall through to Nothing.
            If dlg.ShowDialog(owner) = DialogResult.OK Then Return dlg.Value
        End Using
        Return Nothing
    End Function

    Private NotInheritable Class TextPromptDialog
        Inherits DialogBase

        Private ReadOnly _field As New TextField(False)

        Public ReadOnly Property Value As String
            Get
                Return _field.Text
            End Get
        End Property

        Public Sub New(titleKey As String, promptKey As String, initial As String, password As Boolean)
            SetTitle(titleKey)
            ' This size is in unscaled pixels; DialogBase scales the whole form once when it
            ' loads.
            ClientSize = New Size(440, 230)

            Dim column = Ui.Column(0)
            column.Dock = DockStyle.Fill
            column.Controls.Add(Ui.Label(promptKey, False))
            _field.Width = 380
            _field.Text = initial
            _field.Box.UseSystemPasswordChar = password
            column.Controls.Add(_field)
            Body.Controls.Add(column)

            ' The footer flows right to left, so OK, added first, ends up rightmost.
            Dim okButton = AddFooterButton("common.ok", ButtonKind.Primary)
            Dim cancelBtn = AddFooterButton("common.cancel", ButtonKind.Secondary)
            ' With DialogResult set, a click closes the modal dialog with that result;
            ' AcceptButton and CancelButton map Enter and Escape to the same buttons.
            okButton.DialogResult = DialogResult.OK
            cancelBtn.DialogResult = DialogResult.Cancel
            AcceptButton = okButton
            CancelButton = cancelBtn

            ' Focus waits for Shown because the text box cannot take focus until the form is
            ' visible.
            AddHandler Shown, Sub() _field.Box.Focus()
        End Sub
    End Class
End Class
