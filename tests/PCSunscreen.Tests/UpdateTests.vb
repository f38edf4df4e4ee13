Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>Job 15 (update check) and job 16 (publish update), against a server on 127.0.0.1.</summary>
Public Class UpdateTests
    Private Shared ReadOnly Cur As Version = UpdateService.CurrentVersion
    ''' <summary>
    ''' One and two builds above the running version, with revision 0, so the server can offer a
    ''' newer and a newest release.
    ''' </summary>
    Private Shared ReadOnly Newer As New Version(Cur.Major, Cur.Minor, Cur.Build + 1, 0)
    Private Shared ReadOnly Newest As New Version(Cur.Major, Cur.Minor, Cur.Build + 2, 0)

    <Fact>
    Public Sub HelpCheckForUpdatesShowsNotesRefusesAWrongHashDownloadsInstallsAndExits()
        ' Written by the step functions while the dialogs are open, and checked once App.Run
        ' returns.
        Dim notes = "", status = "", refused = "", waited = 0, msi As Byte() = Nothing
        ' Emptied so no installer from an earlier run is found in place of a fresh download.
        If IO.Directory.Exists(UpdateService.DownloadFolder) Then IO.Directory.Delete(UpdateService.DownloadFolder, True)
        Dim dlg = Function() Application.OpenForms.OfType(Of UpdateDialog)().FirstOrDefault()
        Using server As New Server()
            Try
                App.Run(Sub()
                    AppHost.ShowMainWindow("help")
                    Dim link = App.Find(Of ModernButton)(AppHost.MainWindowIfCreated, Function(b) b.Text = Loc.T("help.checkUpdates"))
                    ' A wrong hash served: the download is refused, and its message stays.
                    server.Release(Newer, "", hash:=New String("0"c, 64))
                    ' The first step clicks Install when it is offered. The second waits until
                    ' Install is back after the refused download, lets five ticks pass with it
                    ' shown, then takes the dialog's labels and clicks Later.
                    Modal(Sub() Click(link),
                          Function() Btn(dlg(), Loc.T("update.install")),
                          Function()
                              If Btn(dlg(), Loc.T("update.install")) Is Nothing Then Return Nothing
                              waited += 1
                              If waited < 5 Then Return Nothing
                              refused = String.Join("|", Labels(dlg()))
                              Return Btn(dlg(), Loc.T("update.later"))
                          End Function)
                    Assert.Contains(Loc.F("update.downloadFailed", Loc.T("update.wrongHash")), refused)
                    ' A real release with two-line notes; its installer bytes are kept for the
                    ' check below.
                    msi = server.Release(Newer, "Line one" & vbLf & "Line two")
                    Modal(Sub() Click(link),
                          Function()
                              ' The visible text field holds the release notes, read before
                              ' Install is clicked.
                              notes = App.Find(Of TextField)(dlg(), Function(t) t.Visible)?.Text
                              Return Btn(dlg(), Loc.T("update.install"))
                          End Function,
                          Function()
                              ' The labels are taken when a message box's Yes button appears after
                              ' the download, and Yes lets the program exit to install.
                              status = String.Join("|", Labels(dlg()))
                              Return MessageBoxButton("Yes")
                          End Function)
                End Sub)
                ' The notes' line feed is shown as CR LF.
                Assert.Equal("Line one" & vbCrLf & "Line two", notes)
                ' The status includes the 100 percent download message for the three-part version.
                Assert.Contains(Loc.F("update.downloadingPercent", Newer.ToString(3), 100), status)
                Assert.True(App.Ended(15000), "the program did not exit to install")
                Dim file = IO.Path.Combine(UpdateService.DownloadFolder, UpdateService.InstallerFileName(Newer))
                ' The downloaded file matches the served installer byte for byte, and the install
                ' script passes its path to msiexec.
                Assert.Equal(msi, IO.File.ReadAllBytes(file))
                Assert.Contains($"msiexec.exe /i ""{file}""", IO.File.ReadAllText(IO.Path.Combine(UpdateService.DownloadFolder, "install-update.cmd")))
            Finally
                App.Run(Sub() AppHost.MainWindowIfCreated?.Hide())
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CheckAsyncOffersOnlyANewerVersionAndItsDownloadIsChecked()
        Using server As New Server()
            Dim msi = server.Release(Newer, "")
            Dim info = Task.Run(Function() UpdateService.CheckAsync()).Result
            Assert.Equal(Newer, info.Version)
            ' The manifest names only a file; the download URL is that name on the manifest's own
            ' root.
            Assert.Equal(server.Root & UpdateService.InstallerFileName(Newer), info.DownloadUrl)
            ' The service keeps the hash upper-case, so the lower-case local hash is converted
            ' before comparing.
            Assert.Equal(Sha(msi).ToUpperInvariant(), info.Sha256)
            Dim target = IO.Path.Combine(UpdateService.DownloadFolder, info.FileName)
            Dim seen As New Concurrent.ConcurrentQueue(Of Integer)
            Assert.Equal(msi, IO.File.ReadAllBytes(UpdateService.DownloadAsync(info, New Progress(Of Integer)(AddressOf seen.Enqueue), Nothing).Result))
            Dim until = Date.Now.AddSeconds(5)
            ' Progress(Of Integer) posts its reports asynchronously, so the last one, 100, may
            ' arrive after the download task has ended.
            Do While Not seen.Contains(100) AndAlso Date.Now < until : Threading.Thread.Sleep(20) : Loop
            ' More than two reports, so progress was reported along the way and not only at the
            ' end.
            Assert.True(seen.Count > 2 AndAlso seen.Contains(100), String.Join(",", seen))
            ' A wrong size, then a wrong hash: refused, and nothing is left to install.
            info.Size += 1
            For Each wrongHash In {info.Sha256, New String("0"c, 64)}
                ' Deleted before each try, so a leftover file cannot hide a download that was
                ' kept.
                IO.File.Delete(target)
                info.Sha256 = wrongHash
                ' Wait wraps the failure in an AggregateException; the inner exception marks data
                ' that failed the check.
                Dim ex = Assert.Throws(Of AggregateException)(Sub() UpdateService.DownloadAsync(info, Nothing, Nothing).Wait())
                Assert.IsType(Of IO.InvalidDataException)(ex.InnerException)
                ' Nothing refused is left in the download folder.
                Assert.False(IO.File.Exists(target))
                info.Size -= 1
            Next
            ' The running version, written as "v" and three parts, is not offered.
            server.Release(Cur, "", "v")
            Assert.Null(Task.Run(Function() UpdateService.CheckAsync()).Result)
        End Using
    End Sub

    <Fact>
    Public Sub AutomaticCheckKeepsItsGateSkipsASkippedVersionAndFollowsTheBox()
        ' The check-at-start box and the skipped version, put back in Finally.
        Dim s = App.Run(Function() AppHost.Settings), old = (s.UpdateCheckAtStart, s.UpdateSkipVersion)
        Dim field = Function(name As String) GetType(AppHost).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static)
        Dim shown As New List(Of String)
        Using server As New Server()
            ' A tick of the 6 hour timer, hoursAgo after the last check. The first offer is
            ' skipped; a later one has its "check automatically" box cleared and is put off.
            Dim tick = Sub(hoursAgo As Double, asked As Boolean)
                ' Moves the time of the last check back; with 0 it keeps the check just made.
                If hoursAgo > 0 Then field("_lastUpdateCheck").SetValue(Nothing, Date.Now.AddHours(-hoursAgo))
                ' Hits counts manifest requests only.
                Dim before = server.Hits
                App.Run(Sub() Modal(Sub()
                        ' Raises the update timer's tick, then waits up to 10 s for a manifest
                        ' request when one is expected, or half a second otherwise. It then pumps
                        ' about 400 ms more so the dialog can open.
                        App.Poke(field("_updateTimer").GetValue(Nothing), "OnTick", EventArgs.Empty)
                        Dim until = Date.Now.AddSeconds(If(asked, 10, 0.5))
                        Do While Date.Now < until AndAlso (server.Hits = before OrElse Not asked) : Application.DoEvents() : Loop
                        For i = 1 To 20 : Application.DoEvents() : Threading.Thread.Sleep(20) : Next
                    End Sub,
                    Function()
                        Dim dlg = Application.OpenForms.OfType(Of UpdateDialog)().FirstOrDefault()
                        ' Acts only once the dialog shows Skip.
                        If Btn(dlg, Loc.T("update.skip")) Is Nothing Then Return Nothing
                        shown.Add(App.Find(Of TextField)(dlg, Function(t) t.Visible)?.Text)
                        ' From the second offer on, the dialog's first check box is clicked to
                        ' clear automatic checks before Later.
                        If shown.Count > 1 Then Click(App.Find(Of ThemedCheckBox)(dlg))
                        Return Btn(dlg, Loc.T(If(shown.Count = 1, "update.skip", "update.later")))
                    End Function))
                ' A tick must request the manifest exactly once when asked, and not at all
                ' otherwise.
                Assert.Equal(If(asked, before + 1, before), server.Hits)
            End Sub
            Try
                App.Run(Sub()
                    s.UpdateCheckAtStart = True : s.UpdateSkipVersion = ""
                    AppHost.ShowMainWindow("schedule")
                End Sub)
                server.Release(Newer, "Notes 1")
                tick(24, True)
                ' Skip stores the three-part version.
                Assert.Equal(Newer.ToString(3), s.UpdateSkipVersion)
                tick(0, False)              ' at most once in 23 hours
                tick(23.5, True)            ' the skipped version is not offered again
                server.Release(Newest, "Notes 2")
                tick(23.5, True)            ' a newer one is (the notes show which)
                Assert.Equal({"Notes 1", "Notes 2"}, shown)
                ' The cleared box is saved to the file.
                Assert.False(AppSettings.TryLoad().UpdateCheckAtStart)
                tick(23.5, False)           ' with the box cleared, nothing is asked
            Finally
                App.Run(Sub()
                    s.UpdateCheckAtStart = old.UpdateCheckAtStart : s.UpdateSkipVersion = old.UpdateSkipVersion
                    AppHost.SaveSettings()
                    AppHost.MainWindowIfCreated?.Hide()
                End Sub)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PublishWritesAReleaseFromAnExistingMsi()
        Dim dir = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "publish-" & Guid.NewGuid().ToString("N"))).FullName
        Dim msiFile = IO.Path.Combine(dir, "built.msi"), output = IO.Path.Combine(dir, "Releases"), manifest = IO.Path.Combine(output, "update.json")
        ' An upper bound of 123456 gives 123457 bytes, and the fixed seed keeps them the same on
        ' each run.
        Dim msi = New Byte(123456) {}
        Call New Random(5).NextBytes(msi)
        IO.File.WriteAllBytes(msiFile, msi)
        Dim s = App.Run(Function() AppHost.Settings), old = (s.PublishOutputFolder, s.PublishSolutionFolder)
        Dim dlg As Form = Nothing
        Dim useExisting = Sub() Click(Btn(dlg, "Use an existing installer…"))
        Using server As New Server()
            server.Release(Newer, "")
            Try
                App.Run(Sub()
                    s.PublishOutputFolder = output
                    dlg = CType(Activator.CreateInstance(GetType(PublishUpdateDialog), True), Form)
                    dlg.Show()
                End Sub)
                Dim until = Date.Now.AddSeconds(20)
                ' Pumps for up to 20 s until the dialog shows the server's version, read from its
                ' manifest.
                Do : App.Pump(100)
                Loop Until App.Run(Function() Labels(dlg).Contains($"The server has version {Newer.ToString(3)} (released 2026-01-02).")) OrElse Date.Now > until
                ' The server's own version is refused after a warning.
                Assert.Equal(1, App.Run(Function()
                    ' The version field beside Increase is set to the server's own version. After
                    ' the warning, No stops the publish, leaving one step done and no manifest
                    ' written.
                    App.Find(Of TextField)(Btn(dlg, "Increase").Parent).Text = Newer.ToString(3)
                    Return Modal(useExisting, Function() MessageBoxButton("No"))
                End Function))
                Assert.False(IO.File.Exists(manifest))
                App.Run(Sub()
                    ' Increase raises the field one build, from Newer to Newest, as checked below.
                    Click(Btn(dlg, "Increase"))
                    Modal(useExisting,
                          Function()
                              ' Mono's file dialog: its file name box, then Open.
                              Dim box = Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Visible).Select(Function(f) App.Find(Of ComboBox)(f, Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown)).FirstOrDefault(Function(c) c IsNot Nothing)
                              If box IsNot Nothing Then box.Text = msiFile
                              Return Btn(box?.FindForm(), "Open")
                          End Function,
                          Function() MessageBoxButton("OK"))
                End Sub)
                ' Parsed as the program reads a manifest, with the server's manifest address as
                ' its base.
                Dim info = UpdateService.ParseManifest(IO.File.ReadAllText(manifest), server.Manifest)
                Assert.Equal(Newest, info.Version)
                ' The release is 123457 bytes, and the copy placed beside the manifest is the
                ' chosen file.
                Assert.Equal(CLng(msi.Length), info.Size)
                Assert.Equal(Sha(msi).ToUpperInvariant(), info.Sha256)
                Assert.Equal(msi, IO.File.ReadAllBytes(IO.Path.Combine(output, info.FileName)))
            Finally
                App.Run(Sub()
                    dlg?.Dispose()
                    s.PublishOutputFolder = old.PublishOutputFolder : s.PublishSolutionFolder = old.PublishSolutionFolder
                    AppHost.SaveSettings()
                End Sub)
                IO.Directory.Delete(dir, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AWrongPublishPasswordThreeTimesOpensNothing()
        ' hints counts prompts that show the wrong-password message; opened records whether the
        ' publish dialog ever appeared.
        Dim hints = 0, opened = False
        Dim wrong = Function()
            opened = opened OrElse Application.OpenForms.OfType(Of PublishUpdateDialog)().Any()
            Dim login = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "PasswordForm" AndAlso f.Visible AndAlso f.Tag Is Nothing)
            If login Is Nothing Then Return Nothing
            ' Tagged so that a prompt already answered is not answered again on a later tick.
            login.Tag = "answered"
            If Labels(login).Contains("Wrong password - please try again.") Then hints += 1
            App.Find(Of TextField)(login).Text = "not the password"
            Return Btn(login, "OK")
        End Function
        ' A fourth prompt, or the publish dialog, would be cancelled after 30 s.
        Assert.Equal(3, App.Run(Function() Modal(Sub() AppHost.ShowPublishUpdate(Nothing), wrong, wrong, wrong, wrong)))
        ' The hint shows on the second and third prompts only.
        Assert.Equal(2, hints)
        Assert.False(opened)
    End Sub

    ' ---- helpers ----

    ''' <summary>Runs action, which opens modal windows, while a timer clicks the button each step
    ''' finds, one step after the other; after 30 s any modal window left is cancelled, so nothing
    ''' hangs. Returns how many steps were done.</summary>
    Private Shared Function Modal(action As Action, ParamArray steps As Func(Of Button)()) As Integer
        ' The timer ticks every 100 ms inside the message loops that the modal windows opened by
        ' action run.
        Dim giveUp = Date.Now.AddSeconds(30), done = 0
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
            ' Steps run in order; a step that finds no button yet returns Nothing and is tried
            ' again on the next tick.
            Dim b = If(done < steps.Length, steps(done)(), Nothing)
            ' Clicked from the message loop, not inside this tick: a window the click opens at once
            ' would otherwise hold the tick, and Mono fires no tick of a timer still in its tick.
            If b IsNot Nothing Then done += 1 : b.BeginInvoke(New Action(Sub() Click(b)))
            If Date.Now < giveUp Then Return
            t.Stop()
            For Each f In Application.OpenForms.OfType(Of Form)().Where(Function(x) x.Modal).ToList()
                ' A modal form closes once its DialogResult is set.
                f.DialogResult = DialogResult.Cancel
            Next
        End Sub
        t.Start()
        Try
            action()
        Finally
            ' Disposed in every case, so no tick outlives the call.
            t.Dispose()
        End Try
        Return done
    End Function

    Private Shared Sub Click(c As Control)
        App.Poke(c, "OnClick", EventArgs.Empty)
    End Sub

    Private Shared Function Btn(parent As Control, text As String) As Button
        ' The & mnemonic marker is removed before comparing. Hidden or disabled buttons, or a
        ' missing parent, give Nothing.
        Return If(parent Is Nothing, Nothing, App.Find(Of Button)(parent, Function(b) b.Text.Replace("&", "") = text AndAlso b.Visible AndAlso b.Enabled))
    End Function

    ''' <summary>A button of a MessageBox (a form of Mono's own, not one of the program's dialogs).</summary>
    Private Shared Function MessageBoxButton(text As String) As Button
        ' The last form in Application.OpenForms that has the button is chosen; the program's
        ' dialogs derived from DialogBase are skipped.
        Return Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Visible AndAlso TypeOf f IsNot DialogBase).
            Select(Function(f) Btn(f, text)).LastOrDefault(Function(b) b IsNot Nothing)
    End Function

    Private Shared Function Labels(parent As Control) As List(Of String)
        Dim all As New List(Of String)
        ' Searched depth first, in control order.
        For Each c As Control In parent.Controls
            If TypeOf c Is Label AndAlso c.Visible Then all.Add(c.Text)
            all.AddRange(Labels(c))
        Next
        Return all
    End Function

    Private Shared Function Sha(data As Byte()) As String
        ' Lower-case hex of the SHA-256 hash.
        Return String.Concat(SHA256.Create().ComputeHash(data).Select(Function(b) b.ToString("x2")))
    End Function

    ''' <summary>Serves update.json and the installers next to it on a free port of 127.0.0.1,
    ''' as the program's update address, with stubs/bin (cmd.exe, explorer.exe) first on PATH.</summary>
    Private NotInheritable Class Server
        Implements IDisposable
        Private ReadOnly _listener As New HttpListener()
        Private ReadOnly _files As New Concurrent.ConcurrentDictionary(Of String, Byte())
        ''' <summary>
        ''' The program's update address before the server starts, restored on Dispose.
        ''' </summary>
        Private ReadOnly _oldUrl As String = App.Run(Function() AppHost.Settings.UpdateUrl)
        Private ReadOnly _oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Public ReadOnly Root, Manifest As String
        ''' <summary>
        ''' Increased with Interlocked, because the listener task writes it while the tests read it.
        ''' </summary>
        Public Hits As Integer

        Public Sub New()
            ' Port 0 asks the system for a free port, which is read and then released for
            ' HttpListener to take.
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Root = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
            probe.Stop()
            Manifest = Root & "update.json"
            App.Run(Sub() AppHost.Settings.UpdateUrl = Manifest)
            ' stubs/bin, five folders up from the test output, goes first on PATH, so cmd.exe and
            ' explorer.exe started by the program resolve there.
            Environment.SetEnvironmentVariable("PATH", IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/bin")) & IO.Path.PathSeparator & _oldPath)
            _listener.Prefixes.Add(Root)
            _listener.Start()
            ' Serves one request at a time on a pool thread while the listener is listening.
            Task.Run(Sub()
                Do While _listener.IsListening
                    Dim ctx = _listener.GetContext(), body As Byte() = Nothing
                    If ctx.Request.Url.AbsolutePath = "/update.json" Then Threading.Interlocked.Increment(Hits)
                    ' Known paths get 200 and their bytes; any other path gets 404 and no body.
                    ctx.Response.StatusCode = If(_files.TryGetValue(ctx.Request.Url.AbsolutePath, body), 200, 404)
                    If body IsNot Nothing Then ctx.Response.ContentLength64 = body.Length : ctx.Response.OutputStream.Write(body, 0, body.Length)
                    ctx.Response.Close()
                Loop
            End Sub)
        End Sub

        ''' <summary>Publishes version v with an installer of its own (and its hash unless one is given); returns the installer.</summary>
        Public Function Release(v As Version, notes As String, Optional prefix As String = "", Optional hash As String = Nothing) As Byte()
            Dim msi = New Byte(200000) {}
            ' Seeded with the build number, so each version's installer differs from the others
            ' but is the same on every call.
            Call New Random(v.Build).NextBytes(msi)
            Dim file = UpdateService.InstallerFileName(v)
            ' Built by hand: line feeds in the notes become \n escapes, and prefix goes before the
            ' version, for example "v".
            Dim json = $"{{""version"": ""{prefix}{v.ToString(3)}"", ""released"": ""2026-01-02"", ""file"": ""{file}"", ""size"": {msi.Length}, ""sha256"": ""{If(hash, Sha(msi))}"", ""notes"": ""{notes.Replace(vbLf, "\n")}""}}"
            _files("/" & file) = msi
            ' Replacing the manifest makes the latest release the one offered, while earlier
            ' installers stay downloadable.
            _files("/update.json") = Text.Encoding.UTF8.GetBytes(json)
            Return msi
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closes the listener, then puts PATH and the update address back and saves the
            ' settings.
            _listener.Close()
            Environment.SetEnvironmentVariable("PATH", _oldPath)
            App.Run(Sub()
                AppHost.Settings.UpdateUrl = _oldUrl
                AppHost.SaveSettings()
            End Sub)
        End Sub
    End Class
End Class
