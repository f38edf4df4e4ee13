' Opens a publishing window only after a password check, then turns either the current source tree
' or a ready-made MSI into the two files the web server needs: the installer and an update.json
' manifest. ShowProtected asks for the password up to three times and only then creates the
' dialog. When the dialog is shown, it reads the manifest already on the server so that
' CheckBeforePublish can warn if the new version is not higher. Build and publish writes the
' version into the project file, runs dotnet build on the setup project, checks the built
' program's file version, picks the newest MSI and hands it to WriteRelease; the
' existing-installer path goes straight to WriteRelease. The _busy flag, set through SetBusy,
' blocks both publish paths and user closing while a build runs.
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>Producer end of the automatic updates: builds the installer from the current
''' source, computes its SHA256, writes update.json, and prepares in one step everything that
''' has to reach the web server. The dialog only opens behind a password.</summary>
Public Class PublishUpdateDialog

    ''' <summary>
    ''' Shared with PasswordForm's caption and every message box, so all windows of this flow carry
    ''' the same title.
    ''' </summary>
    Private Const Title As String = "Publish update"

    ' Protection by password. Only as a salted hash (SHA256) - the password itself never
    ' appears in the code.
    Private Const PasswordSalt = "DChart.Publish.v1|"
    ''' <summary>
    ''' Uppercase hex digest of the salt followed by the entered text, UTF-8 encoded;
    ''' PasswordMatches rebuilds exactly this form before comparing.
    ''' </summary>
    Private Const PasswordHash = "CEEBFC55AF5071C2CA6114F2DC7439116496AF615F7080A8BD6733B324902A4A"

    ''' <summary>
    ''' Returns True only when the salted hash of the entry equals PasswordHash; an empty entry is
    ''' hashed like any other text and simply fails to match.
    ''' </summary>
    Private Shared Function PasswordMatches(entered As String) As Boolean
        Dim hash As String = BitConverter.ToString(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(PasswordSalt & entered))).Replace("-", "")
        ' Compares in fixed time over both 64-character hex strings: every byte pair is looked at.
        ' BitConverter gives uppercase, so the stored hash must stay uppercase or no password can
        ' match.
        Dim a = Encoding.ASCII.GetBytes(hash), b = Encoding.ASCII.GetBytes(PasswordHash)
        ' Zip stops at the shorter array, so the length test keeps a matching prefix from passing;
        ' OR-ing all the XOR results gives zero only if every byte is equal.
        Return a.Length = b.Length AndAlso a.Zip(b, Function(x, y) x Xor y).Aggregate(0, Function(diff, d) diff Or d) = 0
    End Function

    ''' <summary>Checks the password and opens the control only with the correct one. After 3 bad
    ''' tries, the door stays closed.</summary>
    Public Shared Sub ShowProtected(owner As IWin32Window)
        ' On the first round the password window shows no message; from the second round on it
        ' shows the retry hint. After the third mismatch the loop ends and nothing opens.
        For attempt As Integer = 1 To 3
            Dim password As String
            Using login = New PasswordForm(If(attempt = 1, "", "Wrong password - please try again."))
                If owner Is Nothing Then login.StartPosition = FormStartPosition.CenterScreen
                ' Cancelling or closing the password window ends the whole sequence at once,
                ' without logging a failed try.
                If login.ShowDialog(owner) <> DialogResult.OK Then Return
                ' Read before the Using block disposes the form.
                password = login.Password
            End Using

            If PasswordMatches(password) Then
                Using dialog = New PublishUpdateDialog
                    ' With no owner there is no parent window to place the dialog against, so it
                    ' is centred on the screen instead.
                    If owner Is Nothing Then dialog.StartPosition = FormStartPosition.CenterScreen
                    dialog.ShowDialog(owner)
                End Using
                ' Leaves after the publish dialog closes, so a correct password never leads to
                ' another prompt.
                Return
            End If
            ' Only the failure is logged, never the entered text.
            Log.Warn("Publish update: wrong password")
        Next
    End Sub

    ' The <Version> element of the program project file.
    Private Shared ReadOnly VersionTag As New Regex(
        "<Version>\s*([^<]*?)\s*</Version>", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Muted labels get the small font and the shared muted style; the others get the body font and
    ''' the theme's ink colour. Every label gets a 4-pixel bottom gap.
    ''' </summary>
    Private Shared Function Lbl(text As String, Optional muted As Boolean = False) As Label
        Dim l As New Label With {.AutoSize = True, .Text = text,
            .Font = If(muted, Fonts.Small, Fonts.Body),
            .Margin = New Padding(0, 0, 0, 4), .BackColor = Color.Transparent}
        If muted Then LabelStyle.SetMuted(l) Else l.ForeColor = ThemeManager.Current.Ink
        Return l
    End Function

    Private Shared Function Btn(text As String, kind As ButtonKind, Optional icon As String = "") As ModernButton
        Return New ModernButton With {.Kind = kind, .IconGlyph = icon, .AutoSize = True, .Text = text}
    End Function

    ''' <summary>
    ''' One-column, auto-sizing table that grows one row per added control, so callers only need
    ''' Controls.Add and get a vertical stack.
    ''' </summary>
    Private Shared Function Column() As TableLayoutPanel
        Dim c As New TableLayoutPanel With {
            .ColumnCount = 1, .Dock = DockStyle.Fill, .AutoSize = True,
            .BackColor = Color.Transparent, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .GrowStyle = TableLayoutPanelGrowStyle.AddRows}
        c.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        AddHandler c.ControlAdded, Sub(s As Object, e As ControlEventArgs)
                                       ' Keeps the row count equal to the number of children, so
                                       ' each new control lands in the next row.
                                       c.RowCount = c.Controls.Count
                                       ' Only adds styles, one AutoSize style per new row, so each
                                       ' row takes the height of its content.
                                       Do While c.RowStyles.Count < c.RowCount
                                           c.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                                       Loop
                                       ' Controls without a dock fill the width of the column,
                                       ' except labels that keep their own width.
                                       If e.Control.Dock = DockStyle.None AndAlso TypeOf e.Control IsNot Label Then
                                           e.Control.Dock = DockStyle.Top
                                       End If
                                   End Sub
        Return c
    End Function

    ''' <summary>
    ''' Two-by-two grid: the caption spans both columns on top, and below it the field fills the
    ''' percent column while the optional button sits in the auto-size column. Passing Nothing for
    ''' button leaves that cell empty.
    ''' </summary>
    Private Shared Function FieldRow(label As String, field As TextField, button As Control) As TableLayoutPanel
        Dim t As New TableLayoutPanel With {
            .ColumnCount = 2, .RowCount = 2, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Margin = New Padding(0, 0, 0, 4),
            .Dock = DockStyle.Top, .BackColor = Color.Transparent}
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        t.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        t.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim l = Lbl(label, True)
        t.Controls.Add(l, 0, 0)
        t.SetColumnSpan(l, 2)

        field.Dock = DockStyle.Fill
        field.Margin = New Padding(0, 0, 0, 8)
        t.Controls.Add(field, 0, 1)
        If button IsNot Nothing Then
            button.Margin = New Padding(8, 0, 0, 8)
            t.Controls.Add(button, 1, 1)
        End If
        Return t
    End Function

    ''' <summary>
    ''' Instance method because the folder picker is owned by this window. It starts at the folder
    ''' typed in the field, and cancelling leaves the field unchanged.
    ''' </summary>
    Private Function BrowseButton(field As TextField) As Control
        Dim b = Btn("Browse…", ButtonKind.Secondary)
        AddHandler b.Click, Sub()
                                Using dlg As New FolderBrowserDialog With {.SelectedPath = field.Text}
                                    If dlg.ShowDialog(Me) = DialogResult.OK Then field.Text = dlg.SelectedPath
                                End Using
                            End Sub
        Return b
    End Function

    ''' <summary>
    ''' Private, so the only way in is ShowProtected after a correct password.
    ''' </summary>
    Private Sub New()
        SetTitleText(Title, "Build the installer and update.json for the updater")

        FormBorderStyle = FormBorderStyle.Sizable
        MinimumSize = New Size(820, 640)
        ClientSize = New Size(900, 760)

        ' With scrolling off, the resizable window gives its leftover height to the fill-docked
        ' log card.
        Body.AutoScroll = False

        ' Two columns of equal width: update address and working folders on the left,
        ' everything for the next version on the right.
        Dim columns As New TableLayoutPanel With {
            .Dock = DockStyle.Top, .ColumnCount = 2, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .BackColor = Color.Transparent}
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        Dim leftColumn = Column()
        Dim readButton = Btn("Read", ButtonKind.Secondary, Glyphs.Refresh)
        ' Re-reads the manifest from whatever address is in the field at that moment, which
        ' refreshes _serverVersion and the status line.
        AddHandler readButton.Click, Async Sub() Await ReadServerAsync()
        leftColumn.Controls.Add(FieldRow("Update address (update.json)", txtUrl, readButton))
        _tip.SetToolTip(txtUrl.Box,
            "Every installed copy checks https://downloads.example/updates/pcsunscreen/update.json. " &
            "Change it here only to test (this computer only).")
        lblServer.AutoSize = True
        lblServer.Font = Fonts.Small
        ' Width capped at 400 and height left free (0), so long error texts wrap instead of
        ' widening the left column.
        lblServer.MaximumSize = New Size(400, 0)
        lblServer.Margin = New Padding(0, 0, 0, 10)
        LabelStyle.SetMuted(lblServer)
        leftColumn.Controls.Add(lblServer)
        leftColumn.Controls.Add(FieldRow("Solution folder (contains PCSunscreen.sln)", txtSolution, BrowseButton(txtSolution)))
        leftColumn.Controls.Add(FieldRow("Output folder (files to upload)", txtOutput, BrowseButton(txtOutput)))

        Dim rightColumn = Column()
        rightColumn.Controls.Add(Lbl("New version", muted:=True))
        Dim versionRow As New FlowLayoutPanel With {
            .AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 0, 0, 8),
            .BackColor = Color.Transparent}
        txtVersion.Width = 140
        txtVersion.Margin = New Padding(0, 0, 8, 0)
        Dim increaseButton = Btn("Increase", ButtonKind.Secondary, Glyphs.Add)
        increaseButton.Margin = New Padding(0)
        ' Only rewrites the text box; the project file is not touched until a build starts.
        AddHandler increaseButton.Click, Sub() IncreaseVersion()
        _tip.SetToolTip(increaseButton, "Adds 1 to the last number. Installed copies only update to a higher version.")
        versionRow.Controls.Add(txtVersion)
        versionRow.Controls.Add(increaseButton)
        rightColumn.Controls.Add(versionRow)
        rightColumn.Controls.Add(Lbl("What's new (shown to users)", muted:=True))
        txtNotes.Height = 150
        txtNotes.Dock = DockStyle.Top
        rightColumn.Controls.Add(txtNotes)

        leftColumn.Margin = New Padding(0, 0, 12, 0)
        rightColumn.Margin = New Padding(12, 0, 0, 0)
        columns.Controls.Add(leftColumn, 0, 0)
        columns.Controls.Add(rightColumn, 1, 0)

        Dim logLabel As Label = Lbl("Build output")
        logLabel.Font = Fonts.Section
        logLabel.Dock = DockStyle.Top
        Dim logCard As New Card With {.Dock = DockStyle.Fill, .Padding = New Padding(8)}
        logCard.Controls.Add(txtLog)

        Body.Controls.Add(logCard)
        Body.Controls.Add(logLabel)
        Body.Controls.Add(columns)
        ' Docking starts with the last control added, so the columns end up at the top.

        btnBuild = AddFooterButtonText("Build and publish", ButtonKind.Primary, Glyphs.Export)
        btnClose = AddFooterButtonText("Close", ButtonKind.Secondary, "")
        btnExisting = AddFooterButtonText("Use an existing installer…", ButtonKind.Ghost, "")
        ' The build runs asynchronously, so the log keeps filling while the window stays
        ' responsive.
        AddHandler btnBuild.Click, Async Sub() Await BuildAndPublishAsync()
        AddHandler btnExisting.Click, Sub() PublishExisting()
        ' Ignored while busy; OnFormClosing covers the title-bar close button.
        AddHandler btnClose.Click, Sub() If Not _busy Then DialogResult = DialogResult.Cancel

        ' Runs last because it fills the text of controls that must already exist.
        LoadValues()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only closing by the user is blocked during a build; other close reasons still go
        ' through, which is why BuildAndPublishAsync checks IsDisposed before resetting.
        If _busy AndAlso e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' True from SetBusy(True) until the Finally block of BuildAndPublishAsync. PublishExisting
    ''' runs on the UI thread and only reads the flag.
    ''' </summary>
    Private _busy As Boolean
    Private _serverVersion As Version ' version of the existing update.json, Nothing while not clear yet

    ''' <summary>
    ''' Fills each field from the first source that applies. Solution folder: the saved one if it
    ''' still exists, otherwise an upward search. Output folder: the saved one, otherwise Releases
    ''' under the solution, otherwise empty. Version: the project file's tag, otherwise the running
    ''' program's version.
    ''' </summary>
    Private Sub LoadValues()
        Dim settings As AppSettings = AppHost.Settings
        txtUrl.Text = UpdateService.UpdateUrl
        txtSolution.Text = If(settings.PublishSolutionFolder <> "" AndAlso IO.Directory.Exists(settings.PublishSolutionFolder), _
            settings.PublishSolutionFolder, FindSolutionFolder())
        txtOutput.Text = If(settings.PublishOutputFolder <> "", settings.PublishOutputFolder, _
            If(txtSolution.Text <> "", IO.Path.Combine(txtSolution.Text, "Releases"), ""))
        ' The two-argument If falls back to the running version when ReadProjectVersion returns
        ' Nothing.
        txtVersion.Text = If(ReadProjectVersion(), UpdateService.CurrentVersionText)
    End Sub

    ''' <summary>
    ''' Saves trimmed field values. An address equal to the default, compared without regard to
    ''' case, is stored as empty, so the setting only ever holds a test override.
    ''' </summary>
    Private Sub StoreValues()
        Dim settings As AppSettings = AppHost.Settings
        Dim url As String = txtUrl.Text.Trim()
        settings.UpdateUrl = If(String.Equals(url, UpdateService.DefaultUpdateUrl, StringComparison.OrdinalIgnoreCase), _
            "", url)
        settings.PublishSolutionFolder = txtSolution.Text.Trim()
        settings.PublishOutputFolder = txtOutput.Text.Trim()
        AppHost.SaveSettings()
    End Sub

    ''' <summary>The solution folder is the first folder up from the program folder that
    ''' contains PCSunscreen.sln or PCSunscreen.slnx; empty if there is none.</summary>
    Private Shared Function FindSolutionFolder() As String
        ' Starts at the program folder and climbs through Parent until a solution file is found or
        ' the root's Parent, Nothing, ends the loop.
        Dim d As IO.DirectoryInfo = New IO.DirectoryInfo(AppHost.AppFolder)
        Do While d IsNot Nothing
            If IO.File.Exists(IO.Path.Combine(d.FullName, "PCSunscreen.sln")) _
                OrElse IO.File.Exists(IO.Path.Combine(d.FullName, "PCSunscreen.slnx")) Then
                Return d.FullName
            End If
            d = d.Parent
        Loop
        Return ""
    End Function

    ''' <summary>
    ''' Recomputed from the solution field on every use, so editing the field redirects every later
    ''' read and write.
    ''' </summary>
    Private ReadOnly Property ProjectFile As String
        Get
            Return IO.Path.Combine(txtSolution.Text.Trim(), "PCSunscreen", "PCSunscreen.vbproj")
        End Get
    End Property

    Private ReadOnly Property SetupProject As String
        Get
            Return IO.Path.Combine(txtSolution.Text.Trim(), "Installer", "PCSunscreen.Installer.wixproj")
        End Get
    End Property

    ''' <summary>
    ''' Gives Nothing for a missing file, a missing tag or any read error. The lazy group and the
    ''' \s* around it trim whitespace, so "&lt;Version&gt; 3.1.0 &lt;/Version&gt;" yields "3.1.0".
    ''' </summary>
    Private Function ReadProjectVersion() As String
        Try
            If Not IO.File.Exists(ProjectFile) Then Return Nothing
            Dim m = VersionTag.Match(IO.File.ReadAllText(ProjectFile))
            Return If(m.Success, m.Groups(1).Value, Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps the file's byte-order-mark state: bom is True only for a leading EF BB BF, and the
    ''' UTF8Encoding writes one back only then. Only the first tag is replaced, and any whitespace
    ''' inside it is dropped.
    ''' </summary>
    Private Sub WriteProjectVersion(version As String)
        Dim bytes = IO.File.ReadAllBytes(ProjectFile)
        Dim bom As Boolean = bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF
        Dim txt = IO.File.ReadAllText(ProjectFile)
        ' Throws rather than write an unchanged file; BuildAndPublishAsync catches this and
        ' reports it.
        If Not VersionTag.IsMatch(txt) Then Throw New IO.InvalidDataException("No <Version> in " & ProjectFile)
        txt = VersionTag.Replace(txt, "<Version>" & version & "</Version>", 1)
        IO.File.WriteAllText(ProjectFile, txt, New UTF8Encoding(bom))
    End Sub

    Private Sub IncreaseVersion()
        Dim v = UpdateService.ParseVersion(txtVersion.Text)
        ' Unparsable text falls back to the version of the running program.
        If v Is Nothing Then v = UpdateService.CurrentVersion
        txtVersion.Text = UpdateService.VersionText(If(v.Revision > 0, New Version(v.Major, v.Minor, v.Build, v.Revision + 1), New Version(v.Major, v.Minor, v.Build + 1)))
    End Sub


    ''' <summary>
    ''' Called from the process's output threads as well as the UI thread. BeginInvoke queues the
    ''' call without making the reader thread wait, and lines arriving after the window is disposed
    ''' are dropped.
    ''' </summary>
    Private Sub AppendLog(line As String)
        If IsDisposed Then Return
        If InvokeRequired Then BeginInvoke(New Action(Sub() AppendLog(line))) : Return
        txtLog.AppendText(line & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Disables the three footer buttons and shows the wait cursor; the flag itself is what
    ''' PublishExisting, BuildAndPublishAsync and closing consult.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _busy = busy
        btnBuild.Enabled = Not busy
        btnExisting.Enabled = Not busy
        btnClose.Enabled = Not busy
        UseWaitCursor = busy
    End Sub

    Private Sub Warn(text As String)
        MessageBox.Show(Me, text, Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    ''' <summary>Checks the folders and the version against the server status. Returns the new
    ''' version or Nothing, if checking is not OK.</summary>
    Private Function CheckBeforePublish(needSource As Boolean) As Version
        ' Checks run in this order: version text, source files (only when building), output
        ' folder, then the server comparison. The first failure warns and stops.
        Dim v As Version = UpdateService.ParseVersion(txtVersion.Text)
        If v Is Nothing Then Warn("Enter the new version number, for example 3.1.1.") : Return Nothing
        If needSource AndAlso (Not IO.File.Exists(ProjectFile) OrElse Not IO.File.Exists(SetupProject)) Then
            Warn("PCSunscreen\PCSunscreen.vbproj and Installer\PCSunscreen.Installer.wixproj were not found in the solution folder:" & Environment.NewLine & txtSolution.Text)
            Return Nothing
        End If
        If txtOutput.Text.Trim() = "" Then Warn("Choose the output folder.") : Return Nothing
        ' Skipped while the server version is unknown. Version compares component by component, so
        ' with 3.1.0 on the server, entering 3.1.0 raises the question, and No is the default
        ' answer.
        If _serverVersion IsNot Nothing AndAlso v <= _serverVersion Then
            ' Clients only update to a higher version - a version that isn't newer reaches nobody.
            If MessageBox.Show(Me,
                String.Format("Version {0} is not newer than the version on the server ({1}), so installed copies will not offer it. Publish anyway?", _
                    UpdateService.VersionText(v), UpdateService.VersionText(_serverVersion)),
                Title, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return Nothing
            End If
        End If
        Return v
    End Function

    ''' <summary>An MSI that is already ready (built elsewhere) may be published without a
    ''' source tree.</summary>
    Private Sub PublishExisting()
        ' Also guards against starting while a build is running.
        If _busy Then Return

        Dim v As Version = CheckBeforePublish(needSource:=False)
        If v Is Nothing Then Return

        Using dlg As New OpenFileDialog With {.Filter = "Windows Installer (*.msi)|*.msi"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            ' Settings are saved only after a file is chosen, so cancelling the file dialog leaves
            ' them as they were.
            StoreValues()
            txtLog.Clear()
            Try
                WriteRelease(dlg.FileName, v)
            Catch ex As Exception
                Log.[Error](Title, ex)
                Warn("Publishing failed: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>Copies the installer to the output folder (if it isn't there already) and
    ''' writes the update.json for this version. The manifest is also read back for the
    ''' check - anything that would land on the client is validated here once, before it
    ''' reaches the web.</summary>
    Private Sub WriteRelease(msiSource As String, v As Version)
        ' Copies the installer, measures and hashes the copy, writes the manifest, parses it back,
        ' then logs the upload steps and opens the folder.
        Dim version As String = UpdateService.VersionText(v)
        Dim folder As String = txtOutput.Text.Trim()
        IO.Directory.CreateDirectory(folder)

        Dim fileName As String = UpdateService.InstallerFileName(v)
        Dim target As String = IO.Path.Combine(folder, fileName)
        ' Full paths are compared so that picking the very file already in the output folder does
        ' not copy it onto itself; any other file with that name is overwritten.
        If Not String.Equals(IO.Path.GetFullPath(msiSource), IO.Path.GetFullPath(target), StringComparison.OrdinalIgnoreCase) Then
            IO.File.Copy(msiSource, target, overwrite:=True)
        End If

        ' Size and hash come from the copy in the output folder, which is exactly what will be
        ' uploaded.
        Dim length As Long = New IO.FileInfo(target).Length
        Dim hash As String = UpdateService.FileSha256(target)
        ' The relaxed encoder leaves non-ASCII letters in the notes unescaped. The release date
        ' uses the invariant culture, so it reads yyyy-MM-dd whatever the user's locale.
        Dim json As String = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"product", "PC Sunscreen"},
            {"version", version},
            {"released", Date.Today.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)},
            {"file", fileName},
            {"size", length},
            {"sha256", hash},
            {"notes", txtNotes.Text.Trim()}
        }, New JsonSerializerOptions With {.WriteIndented = True, .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping})

        Dim manifestPath As String = IO.Path.Combine(folder, "update.json")
        ' Written without a byte-order mark.
        IO.File.WriteAllText(manifestPath, json, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))

        ' Parse the manifest the way an installed copy would, so a bad manifest fails here.
        UpdateService.ParseManifest(json, txtUrl.Text.Trim())

        Dim folderUrl As String = txtUrl.Text.Trim()
        ' Keeps everything up to and including the last slash, so "host/updates/update.json" gives
        ' "host/updates/". Text without a slash gives an empty string, because -1 + 1 is 0.
        folderUrl = folderUrl.Substring(0, folderUrl.LastIndexOf("/"c) + 1)
        AppendLog(String.Format("Written {0} ({1:N0} bytes)", target, length))
        AppendLog(String.Format("Written {0}", manifestPath))
        AppendLog(String.Format("Upload both files to {0}", folderUrl))
        ' Mirrors the order of the message box at the end of this method.
        AppendLog("Upload the .msi first, then update.json (so nobody is offered a file that isn't there yet).")
        Log.Info(String.Format("Published update {0}: {1}", version, target))

        ' Open the output folder. Installed copies only see the update after both files
        ' have been uploaded.
        Process.Start(New ProcessStartInfo("explorer.exe", String.Format("/select,""{0}""", target)) With {.UseShellExecute = True})?.Dispose()

        MessageBox.Show(Me,
            String.Format("Version {0} is ready in{1}{2}{3}{4}Upload {5} and then update.json to{1}{6}", _
                version, Environment.NewLine, folder, Environment.NewLine,
                Environment.NewLine, fileName, folderUrl),
            Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#Region "Build process"

    ''' <summary>Builds the setup project with dotnet, checks the version of the built program
    ''' and publishes the .msi that this build has just produced.</summary>
    Private Async Function BuildAndPublishAsync() As Task
        ' Every Return after SetBusy(True) still runs the Finally block, so the buttons come back
        ' on each exit path.
        If _busy Then Return
        Dim v As Version = CheckBeforePublish(needSource:=True)
        If v Is Nothing Then Return

        StoreValues()
        txtLog.Clear()
        SetBusy(True)
        Try
            Dim version As String = UpdateService.VersionText(v)
            ' Compares strings, so the project file is rewritten only when its text differs from
            ' the normalised version text, for example "3.1" against "3.1.0".
            If ReadProjectVersion() <> version Then
                WriteProjectVersion(version)
                AppendLog(String.Format("<Version> in PCSunscreen.vbproj set to {0}", version))
            End If

            Dim root As String = IO.Path.GetDirectoryName(SetupProject)
            ' Taken before the build so that the MSI search can tell this build's output from
            ' older files.
            Dim started As Date = Date.Now
            ' --no-incremental forces a full rebuild, so the program picks up the version just
            ' written; RunAsync runs the command from the solution folder.
            Dim code = Await RunAsync("dotnet",
                String.Format("build ""{0}"" -c Release --no-incremental -nologo -v:m -p:Cultures=en-US", SetupProject))
            If code <> 0 Then Warn("The build failed - see the build output.") : Return

            ' Don't publish a program that was built with another version.
            Dim appExe As String = IO.Path.Combine(root, "publish", "PC Sunscreen.exe")
            ' If the program is missing from the publish folder, or its file version can't be
            ' parsed, this check is skipped.
            If IO.File.Exists(appExe) Then
                Dim builtAs As Version = UpdateService.ParseVersion(FileVersionInfo.GetVersionInfo(appExe).FileVersion)
                If builtAs IsNot Nothing AndAlso builtAs <> v Then
                    Warn(String.Format("The program was built as version {0}, not {1}. Nothing was published.",
                        UpdateService.VersionText(builtAs), version))
                    Return
                End If
            End If

            ' Searches bin under the setup project's folder recursively and keeps MSIs written no
            ' earlier than one minute before the build started; the newest one wins. A file
            ' written 30 seconds before the start counts, one written 90 seconds before does not.
            ' A missing bin folder throws into the Catch below.
            Dim msi As IO.FileInfo = IO.Directory.EnumerateFiles(IO.Path.Combine(root, "bin"), "*.msi", IO.SearchOption.AllDirectories) _
                .Select(Function(f) New IO.FileInfo(f)) _
                .Where(Function(f) f.LastWriteTime >= started.AddMinutes(-1)) _
                .OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault()
            If msi Is Nothing Then
                Warn("The build finished but no new .msi was found under Installer\bin.")
                Return
            End If

            WriteRelease(msi.FullName, v)
        Catch ex As Exception
            Log.[Error](Title, ex)
            AppendLog("Error: " & ex.Message)
            Warn("Publishing failed: " & ex.Message)
        Finally
            ' The window may have been closed for a reason other than the user while the build was
            ' awaited.
            If Not IsDisposed Then SetBusy(False)
        End Try
    End Function

    ''' <summary>
    ''' Streams each stdout and stderr line into the log as it arrives and returns the exit code. A
    ''' Nothing Data value marks the end of a stream and is not logged.
    ''' </summary>
    Private Async Function RunAsync(exe As String, args As String) As Task(Of Integer)
        AppendLog("> " & exe & " " & args)
        Dim psi As New ProcessStartInfo(exe, args) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True,
            .WorkingDirectory = txtSolution.Text.Trim(),
            .StandardOutputEncoding = Encoding.UTF8, .StandardErrorEncoding = Encoding.UTF8
        }
        Using proc As New Process With {.StartInfo = psi, .EnableRaisingEvents = True}
            AddHandler proc.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then AppendLog(e.Data)
            AddHandler proc.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then AppendLog(e.Data)
            proc.Start()
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()
            ' The wait runs on a pool thread so the UI stays live. WaitForExit without a timeout
            ' also waits until the redirected streams have ended, so all output is logged before
            ' ExitCode is read.
            Await Task.Run(Sub() proc.WaitForExit())
            Return proc.ExitCode
        End Using
    End Function

