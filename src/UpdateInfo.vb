' Holds the details of one update that was found as settable properties, with string properties
' defaulting to empty and VersionText formatting Version through UpdateService.
Option Strict On
Option Explicit On

''' <summary>The selected update that was found.</summary>
Public NotInheritable Class UpdateInfo
    ''' <summary>Gets the version.</summary>
    Public Property Version As Version
    Public Property Released As String = ""
    Public Property FileName As String = ""
    Public Property DownloadUrl As String = ""
    Public Property Size As Long
    Public Property Sha256 As String = ""
    Public Property Notes As String = ""
    Public ReadOnly Property VersionText As String
        Get
            Return UpdateService.VersionText(Version)
        End Get
    End Property
End Class
