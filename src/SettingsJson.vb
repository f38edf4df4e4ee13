' Json persistence for the settings folder, built on the System.Text.Json
' document model with a reflection walk over public fields and settable
' properties (members marked [System.Text.Json.Serialization.JsonIgnore]
' are skipped).
'
' The read keeps each value only if it can be turned into its target member's
' type, so a damaged value, a setter that throws, or a collection with junk
' slots ends up with all or part of its default instead of taking the whole
' file down with it.

Imports System.Reflection
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization

''' <summary>
''' Converts settings objects to and from indented JSON text, and saves text to disk without leaving
''' a half-written file. Write builds a JsonObject through WriteObject and ToNode, which recurse
''' into lists and nested classes. Read parses the text and rebuilds the object through ReadObject
''' and FromNode, which follow the same recursion. Members gives both directions the same member
''' list, so every name written is the name looked up on read. WriteFileSafely and
''' SetAsideDamagedFile are separate file helpers and keep no state between calls.
''' </summary>
Public NotInheritable Class SettingsJson
    ''' <summary>
    ''' Numbers, dates and rectangles are formatted and parsed with the invariant culture so a file
    ''' written under one locale reads back under another, e.g. 1.5 never becomes "1,5".
    ''' </summary>
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    ''' <summary>
    ''' The private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Write(obj As Object) As String
        Return WriteObject(obj).ToJsonString(New JsonSerializerOptions With {
                   .WriteIndented = True,
                   .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
    End Function

    Public Shared Function Read(Of T As New)(json As String) As T
        ' Trailing commas and comments are accepted. A root that is not an object (an array, a
        ' bare value, or the literal null, which parses to Nothing) gives a fresh T with all
        ' defaults. Malformed text is not caught here, so JsonNode.Parse throws a JsonException to
        ' the caller.
        Dim root = TryCast(JsonNode.Parse(json, Nothing, New JsonDocumentOptions With {.AllowTrailingCommas = True, .CommentHandling = JsonCommentHandling.Skip}), JsonObject)
        If root Is Nothing Then
            Return New T
        End If

        Return DirectCast(ReadObject(root, GetType(T)), T)
    End Function

    ''' <summary>
    ''' MemberType, GetMember and SetMember assume m is a FieldInfo or a PropertyInfo, which holds
    ''' for everything Members yields.
    ''' </summary>
    Private Shared Function MemberType(m As Reflection.MemberInfo) As Type
        If TypeOf m Is Reflection.FieldInfo Then
            Return DirectCast(m, Reflection.FieldInfo).FieldType
        Else
            Return DirectCast(m, Reflection.PropertyInfo).PropertyType
        End If
    End Function

    Private Shared Function GetMember(m As Reflection.MemberInfo, obj As Object) As Object
        If TypeOf m Is Reflection.FieldInfo Then
            Return DirectCast(m, Reflection.FieldInfo).GetValue(obj)
        Else
            Return DirectCast(m, Reflection.PropertyInfo).GetValue(obj)
        End If
    End Function

    Private Shared Sub SetMember(m As Reflection.MemberInfo, obj As Object, value As Object)
        If TypeOf m Is Reflection.FieldInfo Then
            DirectCast(m, Reflection.FieldInfo).SetValue(obj, value)
        Else
            DirectCast(m, Reflection.PropertyInfo).SetValue(obj, value)
        End If
    End Sub

    Private Shared Function WriteObject(obj As Object) As JsonObject
        Dim o As New JsonObject

        For Each m In Members(obj.GetType())
            ' Each member becomes a key spelled exactly like the member, and a Nothing value is
            ' stored as JSON null.
            o(m.Name) = ToNode(GetMember(m, obj))
        Next

        Return o
    End Function

    Private Shared Function ReadObject(root As JsonObject, targetType As Type) As Object
        ' The new instance's starting values are the defaults that any missing, null or unreadable
        ' entry falls back to.
        Dim obj As Object = Activator.CreateInstance(targetType)

        For Each m In Members(targetType)
            ' A value that cannot be read or a setter that throws lands in the
            ' catch below, and the member keeps its default.
            Dim node As JsonNode = Nothing

            ' A missing key or an explicit null leaves the member untouched.
            If root.TryGetPropertyValue(m.Name, node) AndAlso node IsNot Nothing Then
                Try
                    Dim value As Object = FromNode(node, MemberType(m))

                    ' FromNode returns Nothing for a type it does not handle or a JSON shape that
                    ' does not fit, such as a number where a list is expected, and the default is
                    ' kept then too.
                    If value IsNot Nothing Then
                        SetMember(m, obj, value)
                    End If
                Catch ex As Exception
                    Log.Warn(String.Format("Settings value '{0}' ignored: {1}", m.Name, ex.Message))
                End Try
            End If
        Next

        Return obj
    End Function

    Private Shared Function IsList(targetType As Type) As Boolean
        ' Only List(Of T) itself counts, so arrays and other collections go to the later branches
        ' of ToNode and FromNode.
        Return targetType.IsGenericType AndAlso targetType.GetGenericTypeDefinition() Is GetType(List(Of ))
    End Function

    Public Shared Sub WriteFileSafely(path As String, text As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Dim tmp As String = path & ".tmp"
        ' Writing to path.tmp first and swapping it in means a crash mid-write leaves the previous
        ' file intact.
        IO.File.WriteAllText(tmp, text)

        ' File.Replace needs an existing target, so the first save moves the temp file instead.
        ' Nothing means no backup copy is kept.
        If IO.File.Exists(path) Then
            IO.File.Replace(tmp, path, Nothing)
        Else
            IO.File.Move(tmp, path)
        End If
    End Sub

    Public Shared Sub SetAsideDamagedFile(path As String, ex As Exception)
        Log.Error("Damaged settings file " & path, ex)

        Try
            ' The file is renamed to path, ".", the local time as yyyyMMdd-HHmmss, then ".bak", so
            ' it no longer blocks the next load. A failed move is only logged, never thrown.
            Dim moved As String = path & "." & DateTime.Now.ToString("yyyyMMdd-HHmmss", Inv) & ".bak"
            IO.File.Move(path, moved)
        Catch ex2 As Exception
            Log.Error("Could not set aside " & path, ex2)
        End Try
    End Sub

    Private Shared Function ToNode(v As Object) As JsonNode
        If v Is Nothing Then
            Return Nothing
        End If

        ' Order matters here: String and List(Of T) are both classes, so they must be tested
        ' before the IsClass case sends v through WriteObject.
        Select Case True
            Case TypeOf v Is String
                Return JsonValue.Create(CStr(v))
            Case TypeOf v Is Boolean
                Return JsonValue.Create(CBool(v))
            Case TypeOf v Is Integer
                Return JsonValue.Create(CInt(v))
            Case TypeOf v Is Long
                Return JsonValue.Create(CLng(v))
            Case TypeOf v Is Single
                Return JsonValue.Create(CSng(v))
            Case TypeOf v Is Double
                Return JsonValue.Create(CDbl(v))
            Case TypeOf v Is Decimal
                Return JsonValue.Create(CDec(v))
            Case TypeOf v Is Date
                Return JsonValue.Create(CDate(v).ToString("o", Inv))
            Case TypeOf v Is [Enum]
                Return JsonValue.Create(v.ToString())
            Case TypeOf v Is Color
                Dim c As Color = CType(v, Color)

                If c.IsEmpty Then
                    Return JsonValue.Create("")
                End If

                ' An opaque color gives "#RRGGBB" and any other gives "#AARRGGBB". For example,
                ' red at alpha 128 has ToArgb &H80FF0000 and gives "#80FF0000", while opaque red
                ' gives "#FF0000".
                Return JsonValue.Create(If(c.A = 255, String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B), "#" & c.ToArgb().ToString("X8", Inv)))
            Case TypeOf v Is Rectangle
                Dim r As Rectangle = CType(v, Rectangle)
                Return JsonValue.Create(String.Format(Inv, "{0},{1},{2},{3}", r.X, r.Y, r.Width, r.Height))
            Case IsList(v.GetType())
                Dim a As New JsonArray()

                For Each item In DirectCast(v, IEnumerable)
                    ' Nothing items become JSON nulls, which FromNode later skips.
                    a.Add(ToNode(item))
                Next

                Return a
            Case v.GetType().IsClass
                Return WriteObject(v)
            Case Else
                Return JsonValue.Create(Convert.ToString(v, Inv))
        End Select
    End Function

    Private Shared Function FromNode(node As JsonNode, targetType As Type) As Object
        If IsList(targetType) Then
            ' A non-array node gives Nothing. Inside an array, null slots and items that throw are
            ' skipped one by one, so [1,"x",3] read as List(Of Integer) gives 1 and 3.
            Dim a = TryCast(node, JsonArray)

            If a Is Nothing Then
                Return Nothing
            End If

            Dim itemType As Type = targetType.GetGenericArguments()(0)
            Dim list As IList = DirectCast(Activator.CreateInstance(targetType), IList)

            For Each item In a
                If item Is Nothing Then
                    Continue For
                End If

                Try
                    Dim v As Object = FromNode(item, itemType)

                    If v IsNot Nothing Then
                        list.Add(v)
                    End If
                Catch ex As Exception
                    Log.Warn(String.Format("Settings list item ignored: {0}", ex.Message))
                End Try
            Next

            Return list
        End If

        If TypeOf node Is JsonObject Then
            ' Nested objects are rebuilt only for non-String classes with a public parameterless
            ' constructor, and any other target gives Nothing.
            If targetType.IsClass AndAlso targetType IsNot GetType(String) AndAlso targetType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                Return ReadObject(DirectCast(node, JsonObject), targetType)
            End If

            Return Nothing
        End If

        ' Non-string values are read from their JSON text, so 42 becomes "42" and true becomes
        ' "true", letting one set of Parse calls handle quoted and unquoted values.
        Dim s As String = If(node.GetValueKind() = JsonValueKind.String, node.GetValue(Of String)(), node.ToJsonString())

        If targetType Is GetType(String) Then Return s
        ' Boolean.Parse ignores case, so "True" and "true" both work.
        If targetType Is GetType(Boolean) Then Return Boolean.Parse(s)
        ' Parsing through Double (Decimal for Long, which keeps all its digits) accepts "3.0" or
        ' "1e3". CInt rounds half to even, so "2.5" gives 2, and an out-of-range value throws and
        ' the default is kept.
        If targetType Is GetType(Integer) Then Return CInt(Double.Parse(s, Inv))
        If targetType Is GetType(Long) Then Return CLng(Decimal.Parse(s, Globalization.NumberStyles.Float, Inv))
        If targetType Is GetType(Single) Then Return [Single].Parse(s, Inv)
        If targetType Is GetType(Double) Then Return Double.Parse(s, Inv)
        If targetType Is GetType(Decimal) Then Return [Decimal].Parse(s, Inv)
        ' RoundtripKind reads back the "o" text written by ToNode and keeps whether the date was
        ' UTC, local or unspecified.
        If targetType Is GetType(Date) Then Return Date.Parse(s, Inv, Globalization.DateTimeStyles.RoundtripKind)

        If targetType.IsEnum Then
            ' Names match without regard to case, and Enum.Parse also accepts a numeric string
            ' such as "2".
            Return [Enum].Parse(targetType, s, True)
        End If

        If targetType Is GetType(Color) Then
            If s = "" Then
                Return Color.Empty
            ElseIf s.StartsWith("#") Then
                ' The hex digits after "#" are read as a UInt32. With six digits or fewer, alpha
                ' FF is forced in, so "#FF0000" becomes &HFFFF0000, opaque red. Invalid hex
                ' throws, and the member keeps its default.
                Dim argb As UInteger = Convert.ToUInt32(s.Substring(1), 16)

                If s.Length <= 7 Then
                    argb = argb Or &HFF000000UI
                End If

                ' The byte round trip reinterprets the bits rather than converting them, since
                ' values from &H80000000 up would overflow a conversion to Integer.
                Return Color.FromArgb(BitConverter.ToInt32(BitConverter.GetBytes(argb), 0))
            Else
                Return Color.FromName(s)
            End If
        End If

        If targetType Is GetType(Rectangle) Then
            Dim p = s.Split(","c)
            ' Each comma-separated part must parse as an Integer or the whole value throws. A
            ' count other than four, such as "1,2,3", gives Rectangle.Empty.
            Dim nums = p.Select(Function(x) Integer.Parse(x.Trim(), Inv)).ToArray()

            Return If(nums.Length = 4, New Rectangle(nums(0), nums(1), nums(2), nums(3)), Rectangle.Empty)
        End If

        ' Nothing tells the caller to keep the member's default.
        Return Nothing
    End Function

    Private Shared Iterator Function Members(targetType As Type) As IEnumerable(Of Reflection.MemberInfo)
        ' Fields come first, then properties, and Write and Read both walk this same sequence.
        For Each f In targetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            If f.GetCustomAttribute(Of JsonIgnoreAttribute)() IsNot Nothing Then
                Continue For
            End If

            Yield f
        Next

        For Each p In targetType.GetProperties(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
            ' A property needs both accessors and no index parameters to be both read and set
            ' back, so indexers are left out.
            If Not p.CanRead OrElse Not p.CanWrite OrElse p.GetIndexParameters().Length <> 0 Then
                Continue For
            End If

            If p.GetCustomAttribute(Of JsonIgnoreAttribute)() IsNot Nothing Then
                Continue For
            End If

            Yield p
        Next
    End Function
End Class
