Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Does the auto update's heavy work: it reads the hosted manifest file,
''' downloads the matching installer, checks it and installs it.
'''
''' The manifest file, update.json, names the version, the installer file and
''' a sha256 fingerprint of it. This app reads that file and compares the
''' version with the one it is running. It offers the update if the server's
''' version is newer. Nothing here touches the UI.
''' </summary>
Public NotInheritable Class UpdateService

    ''' <summary>
    ''' The manifest this machine reads for updates. It is used when no
    ''' Updates URL is chosen in settings.
    ''' </summary>
    Public Const DefaultUpdateUrl As String =
        "https://www.minerex-software-solutions.com/updates/pcsunscreen/update.json"

    ''' <summary>The name the update manifest is published under.</summary>
    Public Const ManifestFileName As String = "update.json"

    ''' <summary>
    ''' One connection for the whole update service. It allows plenty of time,
    ''' as the installer is a fair size over a slow line.
    ''' </summary>
    Private Shared ReadOnly Http As HttpClient = New HttpClient() With {.Timeout = TimeSpan.FromMinutes(30)}

    Private Sub New()
    End Sub

    ''' <summary>The name an installer for the given version is meant to have.</summary>
    Public Shared Function InstallerFileName(v As Version) As String
        Return $"PCSunscreen-Setup-{VersionText(v)}.msi"
    End Function

    ''' <summary>The manifest every machine reads: the one from settings when set, else the default.</summary>
    Public Shared ReadOnly Property UpdateUrl As String
        Get
            Dim fromSettings = AppHost.Settings?.UpdateUrl
            Return If(Not String.IsNullOrWhiteSpace(fromSettings), fromSettings.Trim(), DefaultUpdateUrl)
        End Get
    End Property

    ''' <summary>The version of this build.</summary>
    Public Shared ReadOnly Property CurrentVersion As Version
        Get
            Return Normalise(If(Reflection.Assembly.GetEntryAssembly(), GetType(UpdateService).Assembly).GetName().Version)
        End Get
    End Property

    Public Shared ReadOnly Property CurrentVersionText As String
        Get
            Return VersionText(CurrentVersion)
        End Get
    End Property

    ''' <summary>A version with all four parts set. Missing parts become 0.</summary>
    Public Shared Function Normalise(v As Version) As Version
        If v Is Nothing Then Return New Version(0, 0, 0, 0)
        Return New Version(Math.Max(0, v.Major), Math.Max(0, v.Minor), Math.Max(0, v.Build), Math.Max(0, v.Revision))
    End Function

    ''' <summary>"2026.4.3", with the revision shown only when it is not 0.</summary>
    Public Shared Function VersionText(v As Version) As String
        Dim n = Normalise(v)
        Return If(n.Revision <> 0, n.ToString(), $"{n.Major}.{n.Minor}.{n.Build}")
    End Function

    ''' <summary>A version from text such as "2026.4.3". Returns Nothing when the text is not a version.</summary>
    Public Shared Function ParseVersion(text As String) As Version
        Dim v As Version = Nothing
        Return If(Version.TryParse((If(text, "")).Trim().TrimStart("v"c, "V"c), v), Normalise(v), Nothing)
    End Function

    ''' <summary>Reads a manifest document into the update's details.</summary>
    Public Shared Function ParseManifest(json As String, manifestUrl As String) As UpdateInfo
        Using doc = JsonDocument.Parse(json)
            Dim root = doc.RootElement
            Dim info As New UpdateInfo() With {
                .Version = ParseVersion(JStr(root, "version")),
                .Released = JStr(root, "released"),
                .FileName = JStr(root, "file"),
                .Sha256 = JStr(root, "sha256").Replace(" ", "").ToUpperInvariant(),
                .Notes = JStr(root, "notes")
            }
            Dim sizeEl As JsonElement
            If root.TryGetProperty("size", sizeEl) AndAlso sizeEl.ValueKind = JsonValueKind.Number Then
                info.Size = sizeEl.GetInt64()
            End If
            If info.Version Is Nothing Then Throw New IO.InvalidDataException("update.json has no valid ""version""")

            Dim url = JStr(root, "url")
            If url <> "" Then
                info.DownloadUrl = url
            ElseIf info.FileName <> "" Then
                ' With no explicit url, the installer sits next to the manifest.
                info.DownloadUrl = New Uri(New Uri(manifestUrl), Uri.EscapeDataString(info.FileName)).ToString()
            Else
                Throw New IO.InvalidDataException("update.json has no ""file""")
            End If
            If info.FileName = "" Then info.FileName = IO.Path.GetFileName(New Uri(info.DownloadUrl).LocalPath)
            Return info
        End Using
    End Function

    Private Shared Function JStr(e As JsonElement, name As String) As String
        Dim v As JsonElement
        Return If(e.TryGetProperty(name, v) AndAlso v.ValueKind = JsonValueKind.String, If(v.GetString(), ""), "")
    End Function

    ''' <summary>The folder for a downloaded update, the install log and the install script.</summary>
    Public Shared ReadOnly Property DownloadFolder As String
        Get
            Return IO.Path.Combine(IO.Path.GetTempPath(), "PC Sunscreen update")
        End Get
    End Property

    ''' <summary>Asks the server for its update file.</summary>
    Public Shared Async Function ReadManifestAsync(Optional url As String = Nothing, Optional ct As Threading.CancellationToken = Nothing) As Task(Of UpdateInfo)
        url = If(url, UpdateService.UpdateUrl)
        ' A stamp on the address, so that no proxy hands back an old file.
        Dim fresh = url & If(url.Contains("?"), "&", "?") & "t=" & DateTime.UtcNow.Ticks
        ' Gives up on reading the manifest after 20 seconds.
        Using linked = Threading.CancellationTokenSource.CreateLinkedTokenSource(ct)
            linked.CancelAfter(TimeSpan.FromSeconds(20))
            Dim json = Await (Await Http.GetAsync(fresh, linked.Token)).EnsureSuccessStatusCode().Content.ReadAsStringAsync()
            Return ParseManifest(json, url)
        End Using
    End Function

    ''' <summary>Asks the server whether there is an update for us and what is in it.</summary>
    Public Shared Async Function CheckAsync(Optional ct As Threading.CancellationToken = Nothing) As Task(Of UpdateInfo)
        Dim info = Await ReadManifestAsync(Nothing, ct)
        Log.Info($"Update check: server has {info.VersionText}, this is {CurrentVersionText}")
        Return If(info.Version > CurrentVersion, info, Nothing)
    End Function

    ''' <summary>Downloads the update's installer and checks that it is the right one.</summary>
    Public Shared Async Function DownloadAsync(info As UpdateInfo, progress As IProgress(Of Integer), ct As Threading.CancellationToken) As Task(Of String)
        IO.Directory.CreateDirectory(DownloadFolder)
        Dim target As String = IO.Path.Combine(DownloadFolder, IO.Path.GetFileName(info.FileName))
        Dim part = target & ".part"
        Using response = Await Http.GetAsync(info.DownloadUrl, HttpCompletionOption.ResponseHeadersRead, ct)
            response.EnsureSuccessStatusCode()

            Dim total = If(response.Content.Headers.ContentLength, info.Size)
            Using src = Await response.Content.ReadAsStreamAsync(), dest = IO.File.Create(part)
                Dim buffer(81919) As Byte, got As Long = 0, last As Integer = -1
                Dim read As Integer
                Do
                    read = Await src.ReadAsync(buffer, 0, buffer.Length, ct)
                    If read = 0 Then Exit Do
                    Await dest.WriteAsync(buffer, 0, read, ct)
                    got += read
                    If total > 0 Then
                        Dim percent = CInt(Math.Min(100, got * 100 \ total))
                        If percent <> last Then
                            last = percent
                            progress?.Report(percent)
                        End If
                    End If
                Loop
            End Using
        End Using

        Verify(part, info)
        If IO.File.Exists(target) Then IO.File.Delete(target)
        IO.File.Move(part, target)
        Return target
    End Function

    ''' <summary>Checks that the download is complete and genuine.</summary>
    Private Shared Sub Verify(file As String, info As UpdateInfo)
        Dim got = New IO.FileInfo(file).Length
        If info.Size > 0 AndAlso got <> info.Size Then
            Throw New IO.InvalidDataException(Loc.F("update.wrongSize", got, info.Size))
        End If
        If info.Sha256 <> "" AndAlso FileSha256(file) <> info.Sha256 Then
            Throw New IO.InvalidDataException(Loc.T("update.wrongHash"))
        End If
    End Sub

    ''' <summary>The sha256 fingerprint of a file, as uppercase hex.</summary>
    Public Shared Function FileSha256(file As String) As String
        Using fs = IO.File.OpenRead(file)
            Return BitConverter.ToString(SHA256.Create().ComputeHash(fs)).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Starts the MSI in passive mode, so its progress bar shows and it asks
    ''' nothing. The MSI has to replace this program's files, so it cannot run
    ''' while this program is still running. A small batch file therefore waits
    ''' for this process to be gone and then runs the MSI. When the update is
    ''' finished, the batch file starts the program again.
    ''' </summary>
    Public Shared Sub StartInstall(msiFile As String)
        Dim pid = Process.GetCurrentProcess().Id
        Dim self = Reflection.Assembly.GetExecutingAssembly().Location
        Dim logFile = IO.Path.Combine(DownloadFolder, "install.log")
        Dim script = IO.Path.Combine(DownloadFolder, "install-update.cmd")
        Dim b As New StringBuilder()
        b.AppendLine("@echo off")
        ' cmd reads each following line in the console code page, so switch it to UTF-8, the
        ' encoding the script is written in, and non-ASCII paths survive.
        b.AppendLine("chcp 65001 >NUL")
        b.AppendLine("rem PC Sunscreen update: wait for the program to close, install, start it again")
        b.AppendLine(":wait")
        b.AppendLine($"tasklist /FI ""PID eq {pid}"" 2>NUL | find ""{pid}"" >NUL")
        b.AppendLine("if not errorlevel 1 (")
        b.AppendLine("  ping -n 2 127.0.0.1 >NUL")
        b.AppendLine("  goto wait")
        b.AppendLine(")")
        b.AppendLine($"start """" /wait msiexec.exe /i ""{msiFile}"" /passive /norestart /l*v ""{logFile}""")
        b.AppendLine($"if exist ""{self}"" start """" ""{self}""")

        IO.File.WriteAllText(script, b.ToString(), New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
        Log.Info($"Installing update {msiFile} (script {script})")
        Process.Start(New ProcessStartInfo("cmd.exe", $"/c ""{script}""") With {
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .WindowStyle = ProcessWindowStyle.Hidden,
            .WorkingDirectory = DownloadFolder
        })
    End Sub
End Class
