' Shows a small window that takes keystroke input through a hidden text box and lets the logged-in
' student log out by scanning the same card. Characters collect in a buffer until Enter, and then
' HandleScan debounces repeats and checks the UID against the one given to Initialize. A match is
' sent to the server by PerformLogoutAsync; if that call throws, the scan is queued locally
' instead. Initialize must run before any logout scan, because api and queue stay Nothing until
' then. Closing the window minimizes it unless AllowRealClose is True.
Imports System.Media

Public Class MiniForm
    Private buffer As String = String.Empty
    Private expectedUid As String = String.Empty
    Private studentId As Integer = 0
    Private studentNo As String = String.Empty
    Private studentName As String = String.Empty
    Private sessionId As Integer = 0
    ''' <summary>
    ''' Set while a scan is being handled, so another Enter during the awaited server call is
    ''' ignored; cleared in HandleScan's Finally.
    ''' </summary>
    Private scanInFlight As Boolean = False
    ''' <summary>
    ''' With lastScannedUid, this suppresses a repeat of the same UID within 1500 ms: a scan at 0 s
    ''' and another at 1.2 s counts once, but a third at 1.6 s is handled.
    ''' </summary>
    Private lastScanAtUtc As DateTime = DateTime.MinValue
    Private lastScannedUid As String = String.Empty
    Public Event DetailsRequested()
    Public Event LogoutRequested(forceReturn As Boolean)
    Public Event LogoutCompleted()
    ''' <summary>
    ''' When False, OnFormClosing cancels the close and minimizes the window instead.
    ''' </summary>
    Public Property AllowRealClose As Boolean = False
    Private api As ApiClient
    Private queue As QueueStore

    ''' <summary>
    ''' Hides the text caret of the given window handle; every call is wrapped in Try so a failure
    ''' never interrupts input handling.
    ''' </summary>
    Private Declare Auto Function HideCaret Lib "user32.dll" (ByVal hWnd As IntPtr) As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ' Show without activating so the foreground app's focus is preserved
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Only stores values; the UID set here is the only one HandleScan accepts for logout.
    ''' </summary>
    Public Sub Initialize(uid As String, studId As Integer, studNo As String, studName As String, sessId As Integer, apiClient As ApiClient, queueStore As QueueStore)
        expectedUid = uid
        studentId = studId
        studentNo = studNo
        studentName = studName
        sessionId = sessId
        api = apiClient
        queue = queueStore
    End Sub

    ''' <summary>
    ''' Updates the display and relays out the controls, but leaves expectedUid and studentId
    ''' unchanged.
    ''' </summary>
    Public Sub SetStudent(studentName As String, studentNo As String)
        Me.studentName = studentName
        Me.studentNo = studentNo
        lblName.Text = studentName
        Me.Text = $"Logged in: {studentName}"
        LayoutControls()
    End Sub

    Public Sub ShowWithoutFocus()
        ' Position at top-right of screen
        Dim workingArea = Screen.PrimaryScreen.WorkingArea
        ' Places the window 20 pixels in from the top-right corner of the primary screen's working
        ' area.
        Me.Location = New Point(workingArea.Right - Me.Width - 20, workingArea.Top + 20)
        
        If Not Me.Visible Then
            Me.Show() ' ShowWithoutActivation keeps foreground app focused
        Else
            Me.Hide()
            Me.Show()
        End If
        ' Ensure hidden input is focused and caret hidden
        hiddenInput.Focus()
        Try
            HideCaret(hiddenInput.Handle)
        Catch
        End Try
    End Sub

    Private Sub MiniForm_Shown(sender As Object, e As EventArgs)
        hiddenInput.Focus()
        Try
            HideCaret(hiddenInput.Handle)
        Catch
        End Try
    End Sub

    Private Sub HiddenInput_GotFocus(sender As Object, e As EventArgs)
        Try
            HideCaret(hiddenInput.Handle)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Non-control characters are appended to buffer and Enter (CR) ends a scan. For example, keys
    ''' 0, A, 1 then Enter call HandleScan("0A1"). Backspace and other control characters are
    ''' dropped, not applied to the buffer.
    ''' </summary>
    Private Sub HiddenInput_KeyPress(sender As Object, e As KeyPressEventArgs)
        If e.KeyChar = ChrW(13) Then
            Dim uid As String = buffer.Trim()
            buffer = String.Empty
            hiddenInput.Text = ""
            ' Marks Enter as handled and clears both buffer and text box, so the next scan starts
            ' empty.
            e.Handled = True
            
            If Not String.IsNullOrWhiteSpace(uid) Then
                HandleScan(uid)
            End If
        ElseIf Not Char.IsControl(e.KeyChar) Then
            buffer &= e.KeyChar
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not Me.AllowRealClose Then
            e.Cancel = True
            Me.WindowState = FormWindowState.Minimized
        Else
            MyBase.OnFormClosing(e)
        End If
    End Sub

    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        ' Keep focus on hidden input
        Try
            hiddenInput.Focus()
            HideCaret(hiddenInput.Handle)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Return focus to hidden input if clicked
        Try
            hiddenInput.Focus()
            HideCaret(hiddenInput.Handle)
        Catch
        End Try
    End Sub

    Private Sub LayoutControls()
        Dim margin As Integer = 8
        Dim spacing As Integer = 8
        lblName.Left = margin
        lblName.Top = margin
        ' The label width is capped so the button still fits, with a floor of 50. With a 300-pixel
        ' client area and a 75-pixel button: 300 − 16 − 8 − 75 = 201.
        Dim maxLblWidth As Integer = Math.Max(50, Me.ClientSize.Width - (margin * 2) - spacing - btnLogout.Width)
        lblName.MaximumSize = New Drawing.Size(maxLblWidth, 0)
        Dim labelWidth As Integer = Math.Min(lblName.PreferredWidth, maxLblWidth)
        Dim logoutLeft As Integer = lblName.Left + labelWidth + spacing
        ' With a 120-pixel label, the button goes at 8 + 120 + 8 = 136, since 136 + 75 ≤ 292;
        ' otherwise it is pinned at 300 − 8 − 75 = 217.
        If logoutLeft + btnLogout.Width <= Me.ClientSize.Width - margin Then
            btnLogout.Left = logoutLeft
        Else
            btnLogout.Left = Me.ClientSize.Width - margin - btnLogout.Width
        End If
        ' Centres the button on a taller label; when the button is taller, Max keeps it level with
        ' the label top.
        btnLogout.Top = lblName.Top + Math.Max(0, (lblName.Height - btnLogout.Height) \ 2)
    End Sub

    ''' <summary>
    ''' Async Sub, so KeyPress does not wait for it; the in-flight flag guards against overlap
    ''' instead.
    ''' </summary>
    Private Async Sub HandleScan(scannedUid As String)
        If String.IsNullOrWhiteSpace(scannedUid) Then Return
        Dim now = DateTime.UtcNow
        If scanInFlight OrElse (String.Equals(scannedUid, lastScannedUid, StringComparison.OrdinalIgnoreCase) AndAlso (now - lastScanAtUtc).TotalMilliseconds < 1500) Then Return
        scanInFlight = True
        ' The debounce state is recorded before the UID check, so a rejected card rescanned within
        ' 1500 ms is also ignored.
        lastScannedUid = scannedUid
        lastScanAtUtc = now
        Try
            ' Comparison ignores case; a different card gets a warning and no server call, and the
            ' Finally block still clears the flag.
            If Not String.Equals(scannedUid, expectedUid, StringComparison.OrdinalIgnoreCase) Then
                SystemSounds.Hand.Play()
                MessageBox.Show("There is a currently logged in user. You might want to ask the currently logged in student to logout first using their RFID card.", "Access Denied", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' If we reach here, it's a logout scan for the current user
            Await PerformLogoutAsync(scannedUid)
        Finally
            scanInFlight = False
            ' Ensure hidden input is focused after handling scan
            Try
                hiddenInput.Focus()
                HideCaret(hiddenInput.Handle)
            Catch
            End Try
        End Try
    End Sub

    Private Async Function PerformLogoutAsync(uid As String) As Threading.Tasks.Task
        Try
            ' Send logout scan to server
            Dim resp = Await api.ScanAsync(uid, MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac())
            
            ' Success requires a non-null response with ok set and action "logout" in any case;
            ' any other reply shows an error and is not queued.
            If resp IsNot Nothing AndAlso resp.ok AndAlso String.Equals(resp.action, "logout", StringComparison.OrdinalIgnoreCase) Then
                SystemSounds.Asterisk.Play()
                RaiseEvent LogoutCompleted()
            Else
                ' Unexpected response; treat as error
                SystemSounds.Hand.Play()
                MessageBox.Show("Logout failed. Please try again.", "Logout Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ' Offline or error - queue logout scan
            Try
                ' Runs only when the server call throws; Ts uses the round-trip "o" format in UTC.
                queue.Enqueue(New QueuedScan With {.Uid = uid, .Ts = DateTime.UtcNow.ToString("o"), .Hostname = MachineInfo.GetHostname(), .Mac = MachineInfo.GetPrimaryMac()})
                SystemSounds.Asterisk.Play()
                MessageBox.Show("You are now offline. Your logout has been queued and will be processed when connection is restored.", "Offline Mode", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The offline path also raises LogoutCompleted once the scan is queued.
                RaiseEvent LogoutCompleted()
            Catch ex2 As Exception
                ' If queuing fails too, LogoutCompleted is not raised and the session stays open.
                SystemSounds.Hand.Play()
                MessageBox.Show("Unable to logout while offline. Error: " & ex2.Message, "Logout Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Try
    End Function
End Class
