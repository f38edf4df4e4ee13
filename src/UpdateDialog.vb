' A dialog that reports an update that was handed in or, when opened without one, checks for one
' as it is shown and fills in the versions, release notes and status. Install downloads the found
' version with a progress bar, asks for confirmation, then starts the installer, saves settings,
' closes with OK and requests the app to exit. The _busy flag covers both the check and the
' download: it disables Install and Skip and keeps ShowInfo from overwriting the status. _cts
' exists only during a download, which is how the Later/Cancel button and form closing know to
' cancel rather than close.
Imports System.Threading

''' <summary>The update dialog: shows the release notes, downloads the new version with
''' progress and, once confirmed, starts the installation.</summary>
Public Class UpdateDialog
    Inherits DialogBase

    ''' <summary>Update information found beforehand, or Nothing (the dialog then checks by
    ''' itself when shown).</summary>
    Private _info As UpdateInfo

    Private ReadOnly lblVersions As New Windows.Forms.Label()
    Private ReadOnly txtNotes As New TextField(True)
    Private ReadOnly lblNotes As Windows.Forms.Label = Ui.Label("update.whatsNew", True)
    ''' <summary>
    ''' Hidden until a download starts; InstallAsync shows it and hides it again in its Finally.
    ''' </summary>
    Private ReadOnly bar As New Windows.Forms.ProgressBar() With {
        .Height = 10, .Style = Windows.Forms.ProgressBarStyle.Continuous,
        .Visible = False, .Margin = New Padding(0, 4, 0, 6)}
    Private ReadOnly lblStatus As New Windows.Forms.Label()
    Private ReadOnly chkAtStart As ThemedCheckBox = ThemedCheckBox.Create("update.checkAutomatically")

    Private ReadOnly btnInstall As ModernButton
    Private ReadOnly btnSkip As ModernButton
    Private ReadOnly btnClose As ModernButton

    ''' <summary>
    ''' Set only for the duration of InstallAsync and reset to Nothing afterwards; the progress
    ''' callback and CloseOrCancel test it for Nothing to tell whether a download is running.
    ''' </summary>
    Private _cts As CancellationTokenSource
    ''' <summary>
    ''' True during the check and the download; while set, ShowInfo does nothing, so a language
    ''' change cannot replace the "checking" or "downloading" status mid-operation.
    ''' </summary>
    Private _busy As Boolean

    Public Sub New(Optional info As UpdateInfo = Nothing)
        _info = info
        SetTitle("update.title", "")
        ClientSize = New Size(640, 470)
        Body.AutoScroll = False

        Dim rowsTable As New Windows.Forms.TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6,
            .BackColor = Color.Transparent}
        rowsTable.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 100))
        ' Six rows, but only row 2 (the notes box) is percent-sized, so it takes all the height
        ' the auto-sized rows leave over.
        For r As Integer = 0 To 5
            rowsTable.RowStyles.Add(New Windows.Forms.RowStyle(
                If(r = 2, Windows.Forms.SizeType.Percent, Windows.Forms.SizeType.AutoSize), 100))
        Next

        lblVersions.AutoSize = True
        ' A maximum width of 580 with height 0 makes the auto-sized label wrap at 580 pixels while
        ' its height stays unlimited.
        lblVersions.MaximumSize = New Size(580, 0)
        lblVersions.Font = Fonts.Strong
        lblVersions.Margin = New Padding(0, 4, 0, 10)
        rowsTable.Controls.Add(lblVersions, 0, 0)

        lblNotes.Margin = New Padding(0, 0, 0, 4)
        rowsTable.Controls.Add(lblNotes, 0, 1)
        txtNotes.Dock = DockStyle.Fill
        txtNotes.Margin = New Padding(0, 0, 0, 10)
        txtNotes.Box.ReadOnly = True
        rowsTable.Controls.Add(txtNotes, 0, 2)

        bar.Dock = DockStyle.Top
        rowsTable.Controls.Add(bar, 0, 3)
        lblStatus.AutoSize = True
        lblStatus.MaximumSize = New Size(580, 0)
        lblStatus.Margin = New Padding(0, 0, 0, 8)
        lblStatus.Font = Fonts.Small
        LabelStyle.SetMuted(lblStatus)
        rowsTable.Controls.Add(lblStatus, 0, 4)

        chkAtStart.Checked = AppHost.Settings.UpdateCheckAtStart
        ' The setting is saved as soon as it is toggled, whether or not the dialog is later closed
        ' with Cancel.
        AddHandler chkAtStart.CheckedChanged, Sub()
                                                  AppHost.Settings.UpdateCheckAtStart = chkAtStart.Checked
                                                  AppHost.SaveSettings()
                                              End Sub
        rowsTable.Controls.Add(chkAtStart, 0, 5)

        Body.Controls.Add(rowsTable)

        btnInstall = AddFooterButton("update.install", ButtonKind.Primary, Glyphs.Export)
        btnClose = AddFooterButton("update.later", ButtonKind.Secondary, "")
        btnSkip = AddFooterButton("update.skip", ButtonKind.Ghost, "")
        AddHandler btnInstall.Click, Async Sub()
                                         Await InstallAsync()
                                     End Sub
        AddHandler btnClose.Click, AddressOf CloseOrCancel
        ' Skip stores the found version's text so it can be recognised later, then closes as
        ' Cancel like Later; with no update info nothing is stored.
        AddHandler btnSkip.Click, Sub()
                                      If _info IsNot Nothing Then
                                          AppHost.Settings.UpdateSkipVersion = _info.VersionText
                                          AppHost.SaveSettings()
                                      End If
                                      DialogResult = DialogResult.Cancel
                                  End Sub

        ' Ties ShowInfo to language changes so every localized text is rebuilt in the new
        ' language.
        Loc.OnChange(Me, AddressOf ShowInfo)
    End Sub

    ''' <summary>Shows either that the program is up to date or the update that was found.</summary>
    Private Sub ShowInfo()
        If Not _busy Then
            Dim hasUpdate = (_info IsNot Nothing)
            If hasUpdate Then
                ' The release line is added on a second line only when Released is non-empty.
                lblVersions.Text = Loc.F("update.available", _info.VersionText, UpdateService.CurrentVersionText) &
                    If(_info.Released = "", "", Environment.NewLine & Loc.F("update.released", _info.Released))
                ' Converting CRLF to LF first keeps existing CRLF pairs from becoming CR CR LF;
                ' for example "a\r\nb\nc" becomes "a\nb\nc" and then "a\r\nb\r\nc". Notes of
                ' Nothing become an empty string.
                txtNotes.Text = If(_info.Notes, "").Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
                lblStatus.Text = Loc.T("update.keptNote")
            Else
                ' Without an update, the notes box and status label keep whatever text they
                ' already had.
                lblVersions.Text = Loc.F("update.thisVersion", UpdateService.CurrentVersionText)
            End If
            lblNotes.Visible = hasUpdate AndAlso txtNotes.Text.Trim() <> ""
            ' Not read back from lblNotes.Visible, which reads False until the dialog is shown.
            txtNotes.Visible = hasUpdate AndAlso txtNotes.Text.Trim() <> ""
            btnInstall.Visible = hasUpdate
            btnSkip.Visible = hasUpdate
            btnClose.Text = Loc.T(If(hasUpdate, "update.later", "common.close"))
        End If
    End Sub

    Private Sub SetBusy(busy As Boolean)
        _busy = busy
        btnInstall.Enabled = Not busy
        btnSkip.Enabled = Not busy
        ' The close button is left enabled so that it can still cancel while busy.
        UseWaitCursor = busy
    End Sub

    Private Sub CloseOrCancel()
        ' During a download the button cancels it; during the check _cts is Nothing, so the button
        ' closes the dialog instead.
        If _busy AndAlso _cts IsNot Nothing Then
            _cts.Cancel()
        Else
            DialogResult = DialogResult.Cancel
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As Windows.Forms.FormClosingEventArgs)
        ' Closing is not blocked; a running download is only signalled to stop.
        If _busy AndAlso _cts IsNot Nothing Then _cts.Cancel()
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>Checks for updates when shown, if no update information was handed
    ''' in.</summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If _info Is Nothing Then Await CheckNowAsync()
    End Sub

    Private Async Function CheckNowAsync() As Task
        SetBusy(True)
        lblStatus.Text = Loc.T("update.checking")
        Dim failure As String = Nothing
        Try
            ' The check takes no cancellable token, so closing the dialog lets it run on; the
            ' IsDisposed test below covers that case.
            _info = Await UpdateService.CheckAsync(CancellationToken.None)
        Catch ex As Exception
            Log.Warn("Update check failed: " & ex.Message)
            failure = ex.Message
        Finally
            SetBusy(False)
        End Try
        ' The dialog may have been closed and disposed while the check was awaited, and its
        ' controls must not be touched then.
        If IsDisposed Then Return
        ' ShowInfo runs first; the status lines below come after it so that they are not
        ' overwritten. On failure _info is still Nothing, so the version label shows the current
        ' version.
        ShowInfo()
        If failure IsNot Nothing Then
            lblStatus.Text = Loc.F("update.failed", failure)
        ElseIf _info Is Nothing Then
            lblVersions.Text = Loc.F("update.latest", UpdateService.CurrentVersionText)
            lblStatus.Text = ""
        End If
    End Function

    ''' <summary>Downloads the version found and, once confirmed, hands the installation to
    ''' the installer; the app then exits.</summary>
    Private Async Function InstallAsync() As Task
        ' Ignores clicks with no update found or while a check or download is running.
        If _info Is Nothing OrElse _busy Then Return

        SetBusy(True)
        ' The close button now reads Cancel, and CloseOrCancel sends its click to _cts.Cancel.
        btnClose.Text = Loc.T("common.cancel")
        bar.Value = 0
        bar.Visible = True
        lblStatus.Text = Loc.F("update.downloading", _info.VersionText)
        _cts = New CancellationTokenSource()

        Try
            ' Created on the UI thread, so the callback runs there and may touch the controls.
            ' It is posted, so it may run after the download ended; it does nothing then.
            Dim progress As New Progress(Of Integer)(Sub(percent As Integer)
                                                          If _cts Is Nothing OrElse IsDisposed Then Return
                                                          ' Clamps the value to the bar's default range of 0
                                                          ' to 100: 105 becomes 100 and -3 becomes 0. The
                                                          ' status text still shows the raw percent.
                                                          bar.Value = Math.Max(0, Math.Min(100, percent))
                                                          lblStatus.Text = Loc.F("update.downloadingPercent", _info.VersionText, percent)
                                                      End Sub)
            Dim file As String = Await UpdateService.DownloadAsync(_info, progress, _cts.Token)

            ' The user confirms only after the download has finished; if they decline, the dialog
            ' stays open and the Finally block re-enables the buttons.
            If Not Ask.YesNo(Me, "update.confirmInstall", _info.VersionText) Then
                lblStatus.Text = Loc.T("update.notInstalled")
            Else
                ' The order is: start the installer, save settings, close the dialog with OK, then
                ' ask the app to exit.
                UpdateService.StartInstall(file)
                AppHost.SaveSettings()
                DialogResult = DialogResult.OK
                AppHost.RequestExit()
            End If
        Catch ex As OperationCanceledException
            lblStatus.Text = Loc.T("update.cancelled")
        Catch ex As Exception
            Log.[Error]("Update download", ex)
            lblStatus.Text = Loc.F("update.downloadFailed", ex.Message)
        Finally
            ' Runs on every path. Clearing _cts makes late progress callbacks do nothing, and it
            ' makes the close button close the dialog again.
            bar.Visible = False
            _cts?.Dispose()
            _cts = Nothing
            If Not IsDisposed Then
                SetBusy(False)
                btnClose.Text = Loc.T("update.later")
            End If
        End Try
    End Function

End Class
