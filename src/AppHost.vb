' Runs the app as one instance per session that lives in the notification area. Main takes a named
' mutex. A second launch either signals the running copy through a named show event and quits, or,
' when the running copy comes from a different program file, sets the exit event and waits up to
' six seconds to take over the lock. Run loads settings and builds the controller, tray, hotkeys
' and exit watcher. It routes both events to the UI thread through the captured synchronization
' context, then pumps messages until the ApplicationContext exits. The _exiting and _shutDown
' flags make exit and tidy-up one-shot, and two timers debounce saves and schedule update checks.
Option Strict On
Option Explicit On

Imports Microsoft.Win32

Public Module AppHost

    Public Const ProductTitle = "PC Sunscreen"
    Public Const ShortTitle = "PC Sunscreen"
    Public Const DataFolderName = "PC Sunscreen"

    Public ReadOnly Property VersionNumber As String
        Get
            Return UpdateService.CurrentVersionText
        End Get
    End Property
    Public Property Settings As AppSettings
    Public Property Sunscreen As SunscreenController
    Public Property Tray As TrayIcon

    ''' <summary>
    ''' Stays Nothing until Run creates it, and RequestExit falls back to Application.Exit while it
    ''' is Nothing.
    ''' </summary>
    Private _context As ApplicationContext
    Private _main As MainForm
    Private _hotkeys As Hotkeys
    Private _exitWatcher As ExitWatcher
    ''' <summary>
    ''' Captured on the UI thread in Run so that thread-pool wait callbacks can Post their work back
    ''' to it.
    ''' </summary>
    Private _ui As Threading.SynchronizationContext
    ''' <summary>
    ''' Set once by RequestExit and checked by update checks and window opening, so nothing new
    ''' appears while the app is exiting.
    ''' </summary>
    Private _exiting As Boolean

    Private _icon As Drawing.Icon

    ''' <summary>
    ''' The Local\ prefix scopes these named objects to the current session, so copies running in
    ''' other user sessions do not see each other.
    ''' </summary>
    Private Const MutexName = "Local\Minerex.PCSunscreen.2"
    Private Const ShowEventName = "Local\Minerex.PCSunscreen.2.Show"
    Private Const ExitEventName = "Local\Minerex.PCSunscreen.2.Exit"
    Private _exitEvent As Threading.EventWaitHandle

    ''' <summary>
    ''' Guards ShowUpdateWindow against reentry, since a timer tick or a tray tip click can fire
    ''' while the modal dialog runs its own message loop.
    ''' </summary>
    Private _updateWindowOpen As Boolean

    ''' <summary>
    ''' Debounce timer for SaveSettingsSoon: each call restarts the 800 ms wait, so a burst of
    ''' changes produces a single save.
    ''' </summary>
    Private ReadOnly _saveTimer As New Windows.Forms.Timer() With {.Interval = 800}
    ''' <summary>
    ''' Ticks every six hours, but CheckForUpdatesInBackground still returns early unless 23 hours
    ''' have passed since the last attempt.
    ''' </summary>
    Private ReadOnly _updateTimer As New Windows.Forms.Timer() With {.Interval = 21600000}
    ''' <summary>
    ''' Nothing is the minimum date, so the first check always passes the 23-hour test.
    ''' </summary>
    Private _lastUpdateCheck As Date = Nothing

    ' ============================================================
    ' Process entry: single instance
    ' ============================================================
    <STAThread()>
    Sub Main(args As String())
        ' Per-monitor DPI awareness (PerMonitorV2) is set in App.config, before any window is created.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        Dim createdNew As Boolean
        ' The mutex is owned from creation only when createdNew is True; otherwise ownership can
        ' only come from ReplaceRunningCopy waiting for it.
        Using instanceLock As New Threading.Mutex(True, MutexName, createdNew)
            ' A copy of the same file is already running, so this one wakes that copy's window
            ' through the show event and quits. A failure to open the event, such as when the
            ' other copy has not created it yet, is ignored.
            If Not createdNew AndAlso Not ReplaceRunningCopy(instanceLock) Then
                Try
                    Using showEvent = Threading.EventWaitHandle.OpenExisting(ShowEventName)
                        showEvent.Set()
                    End Using
                Catch
                End Try
                Return
            End If

            ' Both events are auto-reset, so each Set releases one wait and then clears itself.
            Using showEvent As New Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset, ShowEventName)
                Using exitEvent As New Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset, ExitEventName)
                    _exitEvent = exitEvent
                    Run(args, showEvent)
                End Using
            End Using

            ' This point is reached only while holding the mutex, either created fresh or taken
            ' over from a replaced copy.
            instanceLock.ReleaseMutex()
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when another process with the same executable name runs from a different
    ''' file and the lock is then obtained. For example, a copy in another folder receives the exit
    ''' event, and this process waits 6000 ms for it to release the mutex.
    ''' </summary>
    Private Function ReplaceRunningCopy(instanceLock As Threading.Mutex) As Boolean
        Dim others As List(Of Process)
        Try
            others = Process.GetProcessesByName(IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().Location)).
                Where(Function(p) p.Id <> Process.GetCurrentProcess().Id).ToList()
        Catch
            ' If the process list cannot be read, nothing is replaced and the caller falls back to
            ' signalling show.
            others = New List(Of Process)
        End Try
        ' A process whose path cannot be read counts as the same file, because SameProgramFile
        ' returns True on error, so it is never replaced.
        Dim replace = others.Any(Function(p) Not SameProgramFile(p))
        others.ForEach(Sub(p) p.Dispose())
        If Not replace Then Return False

        Try
            Using exitEvent = Threading.EventWaitHandle.OpenExisting(ExitEventName)
                exitEvent.Set()
            End Using
        Catch
        End Try

        ' Returns False if the old copy has not released the mutex within six seconds, and the
        ' caller then only signals show.
        Return WaitForLock(instanceLock, 6000)
    End Function

    Private Function WaitForLock(instanceLock As Threading.Mutex, ms As Integer) As Boolean
        Try
            Return instanceLock.WaitOne(ms)
        Catch ex As Threading.AbandonedMutexException
            Return True
        End Try
    End Function

    Private Function SameProgramFile(p As Process) As Boolean
        Try
            Return String.Equals(p.MainModule.FileName, Reflection.Assembly.GetExecutingAssembly().Location, StringComparison.OrdinalIgnoreCase)
        Catch
            Return True
        End Try
    End Function

    Private Sub Run(args As String(), showEvent As Threading.EventWaitHandle)
        ' CatchException routes UI-thread exceptions to ThreadException, where ShowError logs and
        ' reports them instead of ending the process. Exceptions on other threads reach only the
        ' AppDomain handler, which logs them.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(s, e) ShowError(e.Exception)
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(s, e) Log.Error("Unhandled", TryCast(e.ExceptionObject, Exception))

        Log.Info($"{ProductTitle} {VersionNumber} starting")

        ' Everything below reads Settings. On failure the user has already been told, and
        ' returning lets Main release the lock.
        If Not LoadSettings() Then Return

        ThemeManager.SetMode(Settings.Theme)
        Loc.SetLanguage(Settings.UiLanguage)

        ' Created explicitly because no form exists yet to install one, and the thread-pool
        ' callbacks below need it.
        _ui = New Windows.Forms.WindowsFormsSynchronizationContext()
        Threading.SynchronizationContext.SetSynchronizationContext(_ui)

        Sunscreen = New SunscreenController()
        Tray = New TrayIcon()
        _hotkeys = New Hotkeys()
        _exitWatcher = New ExitWatcher()
        ' Runs only after _hotkeys is assigned, since the null-conditional in ApplyHotkeys turns
        ' earlier calls into no-ops.
        ApplyHotkeys()

        AddHandler _saveTimer.Tick, Sub()
                                        _saveTimer.Stop()
                                        SaveSettings()
                                    End Sub
        AddHandler SystemEvents.SessionEnding, Sub() Shutdown()
        ' With executeOnlyOnce set to True, the exit event is handled once. The show registration
        ' below repeats, so each later launch brings the window forward again.
        Threading.ThreadPool.RegisterWaitForSingleObject(
            _exitEvent, Sub(state, timedOut) _ui.Post(Sub() RequestExit(), Nothing), Nothing, -1, True)
        Threading.ThreadPool.RegisterWaitForSingleObject(
            showEvent, Sub(state, timedOut) _ui.Post(Sub() ShowMainWindow(), Nothing), Nothing, -1, False)

        StartWithWindows.MigrateOldShortcut()
        ' The question is asked with no owner window, because none exists yet.
        FirstRunQuestions()
        StartWithWindows.RefreshPath()

        Sunscreen.Start()
        StartUpdateChecks()

        _context = New ApplicationContext()

        ' The /tray argument in any letter case, or the StartMinimised setting, keeps the window
        ' hidden, and the context alone keeps the message loop alive.
        If args.Any(Function(a) String.Equals(a, "/tray", StringComparison.OrdinalIgnoreCase)) OrElse Settings.StartMinimised Then
            Log.Info("Started in the notification area")
        Else
            ShowMainWindow()
        End If

        ' Blocks until ExitThread is called on _context. Shutdown then runs even if SessionEnding
        ' already ran it, because its flag makes it one-shot.
        Application.Run(_context)
        Shutdown()

        Log.Info("Closed")
    End Sub

    ''' <summary>
    ''' A one-shot 20-second timer makes the first check soon after start-up, and later checks come
    ''' from the six-hour timer.
    ''' </summary>
    Private Sub StartUpdateChecks()
        AddHandler _updateTimer.Tick, Sub() CheckForUpdatesInBackground()
        _updateTimer.Start()
        Dim first As New Windows.Forms.Timer() With {.Interval = 20000}
        AddHandler first.Tick, Sub()
                                   first.Stop()
                                   first.Dispose()
                                   CheckForUpdatesInBackground()
                               End Sub
        first.Start()
    End Sub

    Private Async Sub CheckForUpdatesInBackground()
        If _exiting OrElse Not Settings.UpdateCheckAtStart OrElse _updateWindowOpen Then Return
        ' For example, with the last attempt 10 hours ago the call returns. At 23 hours or more it
        ' proceeds and stamps the time before awaiting, so a second tick during the await is
        ' turned away.
        If (Date.Now - _lastUpdateCheck).TotalHours < 23 Then Return
        _lastUpdateCheck = Date.Now

        Dim found As UpdateInfo
        Try
            found = Await UpdateService.CheckAsync()
        Catch ex As Exception
            Log.Warn("Automatic update check: " & ex.Message)
            ' Backdating by 22 hours makes a failed check eligible again one hour later instead of
            ' 23.
            _lastUpdateCheck = Date.Now.AddHours(-22)
            Return
        End Try

        ' A version the user chose to skip is ignored, compared without regard to case, and no
        ' prompt appears once exit has begun.
        If found IsNot Nothing AndAlso Not _exiting AndAlso
            Not String.Equals(found.VersionText, Settings.UpdateSkipVersion, StringComparison.OrdinalIgnoreCase) Then
            ' A visible main window gets the dialog at once; otherwise a tray tip offers it when
            ' clicked.
            Dim mainWindow = MainWindowIfCreated
            If mainWindow IsNot Nothing AndAlso mainWindow.Visible Then
                ShowUpdateWindow(found)
            Else
                Tray.ShowTip(Loc.F("update.notify", found.VersionText), Sub() ShowUpdateWindow(found))
            End If
        End If
    End Sub

    Public Sub ShowUpdateWindow(Optional info As UpdateInfo = Nothing)
        If _updateWindowOpen OrElse _exiting Then Return
        _updateWindowOpen = True
        Try
            Dim mainWindow = MainWindowIfCreated
            Using dlg As New UpdateDialog(info)
                ' Without a visible owner, the dialog centres on the screen and gets a taskbar
                ' button so the user can find it.
                If mainWindow Is Nothing OrElse Not mainWindow.Visible Then
                    dlg.StartPosition = FormStartPosition.CenterScreen
                    dlg.ShowInTaskbar = True
                    dlg.ShowDialog()
                Else
                    dlg.ShowDialog(mainWindow)
                End If
            End Using
            ' Under Mono, ExitThread posts its quit only while _context is the thread's current
            ' context, which a modal dialog replaces with its own: an exit the dialog asked for
            ' (to install) is therefore asked again here, after the dialog's loop has ended.
            If _exiting Then _context?.ExitThread()
        Finally
            ' Reset in Finally so that a dialog that throws does not block later update windows.
            _updateWindowOpen = False
        End Try
    End Sub

    Public Sub ShowPublishUpdate(owner As IWin32Window)
        PublishUpdateDialog.ShowProtected(owner)
    End Sub

    ' ============================================================
    ' Settings file
    ' ============================================================
    Private Function LoadSettings() As Boolean
        Try
            ' A Nothing result from TryLoad leads to a legacy import or defaults, which are
            ' written at once so the next start finds a file.
            Settings = AppSettings.TryLoad()
            If Settings Is Nothing Then
                Settings = If(LegacyImport.TryImportSettings(), AppSettings.CreateDefault())
                Settings.Save()
            End If
            Return True
        Catch ex As Exception
            Log.Error("LoadSettings", ex)
            MessageBox.Show("PC Sunscreen could not read its settings file:" & Environment.NewLine & AppSettings.SettingsFile & Environment.NewLine & Environment.NewLine & ex.Message,
                            ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Public Sub SaveSettings()
        ' Cancels any pending debounce so an explicit save is not followed by a redundant one.
        ' Save errors are logged, not shown.
        _saveTimer.Stop()
        Try
            Settings.Save()
        Catch ex As Exception
            Log.Error("SaveSettings", ex)
        End Try
    End Sub

    Public Sub SaveSettingsSoon()
        _saveTimer.Stop()
        _saveTimer.Start()
    End Sub

    Private Sub FirstRunQuestions()
        If Not Settings.FirstRunDone Then
            ' Marked done before asking, so a No answer is not asked again. The question is
            ' offered only when start-with-Windows is not already on.
            Settings.FirstRunDone = True
            If Not StartWithWindows.Enabled AndAlso Ask.YesNo(Nothing, "firstRun.startWithWindows") Then
                StartWithWindows.Enabled = True
            End If
            SaveSettings()
        End If
    End Sub

    Public Sub ChangeLanguage(lang As AppLanguage)
        Settings.Language = lang.ToString()
        SaveSettings()
        Loc.SetLanguage(lang)
    End Sub

    Public Sub ApplyHotkeys()
        _hotkeys?.SetEnabled(Settings.HotkeysEnabled)
    End Sub

    ' ============================================================
    ' Windows
    ' ============================================================
    Public ReadOnly Property MainWindowIfCreated As MainForm
        Get
            If _main IsNot Nothing AndAlso Not _main.IsDisposed Then Return _main
            Return Nothing
        End Get
    End Property

    Public Sub ShowMainWindow(Optional screenId As String = "")
        If _exiting Then Return
        ' The form is recreated after it has been closed and disposed, and an empty screenId
        ' leaves the current screen in place.
        If _main Is Nothing OrElse _main.IsDisposed Then _main = New MainForm()
        _main.ShowFromTray()
        If screenId <> "" Then _main.ShowScreen(screenId)
    End Sub

    Public Sub RequestExit()
        If _exiting Then Return
        _exiting = True
        If _main IsNot Nothing AndAlso Not _main.IsDisposed Then
            ' Quitting is set before Close so that the form's closing logic sees that an exit is
            ' in progress.
            _main.Quitting = True
            _main.Close()
        End If
        ' Application.Exit is the fallback when an exit arrives before Run has created the
        ' context.
        If _context IsNot Nothing Then
            _context.ExitThread()
        Else
            Application.Exit()
        End If
    End Sub

    Friend Sub ShutdownNow()
        Shutdown()
    End Sub

    ' ============================================================
    ' Tidy-up (runs once)
    ' ============================================================
    Private _shutDown As Boolean

    ''' <summary>
    ''' One-shot tidy-up, reachable after the message loop, from SessionEnding and from ShutdownNow.
    ''' Components are disposed before the final save. A failure skips the remaining steps,
    ''' including the save, and is logged.
    ''' </summary>
    Private Sub Shutdown()
        If _shutDown Then Return
        _shutDown = True

        Try
            Sunscreen?.Dispose()
            _hotkeys?.Dispose()
            _exitWatcher?.Dispose()
            Tray?.Dispose()
            SaveSettings()

        Catch ex As Exception
            Log.Error("Shutdown", ex)
        End Try
    End Sub

    ' ============================================================
    ' Common helpers
    ' ============================================================
    Public ReadOnly Property AppFolder As String
        Get
            Return AppContext.BaseDirectory
        End Get
    End Property

    Public ReadOnly Property AppIcon As Drawing.Icon
        Get
            ' Loaded lazily and kept. If the resource is missing, each call tries again and
            ' returns the system application icon.
            If _icon Is Nothing Then
                Using stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("PCSunscreen.ico")
                    If stream IsNot Nothing Then _icon = New Drawing.Icon(stream)
                End Using
            End If
            Return If(_icon, Drawing.SystemIcons.Application)
        End Get
    End Property

    Public Function LoadImageResource(name As String) As Drawing.Image
        Dim stream As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(name)
        If stream Is Nothing Then Return Nothing
        ' The stream is left open because an image created by FromStream reads from its stream for
        ' its whole lifetime.
        Return Drawing.Image.FromStream(stream)
    End Function

    Public Sub OpenUrl(target As String)
        Try
            ' UseShellExecute lets the shell open links and documents with their default handler.
            ' A failure is reported as information rather than as an error.
            Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})

        Catch ex As Exception
            MessageBox.Show(Loc.F("common.couldNotOpen", target) & Environment.NewLine & ex.Message,
                        ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Public Sub ShowError(ex As Exception)
        Log.Error("ThreadException", ex)
        MessageBox.Show(Loc.T("common.somethingWentWrong") & Environment.NewLine & Environment.NewLine & ex.Message,
                        ProductTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Module