#End Region

    ''' <summary>The password window: a single password field.</summary>
    Private NotInheritable Class PasswordForm
        Inherits DialogBase

        Private ReadOnly txt As New TextField(False)

        Public ReadOnly Property Password As String
            Get
                Return txt.Text
            End Get
        End Property

        ''' <summary>
        ''' An empty problem text means no message line is added under the field.
        ''' </summary>
        Public Sub New(problem As String)
            SetTitleText(PublishUpdateDialog.Title, "Administrator password required")
            ClientSize = New Size(440, 240)
            txt.Box.UseSystemPasswordChar = True
            txt.Width = 380

            Dim panel As New FlowLayoutPanel With {
                .FlowDirection = FlowDirection.TopDown, .Dock = DockStyle.Fill,
                .WrapContents = False, .BackColor = Color.Transparent}
            panel.Controls.Add(Lbl("Password", muted:=True))
            panel.Controls.Add(txt)
            If problem <> "" Then
                Dim bad = Lbl(problem)
                bad.ForeColor = ThemeManager.Current.Danger
                LabelStyle.SetCustom(bad)
                panel.Controls.Add(bad)
            End If
            Body.Controls.Add(panel)

            Dim ok = AddFooterButtonText("OK", ButtonKind.Primary, ChrW(&HE73E))
            Dim cancel = AddFooterButtonText("Cancel", ButtonKind.Secondary, "")
            ' Buttons with a DialogResult close the modal window with that result; AcceptButton
            ' and CancelButton map Enter and Esc to them.
            ok.DialogResult = DialogResult.OK
            cancel.DialogResult = DialogResult.Cancel
            AcceptButton = ok
            CancelButton = cancel

            ' Focus is set once the window is visible.
            AddHandler Shown, Sub() txt.Box.Focus()
        End Sub
    End Class

    ''' <summary>
    ''' Checks the server as soon as the dialog appears; ReadServerAsync catches its own errors, so
    ''' nothing escapes this Async Sub.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Await ReadServerAsync()
    End Sub

    ''' <summary>
    ''' Any failure, whether unreachable, missing or unparsable, clears _serverVersion, which makes
    ''' CheckBeforePublish skip the higher-version check.
    ''' </summary>
    Private Async Function ReadServerAsync() As Task
        lblServer.Text = "Reading the server…"
        Try
            Dim current As UpdateInfo = Await UpdateService.ReadManifestAsync(txtUrl.Text.Trim(), Nothing)
            _serverVersion = current.Version
            ' An empty release date leaves out the bracketed part, giving "The server has version
            ' 3.1.0."
            lblServer.Text = String.Format("The server has version {0}", current.VersionText) &
                If(current.Released = "", "", String.Format(" (released {0})", current.Released)) & "."
        Catch ex As Exception
            _serverVersion = Nothing
            lblServer.Text = "No update.json on the server yet (or it can't be read): " & ex.Message
        End Try
    End Function

End Class
