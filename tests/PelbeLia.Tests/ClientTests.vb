Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>One test a job of JOBS.md, through the client as the program joins it.</summary>
<Collection("client")>
Public Class ClientTests
    Private ReadOnly c As ClientFixture

    Public Sub New(fixture As ClientFixture)
        c = fixture
    End Sub

    ''' <summary>
    ''' The server records a path before it checks the key, so refused requests are counted too;
    ''' tests compare this count before and after an action to prove that no request was sent.
    ''' </summary>
    Private Function Requests() As Integer
        Return c.Server.Requests.Count
    End Function

    <Fact>
    Public Sub Start_RegistersTheMachineAndShowsTheOverlay()
        ' The server's FindOrAddMachine matches on hostname and MAC, so Single fails if startup
        ' registered this host twice under different MACs.
        Dim machine = c.Server.Machines.Single(Function(m) m.hostname = MachineInfo.GetHostname())
        Assert.Equal(machine.id, AppSettings.Load().MachineId)
        Assert.True(c.Ui(Function() c.Form.PanelInput.Visible AndAlso c.Form.LabelInput.Text = "Tap your ID"))
        Assert.NotNull(c.Ui(Function() c.Form.PictureLogo.Image))
    End Sub

    <Fact>
    Public Sub StopHost_AsksTheFormToCloseAndTheKioskStaysUp()
        ' Hidden first, so that seeing the panel afterwards proves the refused close brought the
        ' overlay back.
        c.Post(Sub() c.Form.PanelInput.Visible = False)
        Assert.False(c.Ui(Function() c.Form.PanelInput.Visible))
        Assert.True(c.Host.StopAsync().Wait(TimeSpan.FromSeconds(15)))
        ' The refused close shows the overlay again
        Assert.True(c.Ui(Function() Not c.Form.IsDisposed AndAlso c.Form.Visible AndAlso c.Form.PanelInput.Visible))
    End Sub

    <Fact>
    Public Sub CardLogin_ShowsTheMiniFormWithTheName()
        ' The UID is lower case; the server matches rfid_uid ignoring case, so this still finds
        ' student 1.
        Dim mini = c.Login("a1b2c3d4")
        Assert.Equal("Logged in: Juan Dela Cruz", c.Ui(Function() mini.Text))
        Assert.Equal(1, c.StudentId)
        c.LogoutButton()
    End Sub

    <Fact>
    Public Sub OtherAction_ShowsTheResultPanelThenClearsIt()
        ' Logged in on another PC, so a tap here logs the student out there
        Assert.Equal("login", c.Api().ScanAsync("11223344", "LAB-PC-02", "00:00:00:00:00:02").Result.action)
        c.Tap(c.Form.HiddenInput, "11223344")
        c.WaitUntil(Function() c.Form.PanelResult.Visible AndAlso c.Form.LabelAction.Text.StartsWith("logout at "), "the result panel")
        Assert.Equal("Maria Santos", c.Ui(Function() c.Form.LabelStudent.Text))
        Assert.EndsWith("logout Maria Santos", c.Ui(Function() CStr(c.Form.ListLog.Items(0))))
        ' Allows up to 6 seconds for the result panel to clear on its own.
        c.WaitUntil(Function() Not c.Form.PanelResult.Visible, "the result to clear", 6)

        ' A card the server refuses is shown as denied, not queued as offline
        c.Tap(c.Form.HiddenInput, "FFFF0000")
        c.WaitUntil(Function() c.Form.LabelAction.Text.StartsWith("denied at ") AndAlso c.Form.LabelStudent.Text = "Unknown card.", "the denial")
        Assert.Empty(New QueueStore().LoadAll())
    End Sub

    <Fact>
    Public Sub OfflineScans_AreQueuedInOrderAndFlushedLater()
        Dim queue As New QueueStore()
        ' With the server down, each tap fails and opens an API Error box, which must be closed
        ' before the next tap can be handled.
        c.Server.Stop()
        Try
            For Each uid In {"55667788", "99AABBCC"}
                c.Tap(c.Form.HiddenInput, uid)
                c.CloseMessageBox("API Error")
                c.WaitUntil(Function() c.Form.LabelAction.Text = "OFFLINE - queued" AndAlso c.Form.LabelStudent.Text = "UID: " & uid, "the offline panel")
            Next
            ' A flush that can't reach the server keeps every scan, in order
            Assert.Equal(0, queue.FlushAsync(c.Api()).Result)
            Assert.Equal({"55667788", "99AABBCC"}, queue.LoadAll().Select(Function(q) q.Uid))
        Finally
            ' Restarted in Finally so later tests still have a server on the same port, even when
            ' an assertion fails.
            c.Server.Start(c.Port)
        End Try
        c.WaitUntil(Function() c.Form.ListLog.Items.Contains("Flushed 2 queued scans"), "the flush", 15)
        Assert.Empty(queue.LoadAll())
        ' Sessions is kept in insertion order, so the result {3, 4} shows the flush replayed the
        ' scans in the order they were queued.
        Dim flushed = c.Server.Sessions.Where(Function(s) (s.student_id = 3 OrElse s.student_id = 4) AndAlso s.logout_at Is Nothing).Select(Function(s) s.student_id)
        Assert.Equal({3, 4}, flushed)
        ' Scanning again closes the sessions the flush opened; getting "logout" proves they were
        ' open.
        For Each uid In {"55667788", "99AABBCC"}
            Assert.Equal("logout", c.Api().ScanAsync(uid, "LAB-PC-02", "").Result.action)
        Next

        ' A server that takes the connection but doesn't answer holds one flush; no other starts meanwhile
        c.Server.Stop()
        c.Tap(c.Form.HiddenInput, "FFFF0000")
        c.CloseMessageBox("API Error")
        Dim silent As New TcpListener(IPAddress.Loopback, c.Port)
        silent.Start()
        Try
            ' This is the tapped scan being flushed.
            c.WaitUntil(Function() silent.Pending(), "a flush to connect", 15)
            Dim held = silent.AcceptSocket()
            ' While the first connection is held for 11 seconds, any second flush would show up as
            ' a pending connection.
            Thread.Sleep(11000)
            Assert.False(silent.Pending())
            ' Closing the socket makes the held flush fail, so the scan stays queued for the next
            ' attempt against the real server.
            held.Close()
        Finally
            silent.Stop()
            c.Server.Start(c.Port)
        End Try
        ' Watched in the log, not in queue.json: opening the file while a flush writes it makes that flush fail
        c.WaitUntil(Function() CStr(c.Form.ListLog.Items(0)) = "Flushed 1 queued scans", "the flush", 25)
        Assert.Empty(queue.LoadAll())
    End Sub

    <Fact>
    Public Sub LogoutByCard_RefusesAnotherCardAndEndsWithTheSameOne()
        Dim mini = c.Login("0A0B0C0D")
        Dim input = ClientFixture.Member(Of TextBox)(mini, "hiddenInput")
        Dim before = Requests()
        ' Student 6 is logged in, so a different card on the compact form must be refused locally:
        ' an Access Denied box appears, no request is sent and the current student does not
        ' change.
        c.Tap(input, "A1B2C3D4")
        c.CloseMessageBox("Access Denied")
        Assert.Equal(before, Requests())
        Assert.Equal(6, c.StudentId)

        ' The same card logs out through a scan request, not through force_logout.
        c.Tap(input, "0A0B0C0D")
        c.WaitUntil(Function() c.Form.Visible AndAlso Not mini.Visible, "the overlay")
        Assert.Equal("scan.php", c.Server.Requests.Last())
        Assert.DoesNotContain(c.Server.Sessions, Function(s) s.student_id = 6 AndAlso s.logout_at Is Nothing)
    End Sub

    <Fact>
    Public Sub LogoutByCard_Offline_QueuesTheLogoutAndReturnsToTheOverlay()
        Dim mini = c.Login("1A2B3C4D")
        c.Server.Stop()
        Try
            ' Offline, the logout tap shows an Offline Mode box, returns to the overlay and queues
            ' the UID. The flush later replays it as a scan, which closes student 7's session.
            c.Tap(ClientFixture.Member(Of TextBox)(mini, "hiddenInput"), "1A2B3C4D")
            c.CloseMessageBox("Offline Mode")
            c.WaitUntil(Function() c.Form.Visible AndAlso Not mini.Visible, "the overlay")
            Assert.Equal("1A2B3C4D", New QueueStore().LoadAll().Single().Uid)
        Finally
            c.Server.Start(c.Port)
        End Try
        c.WaitUntil(Function() CStr(c.Form.ListLog.Items(0)) = "Flushed 1 queued scans", "the flush", 15)
        Assert.DoesNotContain(c.Server.Sessions, Function(s) s.student_id = 7 AndAlso s.logout_at Is Nothing)
    End Sub

    <Fact>
    Public Sub LogoutButton_LogsOutThroughForceLogout()
        c.Login("5E6F7A8B")
        Dim before = Requests()
        c.LogoutButton()
        ' The button must cause exactly one request, and that request is force_logout.php.
        Assert.Equal({"force_logout.php"}, c.Server.Requests.Skip(before))
        Assert.DoesNotContain(c.Server.Sessions, Function(s) s.student_id = 8 AndAlso s.logout_at Is Nothing)
        Assert.Contains(" logout Mark Villanueva", c.Ui(Function() CStr(c.Form.ListLog.Items(0))))
    End Sub

    <Fact>
    Public Sub StudentDetails_ShowSessionsInPhtWithDurations()
        ' A finished session first, then the one now open
        Dim api = c.Api()
        ' Two scans on this machine log in and then out, leaving one finished session. The card
        ' login below then opens a second, so expected is 2. Sorted newest first, row 0 is the
        ' open session and row 1 is the finished one; when both logins fall in the same second,
        ' the server's ordering by descending id keeps that order.
        api.ScanAsync("C0FFEE01", MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac()).Wait()
        api.ScanAsync("C0FFEE01", MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac()).Wait()
        Dim mini = c.Login("C0FFEE01")
        ' Clicking the name on the compact form opens the student details window.
        c.Raise(ClientFixture.Member(Of Label)(mini, "lblName"), "OnClick", EventArgs.Empty)
        Dim details = c.WaitForForm(Of StudentDetailsForm)()
        Dim grid = ClientFixture.Member(Of DataGridView)(details, "grid")
        Dim expected = c.Server.Sessions.Where(Function(s) s.student_id = 9).Count()
        c.WaitUntil(Function() grid.Rows.Count = expected, "the sessions")

        Dim cells = c.Ui(Function() Enumerable.Range(0, 5).Select(Function(i) CStr(grid.Rows(1).Cells(i).Value)).ToArray())
        Dim login = Date.ParseExact(cells(0), "yyyy-MM-dd HH:mm", Globalization.CultureInfo.InvariantCulture)
        ' The grid shows Philippine time (UTC+8): a login at 02:00 UTC appears as 10:00. The shown
        ' login time must lie within the last 2 minutes.
        Assert.InRange((Date.UtcNow.AddHours(8) - login).TotalMinutes, 0, 2)
        Assert.Matches("^\d\d:\d\d:\d\d$", cells(2))
        Assert.Equal(MachineInfo.GetHostname(), cells(3))
        ' The open session has no logout time, so its logout cell is empty.
        Assert.Equal("", c.Ui(Function() CStr(grid.Rows(0).Cells(1).Value)))
        Assert.Equal("RFID UID: C0FFEE01", c.Ui(Function() ClientFixture.Member(Of Label)(details, "lblRfid").Text))
        c.Post(Sub() details.Close())
        c.LogoutButton()
    End Sub

    ' F12 on the overlay opens the settings, whose admin gate comes first
    Private Function OpenSettings() As AdminLoginForm
        ' Raised on the form itself, where its key handling catches F12.
        c.Raise(c.Form, "OnKeyDown", New KeyEventArgs(Keys.F12))
        Return c.WaitForForm(Of AdminLoginForm)()
    End Function

    Private Sub SignIn(gate As AdminLoginForm, user As String, password As String)
        ' Posted rather than invoked, because the click can close the gate and let the settings
        ' form continue loading on the UI thread.
        c.Post(Sub()
                   gate.TextUsername.Text = user
                   gate.TextPassword.Text = password
                   gate.BtnOK.PerformClick()
               End Sub)
    End Sub

    <Fact>
    Public Sub Settings_BehindTheAdminGate_SaveANewLocationAndRegisterAgain()
        Dim gate = OpenSettings()
        SignIn(gate, "admin", "admin123")
        Dim dlg = c.WaitForForm(Of SettingsForm)()
        ' Three laboratories come from the server's data.json. The location still shows "Lab 1",
        ' the value the fixture saved.
        c.WaitUntil(Function() dlg.ComboLocation.Items.Count = 3, "the laboratories")
        Assert.Equal("Lab 1", c.Ui(Function() dlg.ComboLocation.Text))

        c.Post(Sub() dlg.BtnTest.PerformClick())
        ' The text is built from the name and version in the server's ping answer.
        c.WaitUntil(Function() dlg.LabelStatus.Text = "Connected: CL-SAMS attendance server stand-in 1.0", "the connection test")
        c.Post(Sub()
                   dlg.ComboLocation.Text = "Lab 3"
                   dlg.BtnSave.PerformClick()
               End Sub)
        ' Saving must register the machine again under the new location.
        c.WaitUntil(Function() c.Server.Machines.Any(Function(m) m.location = "Lab 3"), "the new registration")
        Assert.Equal("Lab 3", AppSettings.Load().Location)
        c.WaitUntil(Function() c.Form.PanelInput.Visible, "the overlay")
    End Sub

    <Fact>
    Public Sub AdminGate_RefusesEmptyAndWrongCredentialsAndCancels()
        Dim gate = OpenSettings()
        ' Both fields empty: the gate answers from its own check.
        c.Post(Sub() gate.BtnOK.PerformClick())
        c.WaitUntil(Function() gate.LabelStatus.Text = "Please enter username and password.", "the empty-field message")
        SignIn(gate, "admin", "wrong")
        c.WaitUntil(Function() gate.LabelStatus.Text = "Invalid credentials.", "the wrong-password message")
        Dim before = Requests()
        c.Post(Sub() gate.BtnCancel.PerformClick())
        ' Cancelling the gate leaves it unverified, so the settings form closes itself during
        ' Load, and both windows disappear without any request.
        c.WaitUntil(Function() c.OpenForm(Of Form)("Settings") Is Nothing AndAlso c.OpenForm(Of AdminLoginForm)() Is Nothing, "both dialogs to close")
        Assert.Equal(before, Requests())
    End Sub

    <Fact>
    Public Sub AdminGate_UnreachableServer_SaysItCannotVerify()
        Dim gate = c.Ui(Function()
                            ' The client points at an address where the test expects no server, so
                            ' verification fails to connect instead of being refused.
                            Dim f As New AdminLoginForm(New ApiClient(New AppSettings With {.BaseUrl = "http://127.0.0.1:9/api/"}))
                            f.Show()
                            f.TextUsername.Text = "admin"
                            f.TextPassword.Text = "admin123"
                            Return f
                        End Function)
        c.Post(Sub() gate.BtnOK.PerformClick())
        c.WaitUntil(Function() gate.LabelStatus.Text = "Unable to verify credentials.", "the unreachable message")
        Assert.False(gate.Verified)
        c.Post(Sub() gate.Dispose())
    End Sub

    <Fact>
    Public Sub TrayMenu_ShowCompactWithoutSessionAndExitToIdle()
        Dim menu = c.Ui(Function() ClientFixture.Member(Of ContextMenuStrip)(c.Form, "trayMenu"))
        Dim item = Function(text As String) menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = text)
        ' With no student logged in, Show Compact only opens an information box; Exit must bring
        ' back the idle overlay without disposing the form.
        c.Post(Sub() item("Show Compact").PerformClick())
        c.CloseMessageBox("CL-SAMS")
        c.Post(Sub() item("Exit").PerformClick())
        c.WaitUntil(Function() c.Form.Visible AndAlso c.Form.PanelInput.Visible, "the idle overlay")
        Assert.False(c.Form.IsDisposed)
    End Sub

    <Fact>
    Public Sub OverlayKeys_BackspaceF11AndCtrlShiftI()
        ' Four characters without Enter: the display shows one asterisk for each.
        For Each ch In "1234"
            c.Raise(c.Form.HiddenInput, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
        c.WaitUntil(Function() c.Form.RfidTextDisplay.Text = "****", "the masked UID")
        ' One Backspace on the form empties all four characters at once, not just the last one.
        c.Raise(c.Form, "OnKeyDown", New KeyEventArgs(Keys.Back))
        c.WaitUntil(Function() c.Form.RfidTextDisplay.Text = "", "the cleared UID")
        Dim before = Requests()
        ' Only Enter arrives, so the empty UID must send nothing within the 300 ms wait.
        c.Tap(c.Form.HiddenInput, "")
        Thread.Sleep(300)
        Assert.Equal(before, Requests())

        Dim shown = c.Ui(Function() c.Form.ListLog.Visible)
        c.Raise(c.Form, "OnKeyDown", New KeyEventArgs(Keys.F11))
        c.WaitUntil(Function() c.Form.ListLog.Visible <> shown, "the log list to toggle")
        c.Raise(c.Form, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.Shift Or Keys.I))
        c.WaitUntil(Function() c.Form.PanelInput.Visible AndAlso Not c.Form.PanelResult.Visible, "the idle view")
    End Sub

    <Fact>
    Public Sub KioskLock_RefusesCloseAndTakesTheFocusBack()
        ' Close is refused. The focus is then moved to another control, so the form's focus timer
        ' must take it back to the hidden input.
        c.Ui(Function()
                 c.Form.Close()
                 Return c.Form.RfidTextDisplay.Focus()
             End Function)
        Assert.True(c.Ui(Function() Not c.Form.IsDisposed AndAlso c.Form.Visible))
        c.WaitUntil(Function() c.Form.HiddenInput.Focused, "the focus timer")
    End Sub

    <Fact>
    Public Sub Background_IsLoadedFromTheApplicationDataFolder()
        Assert.True(c.Ui(Function() c.Form.PictureBackground.Visible))
        ' The fixture wrote background.gif into the temporary config folder, and the form must
        ' load it from there.
        Assert.Equal(IO.Path.Combine(c.ConfigDir, "background.gif"), c.Ui(Function() c.Form.PictureBackground.ImageLocation))
    End Sub

    <Fact>
    Public Sub ApiKey_IsSentAsBearer()
        Assert.True(c.Api().PingAsync().Result.ok)
        Dim noKey = New ApiClient(New AppSettings With {.BaseUrl = AppSettings.Load().BaseUrl})
        ' Without the key, the server answers 401. The client's HttpRequestException reaches the
        ' test wrapped in an AggregateException by .Result.
        Dim ex = Assert.Throws(Of AggregateException)(Function() noKey.PingAsync().Result)
        Assert.IsType(Of HttpRequestException)(ex.InnerException)
    End Sub
End Class
