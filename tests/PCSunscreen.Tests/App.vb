Imports System.Reflection
Imports System.Threading

''' <summary>
''' The program as AppHost.Main starts it with /tray, running on a UI thread of its own, and the
''' means to run test code on that thread and to hand its controls input.
''' </summary>
Public NotInheritable Class App
    Private Shared _thread As Thread
    Private Shared _invoker As Control
    Private Shared _running As Boolean
    Private Shared ReadOnly _ready As New ManualResetEventSlim()
    Private Shared ReadOnly _ended As New ManualResetEventSlim()
    Private Shared ReadOnly _again As New AutoResetEvent(False)

    Private Sub New()
    End Sub

    Public Shared Sub Run(action As Action)
        Start()
        _invoker.Invoke(action)
    End Sub

    Public Shared Function Run(Of T)(f As Func(Of T)) As T
        Start()
        Return CType(_invoker.Invoke(f), T)
    End Function

    ''' <summary>Lets the UI thread handle what is queued, such as posted work and timers.</summary>
    Public Shared Sub Pump(Optional ms As Integer = 200)
        Dim until = Date.Now.AddMilliseconds(ms)
        Do
            Run(Sub() Application.DoEvents())
            Thread.Sleep(20)
        Loop While Date.Now < until
    End Sub

    ''' <summary>
    ''' Starts the program unless it runs; one that was asked to exit is started anew on the same
    ''' UI thread, since Mono posts to the first UI thread's synchronisation context.
    ''' </summary>
    Private Shared Sub Start()
        If _running Then Return
        For Each flag In {"_exiting", "_shutDown"}
            GetType(AppHost).GetField(flag, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        Next
        IO.Directory.CreateDirectory(AppSettings.SettingsFolder)
        ' The first-run question is answered, and no update address outside this machine is read.
        If Not IO.File.Exists(AppSettings.SettingsFile) Then
            IO.File.WriteAllText(AppSettings.SettingsFile, "{""FirstRunDone"": true, ""UpdateCheckAtStart"": false, ""UpdateUrl"": ""http://127.0.0.1:9/update.json""}")
        End If
        _ready.Reset()
        _ended.Reset()
        _running = True
        If _thread Is Nothing Then
            _thread = New Thread(Sub()
                                     _invoker = New Control()
                                     _invoker.CreateControl()
                                     Do
                                         _invoker.BeginInvoke(New Action(Sub() _ready.Set()))
                                         AppHost.Main({"/tray"})
                                         _running = False
                                         _ended.Set()
                                         _again.WaitOne()
                                     Loop
                                 End Sub) With {.IsBackground = True}
            _thread.SetApartmentState(ApartmentState.STA)
            _thread.Start()
            ' The program exits as a user would end it before the test run unloads it.
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub()
                                                                 If _running Then _invoker.Invoke(New Action(AddressOf AppHost.RequestExit)) : _ended.Wait(10000)
                                                             End Sub
        Else
            _again.Set()
        End If
        If Not _ready.Wait(60000) Then Throw New TimeoutException("The program did not start")
    End Sub

    ''' <summary>Waits for the program to end after it was asked to exit.</summary>
    Public Shared Function Ended(ms As Integer) As Boolean
        Return _ended.Wait(ms)
    End Function

    ''' <summary>Calls a control's protected input handler, as a user's click or key would.</summary>
    Public Shared Sub Poke(target As Object, handler As String, e As EventArgs)
        target.GetType().GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    ''' <summary>Hands a window a message, as Windows would send it.</summary>
    Public Shared Sub Send(window As Object, msg As Integer, wParam As Integer)
        Dim m = Message.Create(IntPtr.Zero, msg, New IntPtr(wParam), IntPtr.Zero)
        window.GetType().GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, {m})
    End Sub

    ''' <summary>
    ''' Hands the first open form that match accepts to answer, from a timer on the UI thread, the
    ''' way a user answers a modal window; it stops waiting after 10 s, or when disposed.
    ''' </summary>
    Public Shared Function WhenOpen(match As Func(Of Form, Boolean), answer As Action(Of Form)) As Windows.Forms.Timer
        Dim t As New Windows.Forms.Timer() With {.Interval = 100}
        Dim until = Date.Now.AddSeconds(10)
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(match)
                               If f Is Nothing AndAlso Date.Now < until Then Return
                               t.Stop()
                               If f IsNot Nothing Then answer(f)
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>The first control of a type under parent, depth first.</summary>
    Public Shared Function Find(Of T As Control)(parent As Control, Optional match As Func(Of T, Boolean) = Nothing) As T
        For Each c As Control In parent.Controls
            Dim hit = TryCast(c, T)
            If hit IsNot Nothing AndAlso (match Is Nothing OrElse match(hit)) Then Return hit
            hit = Find(c, match)
            If hit IsNot Nothing Then Return hit
        Next
        Return Nothing
    End Function
End Class
