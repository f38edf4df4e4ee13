''' <summary>Named Segoe Fluent Icons / MDL2 glyph code points. (Workflow/navigation icons).</summary>
Public NotInheritable Class Glyphs
    ''' <summary>
    ''' These code points are in the Unicode Private Use Area, so they show the intended glyph only
    ''' when drawn with an icon font such as Fonts.Icon. Declaring them as String lets them be
    ''' concatenated or assigned to Text directly.
    ''' </summary>
    Public Const Add As String = ChrW(&HE710)
    Public Const Edit As String = ChrW(&HE70F)
    Public Const Play As String = ChrW(&HE768)
    Public Const Pause As String = ChrW(&HE769)
    ''' <summary>
    ''' The brackets are needed because Stop is a Visual Basic keyword.
    ''' </summary>
    Public Const [Stop] As String = ChrW(&HE71A)
    Public Const Record As String = ChrW(&HE7C8)
    Public Const Rewind As String = ChrW(&HEB9E)
    Public Const Delete As String = ChrW(&HE74D)
    Public Const Print As String = ChrW(&HE749)
    Public Const Export As String = ChrW(&HE896)
    Public Const Settings As String = ChrW(&HE713)
    Public Const Help As String = ChrW(&HE897)
    Public Const More As String = ChrW(&HE712)
    Public Const Search As String = ChrW(&HE721)
    Public Const Back As String = ChrW(&HE72B)
    Public Const Forward As String = ChrW(&HE72A)
    Public Const Accept As String = ChrW(&HE73E)
    Public Const Cancel As String = ChrW(&HE711)
    Public Const Save As String = ChrW(&HE74E)
    Public Const Open As String = ChrW(&HE8E5)
    Public Const Copy As String = ChrW(&HE8C8)
    Public Const ZoomIn As String = ChrW(&HE8A3)
    Public Const ZoomOut As String = ChrW(&HE71F)
    Public Const People As String = ChrW(&HE716)
    Public Const Person As String = ChrW(&HE77B)
    Public Const Target As String = ChrW(&HE81D)
    Public Const Eye As String = ChrW(&HE7B3)
    Public Const Chart As String = ChrW(&HE9D2)
    Public Const List As String = ChrW(&HEA37)
    Public Const Home As String = ChrW(&HE80F)
    Public Const Admin As String = ChrW(&HE7EF)
    Public Const Lock As String = ChrW(&HE72E)
    Public Const Globe As String = ChrW(&HE774)
    Public Const Brightness As String = ChrW(&HE706)
    Public Const Report As String = ChrW(&HE9F9)
    Public Const Video As String = ChrW(&HE714)
    Public Const Picture As String = ChrW(&HE8B9)
    ''' <summary>
    ''' Inside this class, the constants Font and Color hide the System.Drawing types of the same
    ''' name, so code added here must qualify those types.
    ''' </summary>
    Public Const Font As String = ChrW(&HE8D2)
    Public Const Color As String = ChrW(&HE790)
    Public Const Refresh As String = ChrW(&HE72C)
    Public Const Info As String = ChrW(&HE946)
    Public Const Warning As String = ChrW(&HE7BA)
    ''' <summary>
    ''' Tracker uses the same code point as Monitor, so the two render an identical glyph.
    ''' </summary>
    Public Const Tracker As String = ChrW(&HE7F4)
    Public Const Calibrate As String = ChrW(&HE7B5)
    Public Const Questionnaire As String = ChrW(&HE9D5)
    Public Const Favourite As String = ChrW(&HE734)
    Public Const ChevronDown As String = ChrW(&HE70D)
    Public Const ChevronUp As String = ChrW(&HE70E)
    Public Const ChevronRight As String = ChrW(&HE76C)
    Public Const Folder As String = ChrW(&HE8B7)
    Public Const Restore As String = ChrW(&HE777)
    Public Const Move As String = ChrW(&HE7C2)
    Public Const Clock As String = ChrW(&HE121)
    Public Const Moon As String = ChrW(&HE708)
    Public Const Monitor As String = ChrW(&HE7F4)

    ''' <summary>
    ''' The private constructor means the class is only a holder for constants.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
