Imports System.Drawing
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs a full-screen, always-on-top scan overlay. A card reader types UIDs into a hidden text box,
''' each UID goes to the server through ApiClient, and the form switches between an idle overlay and
''' a compact session window. Keystrokes collect in buffer until Enter; HandleScan then drops
''' duplicates and posts the UID, ShowResult chooses between a short-lived result panel and
''' EnterSessionView, and ReturnToIdleView brings the overlay back after logout. A non-zero
''' currentStudentId marks an active session and gates input handling, focus stealing and the tray's
''' compact view. While the overlay shows, a global low-level keyboard hook, a 500 ms focus timer
''' and interception of close and end-session messages keep it in front. Scans that fail are stored
''' in QueueStore and sent later by a self-rearming 10-second flush timer.
''' </summary>
Public Class MainForm
    ' Low-level hook constants
    Private Const WH_KEYBOARD_LL As Integer = 13
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_SYSKEYDOWN As Integer = &H104
    ''' <summary>
    ''' Virtual-key codes compared against the code the hook reads from each key event; VK_MENU and
    ''' VK_CONTROL are polled with GetAsyncKeyState to detect a held modifier.
    ''' </summary>
    Private Const VK_LWIN As Integer = &H5B
    Private Const VK_RWIN As Integer = &H5C
    Private Const VK_TAB As Integer = &H9
    Private Const VK_ESCAPE As Integer = &H1B
    Private Const VK_DELETE As Integer = &H2E
    Private Const VK_CONTROL As Integer = &H11
    Private Const VK_MENU As Integer = &H12 'ALT Key

    ' Hook delegate declaration
    Private Delegate Function LowLevelKeyboardProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' Kept in a field so the delegate handed to native code stays reachable while the hook is
    ''' installed; held only in a local, it could be garbage-collected while Windows still calls it.
    ''' </summary>
    Private hookDelegate As LowLevelKeyboardProc
    ''' <summary>
    ''' Zero means no hook is installed; InstallKeyboardHook and UninstallKeyboardHook test it
    ''' first, so repeated calls of either do nothing.
    ''' </summary>
    Private hookId As IntPtr = IntPtr.Zero

    ' API declarations
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function HideCaret(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetWindowsHookEx(ByVal idHook As Integer, ByVal lpfn As LowLevelKeyboardProc, ByVal hMod As IntPtr,
     ByVal dwThreadId As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function UnhookWindowsHookEx(ByVal hhk As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function CallNextHookEx(ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr,
     ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetModuleHandle(ByVal lpModuleName As String) As IntPtr
    End Function

    ''' <summary>
    ''' The high bit (&amp;H8000) of the result is set while the key is down at the moment of the
    ''' call, which is how HookCallback tests for a held Alt or Ctrl.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetAsyncKeyState(ByVal vKey As Integer) As Short
    End Function

    ''' <summary>
    ''' Registers the text Windows shows when this window holds up a shutdown; MainForm_Load creates
    ''' it and FormClosing releases it on a real exit.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function ShutdownBlockReasonCreate(ByVal hWnd As IntPtr,
     <MarshalAs(UnmanagedType.LPWStr)> ByVal reason As String) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function ShutdownBlockReasonDestroy(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function
    ''' <summary>
    ''' Gives wall-clock time in the UTC+8 zone for on-screen timestamps and log lines; if the zone
    ''' id is not found, the local clock is used. Queued scans store UTC instead.
    ''' </summary>
    Private Function NowPHT() As Date
        Try
            ' Use Singapore Standard Time (UTC+8)
            Dim manilaTimeZone = TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
            Dim manilaTime = TimeZoneInfo.ConvertTimeFromUtc(Date.UtcNow, manilaTimeZone)
            Return manilaTime
        Catch
            ' Fallback to local time if timezone not found
            Return Date.Now
        End Try
    End Function

    ' Watchdog process management
    Private Sub StartWatchdog()
        Try
            ' Check if watchdog is already running using a lock file
            Dim lockFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "LORDAZAWatchdog.lock")
            Dim watchdogScript As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Watchdog.vbs")

            ' Start the watchdog unless the lock file was touched recently
            Dim startNeeded As Boolean = True
            ' A lock file written less than 10 seconds ago counts as a live watchdog, so no second
            ' copy starts; for example, a write time 4 s old skips the start, while one 12 s old
            ' starts another.
            If System.IO.File.Exists(lockFile) Then
                Try
                    ' Check if the lock file is recent (within 10 seconds)
                    Dim lockTime As Date = System.IO.File.GetLastWriteTime(lockFile)
                    If (Date.Now - lockTime).TotalSeconds < 10 Then
                        ' Lock file is recent, watchdog is still running
                        startNeeded = False
                    End If
                Catch
                End Try
            End If

            ' Nothing is launched when the script is missing from the executable folder, even if
            ' the lock is stale.
            If startNeeded AndAlso System.IO.File.Exists(watchdogScript) Then
                ' Create/update the lock file
                Try
                    ' Stamps the lock before launching, so another call within the next 10 seconds
                    ' sees it as fresh and does not start a duplicate.
                    System.IO.File.WriteAllText(lockFile, Date.Now.ToString())
                Catch
                End Try

                ' Start watchdog
                Dim startInfo As New ProcessStartInfo With {
                    .FileName = "wscript.exe",
                    .Arguments = Chr(34) & watchdogScript & Chr(34),
                    .WindowStyle = ProcessWindowStyle.Hidden,
                    .CreateNoWindow = True
                }

                ' Runs the script through the Windows Script Host with no window; the path is
                ' quoted so spaces in the install folder survive.
                System.Diagnostics.Process.Start(startInfo)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' Hook callback function
    Private Function HookCallback(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        ' Negative nCode values are passed on unexamined, as the hook API requires.
        If nCode >= 0 Then
            ' Only key-down events are filtered; WM_SYSKEYDOWN is what arrives while Alt is held,
            ' so both are needed to catch Alt combinations.
            If wParam = WM_KEYDOWN OrElse wParam = WM_SYSKEYDOWN Then
                ' lParam points at the hook's key data, whose first 32-bit field is the
                ' virtual-key code.
                Dim vkCode As Integer = Marshal.ReadInt32(lParam)

                ' Block Windows keys
                If vkCode = VK_LWIN OrElse vkCode = VK_RWIN Then
                    ' Returning non-zero swallows the keystroke, so neither the shell nor any
                    ' other application receives it.
                    Return CType(1, IntPtr)
                End If

                ' Block Alt+Tab
                If vkCode = VK_TAB AndAlso (GetAsyncKeyState(VK_MENU) And &H8000) <> 0 Then
                    Return CType(1, IntPtr)
                End If

                ' Block Alt+Esc
                If vkCode = VK_ESCAPE AndAlso (GetAsyncKeyState(VK_MENU) And &H8000) <> 0 Then
                    Return CType(1, IntPtr)
                End If

                ' Block Ctrl+Esc (Start menu)
                If vkCode = VK_ESCAPE AndAlso (GetAsyncKeyState(VK_CONTROL) And &H8000) <> 0 Then
                    Return CType(1, IntPtr)
                End If

                ' Block Ctrl+Alt+Del (can't prevent completely due to OS security)
                If vkCode = VK_DELETE AndAlso (GetAsyncKeyState(VK_CONTROL) And &H8000) <> 0 AndAlso
               (GetAsyncKeyState(VK_MENU) And &H8000) <> 0 Then
                    Return CType(1, IntPtr)
                End If
            End If
        End If

        ' Pass other keys to the next hook
        Return CallNextHookEx(hookId, nCode, wParam, lParam)
    End Function

    ' Install the low-level keyboard hook; nothing happens while one is installed
    Private Sub InstallKeyboardHook()
        ' The early return keeps a second hook from being stacked on the first each time
        ' ShowOverlay runs.
        If hookId <> IntPtr.Zero Then Return
        Try
            hookDelegate = New LowLevelKeyboardProc(AddressOf HookCallback)
            ' Thread id 0 plus this module's handle installs a system-wide low-level hook; if the
            ' call fails, hookId stays zero and the next InstallKeyboardHook tries again.
            hookId = SetWindowsHookEx(WH_KEYBOARD_LL, hookDelegate, GetModuleHandle(Process.GetCurrentProcess().MainModule.ModuleName), 0)
        Catch
        End Try
    End Sub

    Private Sub UninstallKeyboardHook()
        If hookId = IntPtr.Zero Then Return
        Try
            UnhookWindowsHookEx(hookId)
        Catch
        End Try
        ' Cleared even when unhooking threw, so a stale handle cannot block a later
        ' InstallKeyboardHook.
        hookId = IntPtr.Zero
    End Sub

    ' Keep the overlay in front and the focus on HiddenInput while it waits for a card
    Private Sub FocusTimer_Tick(sender As Object, e As EventArgs)
        ' Runs every 500 ms and backs off while the overlay is hidden, a session is active or the
        ' settings dialog is open, so it never pulls focus from the session window or the dialog.
        If Not Me.Visible OrElse currentStudentId > 0 OrElse settingsDialogOpen Then Return
        Try
            If GetForegroundWindow() <> Me.Handle Then SetForegroundWindow(Me.Handle)
        Catch
        End Try
        If Not HiddenInput.Focused Then HiddenInput.Focus()
    End Sub

    ' Session state and logout
    Private sessionPanel As Panel
    Private sessionNameLabel As Label
    Private sessionNoLabel As Label
    Private logoutButton As Button
    Private logoutInFlight As Boolean = False
    ''' <summary>
    ''' Greater than zero means a student is logged in; input, focus and tray handlers check this
    ''' value to tell session mode from idle mode.
    ''' </summary>
    Private currentStudentId As Integer = 0
    Private currentStudentNo As String = String.Empty
    Private currentStudentName As String = String.Empty
    Private currentSessionId As Integer = 0
    ''' <summary>
    ''' UID of the card that opened the session, reused by SafeForceLogoutAsync for the fallback
    ''' logout scan and the offline queue.
    ''' </summary>
    Private currentUid As String = String.Empty

    ' Fullscreen kiosk tweaks
    Private origSize As Size
    Private origLocation As Point

    ' Load background GIF/Image from ApplicationData folder or bundled Assets
    Private Sub LoadBackgroundGif()
        Try
            Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory
            ' ApplicationData folder for user-updated backgrounds
            Dim appDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Dim lordazaDataFolder As String = System.IO.Path.Combine(appDataFolder, "PelbeLia")

            ' Check Assets folder (which gets copied on build)
            Dim assetsDir As String = System.IO.Path.Combine(exeDir, "Assets")

            ' Candidates are tried in list order and the first existing file wins: the executable
            ' folder, two fixed names in Assets, any other GIF found in Assets, then the per-user
            ' application data folder.
            Dim candidates As New List(Of String) From {
                System.IO.Path.Combine(exeDir, "background.gif"),
                System.IO.Path.Combine(assetsDir, "background.gif"),
                System.IO.Path.Combine(assetsDir, "alnoren.gif")
            }

            ' Scan Assets folder for any .gif file
            If System.IO.Directory.Exists(assetsDir) Then
                For Each gifFile As String In System.IO.Directory.EnumerateFiles(assetsDir, "*.gif")
                    ' Skips paths already listed, so a fixed name found again by the folder scan
                    ' keeps its earlier place.
                    If Not candidates.Contains(gifFile) Then
                        candidates.Add(gifFile)
                    End If
                Next
            End If

            ' Check ApplicationData folder last
            candidates.Add(System.IO.Path.Combine(lordazaDataFolder, "background.gif"))
            candidates.Add(System.IO.Path.Combine(lordazaDataFolder, "alnoren.gif"))

            For Each p As String In candidates
                If System.IO.File.Exists(p) Then
                    PictureBackground.ImageLocation = p
                    PictureBackground.Load()
                    ' Sent to the back so the input and result panels draw over the picture.
                    PictureBackground.SendToBack()
                    PictureBackground.Visible = True
                    Return
                End If
            Next
            ' If no candidate exists, or loading throws, the picture box is hidden rather than
            ' left blank.
            PictureBackground.Visible = False
        Catch
            PictureBackground.Visible = False
        End Try
    End Sub

    Private Sub InitTray()
        trayMenu = New ContextMenuStrip()
        Dim miOverlay As New ToolStripMenuItem("Open Overlay")
        AddHandler miOverlay.Click, Sub() ShowOverlay()
        Dim miCompact As New ToolStripMenuItem("Show Compact")
        ' The compact view is offered only during a session; otherwise an information box is
        ' shown.
        AddHandler miCompact.Click, Sub()
                                        If currentStudentId > 0 Then
                                            ShowMini()
                                            Return
                                        End If
                                        MessageBox.Show("No active session.", "CL-SAMS", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End Sub
        Dim miExit As New ToolStripMenuItem("Exit")
        ' The Exit item returns to the idle overlay; it neither closes the form nor sets
        ' exitRequested.
        AddHandler miExit.Click, Sub() ReturnToIdleView()
        trayMenu.Items.Add(miOverlay)
        trayMenu.Items.Add(miCompact)
        trayMenu.Items.Add(New ToolStripSeparator())
        trayMenu.Items.Add(miExit)

        tray = New NotifyIcon With {
            .Icon = SystemIcons.Application,
            .Text = "CL-SAMS",
            .Visible = True,
            .ContextMenuStrip = trayMenu
        }
        AddHandler tray.DoubleClick, Sub() ShowOverlay()
    End Sub

    ' Tray icon & mini UI state
    Private tray As NotifyIcon
    Private trayMenu As ContextMenuStrip
    Private mini As MiniForm
    ''' <summary>
    ''' Only while this is True do FormClosing and WndProc let the window close or the Windows
    ''' session end.
    ''' </summary>
    Private exitRequested As Boolean = False
    ''' <summary>
    ''' True for the life of OpenSettingsDialog; the focus timer and both KeyPress handlers stand
    ''' down while it is set.
    ''' </summary>
    Private settingsDialogOpen As Boolean = False

    ' Duplicate suppression & in-flight guard
    Private lastUid As String = String.Empty
    ''' <summary>
    ''' Paired with lastUid so HandleScan can drop the same card read again within 1.5 s.
    ''' </summary>
    Private lastScanAtUtc As Date = Date.MinValue
    ''' <summary>
    ''' True while a scan request awaits the server; further scans are dropped, not queued, until it
    ''' clears.
    ''' </summary>
    Private scanInFlight As Boolean = False

    ' --- State ---
    Private settings As AppSettings
    Private api As ApiClient
    Private queue As QueueStore
    ''' <summary>
    ''' Fires once, 10 s after each flush finishes, because FlushQueueAsync restarts it.
    ''' </summary>
    Private flushTimer As System.Timers.Timer
    ''' <summary>
    ''' Three-second one-shot that clears the result panel; each result display stops and restarts
    ''' it, so the latest result gets the full three seconds.
    ''' </summary>
    Private clearTimer As System.Timers.Timer

    ' Fullscreen keyboard hook - CRITICAL for kiosk functionality
    ' The low-level keyboard hook blocks system keys (Win+Tab, Alt+Tab, Win+D, etc.)
    ' This must remain installed to prevent students from exiting the overlay

    Private focusTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Characters typed by the reader since the last Enter or Backspace; the UID is taken from
    ''' here, not from HiddenInput's text.
    ''' </summary>
    Private buffer As String = String.Empty

    Private Sub ConfigureOverlayWindow()
        TopMost = True
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ' Normal rather than Maximized, so the Bounds set below decide size and position.
        WindowState = Windows.Forms.FormWindowState.Normal
        ' Cover the screen that hosts the form
        Dim screenBounds As Rectangle = Screen.FromControl(Me).Bounds
        Me.Bounds = screenBounds
    End Sub

    Private Sub ShowOverlay()
        ' Always reposition/resize overlay to dominant screen
        Try
            ConfigureOverlayWindow()

            ' Show input panel, hide result
            LabelPrompt.Visible = False
            HiddenInput.Visible = True
            PanelResult.Visible = False
            PanelInput.Visible = True
            PanelInput.BringToFront()
            ' Bring form to front with better focus handling
            Me.Show()
            Me.BringToFront()
            HiddenInput.Focus()
            ' Layout runs after Show, so centring uses the final client size.
            LayoutCenterUI()

            ' Re-arm the hook to catch any software shortcuts
            InstallKeyboardHook()

        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Reached through Invoke from clearTimer; puts the overlay back to the input panel and empties
    ''' both the typed text and the masked display.
    ''' </summary>
    Private Sub ClearResult()
        PanelResult.Visible = False
        LabelStudent.Text = ""
        LabelAction.Text = ""
        HiddenInput.Text = ""
        HiddenInput.Focus()
        ' Clear RFID display
        If RfidTextDisplay IsNot Nothing Then
            RfidTextDisplay.Text = ""
        End If
        ' Show input panel when result clears
        If PanelInput IsNot Nothing Then
            PanelInput.Visible = True
            PanelInput.BringToFront()
            LayoutCenterUI()
        End If
    End Sub

    Private Sub HiddenInput_GotFocus(sender As Object, e As EventArgs) Handles HiddenInput.GotFocus
        ' Hide the caret when text box receives focus
        Try
            ' Hiding the caret lasts only while the box has focus, so it is hidden again on every
            ' focus gain.
            HideCaret(HiddenInput.Handle)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows a queued-offline result and starts the same 3-second clear countdown as a normal
    ''' result.
    ''' </summary>
    Private Sub ShowOffline(uid As String)
        PanelResult.Visible = True
        PanelResult.BackColor = Color.White
        LabelAction.Text = "OFFLINE - queued"
        LabelStudent.Text = $"UID: {uid}"
        ListLog.Items.Insert(0, $"{NowPHT:t} OFFLINE queued {uid}")
        clearTimer.Stop()
        clearTimer.Start()
        LabelPrompt.Visible = False
        If PanelInput IsNot Nothing Then PanelInput.Visible = False
        PanelResult.BringToFront()
        LayoutCenterUI()
    End Sub

    Private Sub ShowResult(resp As ScanResponse)
        ' A scan the server refuses, such as an unknown card, shows as denied with the server's message
        Dim action As String = If(resp.ok, If(resp.action, ""), "denied")
        ' The name comes from the student record when one is present; a refusal with no student
        ' shows the server message, or "Unknown" if there is none.
        Dim studentName As String = If(resp.student IsNot Nothing, resp.student.name, If(resp.message, "Unknown"))

        ' A login switches to the session view unless another student holds the session
        If action.Equals("login", StringComparison.OrdinalIgnoreCase) Then
            ' Example: student 7 holds the session and student 9's card returns a login; 9 ≠ 7, so
            ' the denial panel shows and the session stays with 7. If student 7 scans again, the
            ' session view is entered again with the new response.
            Dim denied As Boolean = False
            ' Check if already logged in - must differentiate between same student vs different student
            If currentStudentId > 0 Then
                ' Get incoming student ID from response
                Dim incomingId As Integer = If(resp IsNot Nothing AndAlso resp.student IsNot Nothing, resp.student.id, 0)

                ' If a DIFFERENT student scans -> deny the login and show denial screen
                If incomingId <> currentStudentId Then
                    PanelResult.Visible = True
                    PanelResult.BackColor = Color.White
                    LabelStudent.Text = studentName
                    LabelAction.Text = $"denied at {NowPHT:t}"
                    clearTimer.Stop()
                    clearTimer.Start()
                    LabelPrompt.Visible = False
                    If PanelInput IsNot Nothing Then PanelInput.Visible = False
                    PanelResult.BringToFront()
                    LayoutCenterUI()
                    action = "denied"
                    denied = True
                End If
            End If

            If Not denied Then
                ' HandleScan set lastUid to this scan's trimmed UID just before the request, so it
                ' names the card that opened the session.
                currentUid = lastUid
                EnterSessionView(resp)
            End If
        Else
            ' Normal success display for other actions
            PanelResult.Visible = True
            PanelResult.BackColor = Color.White
            LabelStudent.Text = studentName
            LabelAction.Text = $"{action} at {NowPHT:t}"

            clearTimer.Stop()
            clearTimer.Start()

            LabelPrompt.Visible = False
            If PanelInput IsNot Nothing Then PanelInput.Visible = False
            PanelResult.BringToFront()
            LayoutCenterUI()
        End If

        ' Every outcome is logged at the top of ListLog, a blocked login under the action word
        ' "denied".
        ListLog.Items.Insert(0, $"{NowPHT:t} {action} {studentName}")
    End Sub

    ' Transition to session view after successful login
    Private Sub EnterSessionView(resp As ScanResponse)
        ' A response with no student leaves currentStudentId at 0, which the rest of the form
        ' treats as no session.
        currentStudentId = If(resp.student IsNot Nothing, resp.student.id, 0)
        currentStudentNo = If(resp.student IsNot Nothing, resp.student.student_no, String.Empty)
        currentStudentName = If(resp.student IsNot Nothing, resp.student.name, String.Empty)
        currentSessionId = If(resp.session IsNot Nothing, resp.session.id, 0)

        ' Hide the overlay once login is successful
        UninstallKeyboardHook()
        ' Hiding the overlay also makes FocusTimer_Tick and both KeyPress handlers stand down,
        ' since they check Visible.
        Me.Hide()

        ' Show compact session monitor
        ShowMini()
    End Sub

    ' Return the UI to idle scan view after logout
    Private Sub ReturnToIdleView()
        ' The session fields are cleared first because the timers and input handlers key off
        ' currentStudentId being 0.
        currentStudentId = 0
        currentStudentNo = String.Empty
        currentStudentName = String.Empty
        currentSessionId = 0

        ' Hide mini if visible
        Try
            If mini IsNot Nothing AndAlso mini.Visible Then mini.Hide()
        Catch
        End Try

        ' Show prompt and hidden input for next scan
        LabelPrompt.Visible = False
        HiddenInput.Visible = True
        HiddenInput.Text = ""
        HiddenInput.Focus()
        PanelResult.Visible = False
        ShowOverlay()
    End Sub

    ' Centering helper to place controls accounting for title header
    Private Sub CenterInUsableArea(ctrl As Control, Optional bias As Double = 0)
        If ctrl Is Nothing OrElse Not ctrl.Visible Then Exit Sub
        Dim minMargin As Integer = 10
        Dim topOffset As Integer = If(TitlePanel Is Nothing, 0, TitlePanel.Height)
        Dim availH As Integer = ClientSize.Height - topOffset
        Dim x As Integer = (ClientSize.Width - ctrl.Width) \ 2
        ' Example: a 1920×1080 client, title height 80, a 600×400 control and bias 0.9 give availH
        ' 1000, x 660, y = 80 + 300 + 225 = 605. Bias is clamped to 0..1 and shifts the control
        ' down by at most a quarter of the usable height.
        Dim y As Integer = topOffset + (availH - ctrl.Height) \ 2 + CInt(Math.Max(0.0, Math.Min(1.0, bias)) * availH * 0.25)
        ctrl.Left = Math.Max(minMargin, x)
        ' Clamped so the control never slides under the title panel or off the left edge, keeping
        ' a 10-pixel margin.
        ctrl.Top = Math.Max(topOffset + minMargin, y)
    End Sub

    ' Recenter overlay elements for current form size
    Private Sub LayoutCenterUI()
        CenterInUsableArea(LabelPrompt)
        CenterInUsableArea(PanelResult)
        ' With a bias of 0.9, PanelInput sits 22.5% of the usable height below centre.
        CenterInUsableArea(PanelInput, 0.9)
    End Sub

    Private Sub MainForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        LayoutCenterUI()
    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Ensure kiosk-style focus
        Me.KeyPreview = True
        ShowOverlay()

    End Sub

    Private Sub MainForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Handle backspace specifically - clear all input
        If e.KeyCode = Keys.Back Then
            ' Backspace discards the whole partial UID, not one character, so a misread starts
            ' fresh.
            buffer = String.Empty
            HiddenInput.Text = ""
            HiddenInput.Focus()
            Try
                If RfidTextDisplay IsNot Nothing Then
                    RfidTextDisplay.Text = ""
                End If
            Catch
            End Try
            e.Handled = True
            Return
        End If

        ' Escape is ignored here
        If e.KeyCode = Keys.Escape Then
            Return
        End If

        ' F11: Toggle compact list visibility
        If e.KeyCode = Keys.F11 Then
            ' Only toggles ListLog, which MainForm_Load hides at start.
            ListLog.Visible = Not ListLog.Visible
            Return
        End If

        ' F12: Open Settings window
        If e.KeyCode = Keys.F12 Then
            OpenSettingsDialog()
            Return
        End If

        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.I Then
            ' Return to idle scan view
            ReturnToIdleView()
            Return
        End If
        ' Logout shortcut (Ctrl+Shift+L)
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.L Then
            If currentStudentId > 0 AndAlso Not logoutInFlight Then
                ' Not awaited; passing True brings the overlay back even if logout fails.
                SafeForceLogoutAsync(True)
            End If
            Return
        End If
        ' Settings shortcut (Ctrl+Shift+S)
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.S Then
            OpenSettingsDialog()
            Return
        End If

        ' Ctrl+Shift+Esc / Ctrl+Shift+Del: nothing to do here
        If e.Control AndAlso e.Shift AndAlso (e.KeyCode = Keys.Escape OrElse e.KeyCode = Keys.Delete) Then
            Return
        End If

        ' Note: Most system shortcuts are blocked via low-level keyboard hook
    End Sub

    Private Sub HiddenInput_KeyPress(sender As Object, e As KeyPressEventArgs) Handles HiddenInput.KeyPress
        ' Reject all input when overlay is not visible (session is active)
        If Not Me.Visible OrElse currentStudentId > 0 Then
            e.Handled = True
            Return
        End If

        ' Don't process keystrokes when settings dialog is open
        If settingsDialogOpen Then
            Return
        End If

        ' UID scan termination
        If e.KeyChar = ChrW(13) Then ' Enter = end of UID
            Dim uid = buffer
            buffer = String.Empty
            HiddenInput.Text = "" ' Clear the buffer
            e.Handled = True
            ' Hide input panel when processing scan
            If PanelInput IsNot Nothing Then PanelInput.Visible = False
            ' Clear RFID display
            If RfidTextDisplay IsNot Nothing Then
                RfidTextDisplay.Text = ""
            End If
            HandleScan(uid)
        ElseIf Not Char.IsControl(e.KeyChar) Then
            ' Other control characters are ignored; Backspace is handled in MainForm_KeyDown.
            buffer &= e.KeyChar
            ' Update RFID display with asterisks (normal use mode)
            Try
                If RfidTextDisplay IsNot Nothing AndAlso PanelInput IsNot Nothing AndAlso PanelInput.Visible Then
                    ' The mask matches the buffer length: a 10-character UID shows ten asterisks.
                    RfidTextDisplay.Text = New String("*"c, buffer.Length)
                End If
            Catch
            End Try
        End If
    End Sub
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Prevent closing for fullscreen kiosk unless explicitly exiting
        If Not exitRequested Then
            ' Cancelling and re-showing the overlay turns any close attempt into a return to the
            ' kiosk view.
            e.Cancel = True
            ShowOverlay()
            Exit Sub
        End If
        ' Teardown runs only on a real exit: the hook is removed, the focus timer stopped and the
        ' shutdown-block text released.
        UninstallKeyboardHook()
        Try
            If focusTimer IsNot Nothing Then
                focusTimer.Enabled = False
                focusTimer.Dispose()
            End If
        Catch
        End Try
        Try
            ShutdownBlockReasonDestroy(Me.Handle)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same guards as HiddenInput_KeyPress to keys the form sees through KeyPreview.
    ''' </summary>
    Private Sub MainForm_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        ' Reject all input when overlay is not visible (session is active)
        If Not Me.Visible OrElse currentStudentId > 0 Then
            e.Handled = True
            Return
        End If

        ' Don't process keystrokes when settings dialog is open
        If settingsDialogOpen Then
            Return
        End If
    End Sub

    ''' <summary>
    ''' A click anywhere on the form returns focus to the hidden input, so the next card read is
    ''' captured.
    ''' </summary>
    Private Sub MainForm_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        HiddenInput.Focus()
    End Sub

    ' Prevent window from closing through normal means
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Block session-end messages and WM_CLOSE unless exiting
        If m.Msg = &H11 Then ' WM_QUERYENDSESSION
            If Not exitRequested Then
                ' A zero result refuses the end-session query, and returning skips the base
                ' handler so the refusal stands.
                m.Result = IntPtr.Zero
                Return
            End If
        ElseIf m.Msg = &H16 Then ' WM_ENDSESSION
            If Not exitRequested Then
                m.Result = IntPtr.Zero
                Return
            End If
        ElseIf m.Msg = &H10 Then ' WM_CLOSE
            If Not exitRequested Then
                ' WM_CLOSE is consumed and the overlay re-shown, so this message never closes the
                ' form unless exitRequested is set.
                ShowOverlay()
                Return
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    Private Async Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Order matters here: ApiClient is built from the loaded settings, and api and queue must
        ' exist before any timer or scan uses them.
        settings = AppSettings.Load()
        api = New ApiClient(settings)
        queue = New QueueStore()
        LabelPrompt.Text = "Tap your ID..."
        HiddenInput.Text = ""
        HiddenInput.Focus()
        Try
            HideCaret(HiddenInput.Handle)
        Catch
        End Try
        Try
            StartWatchdog()
        Catch
        End Try
        Try
            ShutdownBlockReasonCreate(Me.Handle, "CL-SAMS is actively monitoring student access. Please use the tray menu to exit.")
        Catch
        End Try

        ' Register this machine with the server
        Try
            ' A successful registration stores the server's machine id, which forced logout needs;
            ' a failure only shows an error and keeps whatever id was saved before.
            Dim reg As RegisterMachineResponse = Await api.RegisterMachineAsync(MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac(), settings.Location)
            If reg IsNot Nothing AndAlso reg.ok Then
                settings.MachineId = reg.machine_id
                settings.Save()
            End If
        Catch ex As Exception
            MessageBox.Show("Register machine error: " & ex.ToString(), "API Error")
        End Try

        flushTimer = New System.Timers.Timer(10000)
        AddHandler flushTimer.Elapsed, Async Sub(s, args) Await FlushQueueAsync()
        ' One flush at a time: FlushQueueAsync starts the timer again when it is done
        flushTimer.AutoReset = False
        flushTimer.Enabled = True

        clearTimer = New System.Timers.Timer(3000)
        ' Elapsed runs on a pool thread, so ClearResult is marshalled to the UI thread with
        ' Invoke.
        AddHandler clearTimer.Elapsed, Sub(s, args) Invoke(New Action(AddressOf ClearResult))
        clearTimer.AutoReset = False

        ' A Windows Forms timer ticks on the UI thread, so FocusTimer_Tick can touch controls
        ' directly.
        focusTimer = New System.Windows.Forms.Timer()
        focusTimer.Interval = 500
        AddHandler focusTimer.Tick, AddressOf FocusTimer_Tick
        focusTimer.Enabled = True

        InitTray()
        ConfigureOverlayWindow()
        LoadBackgroundGif()
        ShowOverlay()
        LayoutCenterUI()
        Try
            ' The log list starts hidden; F11 shows it.
            ListLog.Visible = False
        Catch
        End Try
    End Sub

    ' Send queued offline scans to the server
    Private Async Function FlushQueueAsync() As Task
        Try
            ' FlushAsync returns how many queued scans were sent; only a positive count is logged,
            ' through Invoke because this runs on a timer thread.
            Dim flushed As Integer = Await queue.FlushAsync(api)
            If flushed > 0 Then
                Invoke(New Action(Sub() ListLog.Items.Insert(0, $"Flushed {flushed} queued scans")))
            End If
        Catch ex As Exception
            MessageBox.Show("Flush queue error: " & ex.ToString(), "API Error")
        Finally
            ' Restarted in Finally so flushing continues after an error; with AutoReset off, two
            ' flushes never overlap.
            flushTimer.Start()
        End Try
    End Function

    Private Async Sub HandleScan(uid As String)
        ' Blank input, such as a lone Enter, is dropped before the duplicate check so it never
        ' overwrites lastUid.
        If String.IsNullOrWhiteSpace(uid) Then Return

        ' Ignore repeated reads of the same card and overlapping scans
        Dim nowUtc As Date = Date.UtcNow
        Dim cleanUid As String = uid.Trim()
        ' Example: the same card read at t=0 and again at t=1.2 s is ignored, and at t=1.6 s it is
        ' sent. A different UID goes at once unless a request is still in flight. The comparison
        ' ignores case.
        If scanInFlight OrElse (String.Equals(cleanUid, lastUid, StringComparison.OrdinalIgnoreCase) AndAlso (nowUtc - lastScanAtUtc).TotalMilliseconds < 1500) Then
            Return
        End If
        ' Recorded before the request, so a repeat read during the await is already suppressed.
        scanInFlight = True
        lastUid = cleanUid
        lastScanAtUtc = nowUtc

        Try
            Dim resp As ScanResponse = Await api.ScanAsync(cleanUid, MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac())
            If resp Is Nothing Then
                ' A null response is treated as a failure and takes the offline path.
                Throw New Exception("API error")
            End If
            ShowResult(resp)
            System.Media.SystemSounds.Asterisk.Play()
        Catch ex As Exception
            MessageBox.Show("Scan API error: " & ex.ToString(), "API Error")
            ' Any failure, a server error included, queues the scan with a UTC ISO-8601 timestamp
            ' for FlushQueueAsync to send later.
            queue.Enqueue(New QueuedScan With {
                .Uid = cleanUid,
                .Ts = Date.UtcNow.ToString("o"),
                .Hostname = MachineInfo.GetHostname(),
                .Mac = MachineInfo.GetPrimaryMac()
            })
            ShowOffline(cleanUid)
            System.Media.SystemSounds.Hand.Play()
        Finally
            ' Cleared in Finally so a failed request never leaves scanning blocked.
            scanInFlight = False
        End Try
    End Sub

    Private Async Function SafeForceLogoutAsync(Optional forceReturnOverlay As Boolean = False) As Task
        ' Only one logout runs at a time; a request made while one is pending returns at once.
        If logoutInFlight Then Return
        logoutInFlight = True
        If logoutButton IsNot Nothing Then
            logoutButton.Enabled = False
        End If

        ' Tries, in order, a forced logout by student and machine, a repeat scan of the session
        ' UID, then queueing that scan offline; a server-confirmed logout returns to idle.
        Try
            ' Make sure the machine is registered first
            If settings.MachineId <= 0 Then
                Try
                    Dim reg As RegisterMachineResponse = Await api.RegisterMachineAsync(MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac(), settings.Location)
                    If reg IsNot Nothing AndAlso reg.ok Then
                        settings.MachineId = reg.machine_id
                        settings.Save()
                    End If
                Catch
                End Try
            End If

            ' Preferred path: force logout by student and machine
            If currentStudentId > 0 AndAlso settings.MachineId > 0 Then
                Try
                    Dim logoutResp As ForceLogoutResponse = Await api.ForceLogoutAsync(currentStudentId, settings.MachineId, currentUid)
                    If logoutResp IsNot Nothing AndAlso logoutResp.ok Then
                        ListLog.Items.Insert(0, $"{NowPHT:t} logout {currentStudentName}")
                        ReturnToIdleView()
                        Return
                    End If
                Catch
                End Try
            End If

            ' Fallback: scan the same UID again to log out
            If Not String.IsNullOrWhiteSpace(currentUid) Then
                Try
                    Dim scanResp As ScanResponse = Await api.ScanAsync(currentUid, MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac())
                    ' The repeat scan counts only when the server answers with the action
                    ' "logout"; any other answer falls through to the failure message.
                    If scanResp IsNot Nothing AndAlso scanResp.ok AndAlso String.Equals(scanResp.action, "logout", StringComparison.OrdinalIgnoreCase) Then
                        ListLog.Items.Insert(0, $"{NowPHT:t} logout {currentStudentName}")
                        ReturnToIdleView()
                        Return
                    End If
                    MessageBox.Show("Logout failed via fallback scan.", "Logout Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    ' Only the Ctrl+Shift+L path passes True, which returns to idle even though
                    ' the logout failed; the button keeps the session view.
                    If forceReturnOverlay Then
                        ReturnToIdleView()
                    End If
                    Return
                Catch
                    ' Offline: queue the logout scan for later
                    Try
                        ' Reached when the repeat scan threw; the same UID is queued so a later
                        ' flush can perform the logout.
                        queue.Enqueue(New QueuedScan With {
                            .Uid = currentUid,
                            .Ts = Date.UtcNow.ToString("o"),
                            .Hostname = MachineInfo.GetHostname(),
                            .Mac = MachineInfo.GetPrimaryMac()
                        })
                        ListLog.Items.Insert(0, $"{NowPHT:t} queued logout for {currentStudentName}")
                        MessageBox.Show("Offline: logout queued and will retry when online.", "Offline Mode", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        If forceReturnOverlay Then
                            ReturnToIdleView()
                        End If
                        Return
                    Catch
                        MessageBox.Show("Unable to queue logout while offline.", "Logout Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        If forceReturnOverlay Then
                            ReturnToIdleView()
                        End If
                        Return
                    End Try
                End Try
            End If

            ' Reached only when currentUid is blank and the forced logout did not succeed, for
            ' example when the machine id is still 0.
            MessageBox.Show("Unable to log out at this time. Please try again.", "Logout Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If forceReturnOverlay Then
                ReturnToIdleView()
            End If
        Finally
            ' Finally also runs on each Return above, so the guard and the button are reset on
            ' every path.
            logoutInFlight = False
            If logoutButton IsNot Nothing Then
                logoutButton.Enabled = True
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes False, so a failed logout from the button leaves the student in the session view.
    ''' </summary>
    Private Async Sub LogoutButton_Click(sender As Object, e As EventArgs)
        Await SafeForceLogoutAsync(False)
    End Sub

    Private Async Sub OpenSettingsDialog()
        If settingsDialogOpen Then Return
        settingsDialogOpen = True
        ' The previous TopMost and KeyPreview values are saved so Finally can restore them whether
        ' or not the dialog is accepted.
        Dim prevTopMost As Boolean = TopMost
        Dim prevKeyPreview As Boolean = KeyPreview

        Try
            ' Let the dialog take focus and keys
            TopMost = False
            KeyPreview = False
            ' The hook is removed so the dialog receives every key; the focus timer also stands
            ' down because settingsDialogOpen is True.
            UninstallKeyboardHook()
            Try
                If PanelInput IsNot Nothing Then
                    PanelInput.Visible = False
                End If
            Catch
            End Try

            Using dlg As New SettingsForm(settings)
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    ' On OK the settings are reread and a new ApiClient built, then the machine is
                    ' registered again so the new settings take effect.
                    settings = AppSettings.Load()
                    api = New ApiClient(settings)
                    Try
                        Dim reg As RegisterMachineResponse = Await api.RegisterMachineAsync(MachineInfo.GetHostname(), MachineInfo.GetPrimaryMac(), settings.Location)
                        If reg IsNot Nothing AndAlso reg.ok Then
                            settings.MachineId = reg.machine_id
                            settings.Save()
                        End If
                    Catch ex As Exception
                        MessageBox.Show("Register machine error: " & ex.ToString(), "API Error")
                    End Try
                End If
            End Using
        Finally
            KeyPreview = prevKeyPreview
            TopMost = prevTopMost
            settingsDialogOpen = False
            HiddenInput.Focus()
            Try
                If PanelInput IsNot Nothing Then
                    PanelInput.Visible = True
                    PanelInput.BringToFront()
                End If
            Catch
            End Try
            ' The hook is put back only if the overlay is visible; during a session the form is
            ' hidden and the hook stays off.
            If Me.Visible Then
                InstallKeyboardHook()
            End If
        End Try
    End Sub

    Private Sub ShowMini()
        ' Ensure mini exists
        If mini Is Nothing OrElse mini.IsDisposed Then
            mini = New MiniForm()
            mini.Initialize(currentUid, currentStudentId, currentStudentNo, currentStudentName, currentSessionId, api, queue)
            AddHandler mini.LogoutRequested, Async Sub(forceReturn As Boolean)
                                                 Await SafeForceLogoutAsync(forceReturn)
                                             End Sub
            AddHandler mini.DetailsRequested, Sub()
                                                  If currentStudentId > 0 Then
                                                      Dim dlg As New StudentDetailsForm(api, currentStudentId, currentStudentName)
                                                      ' Opened modeless with this form as owner; each
                                                      ' request opens a new details window.
                                                      dlg.Show(Me)
                                                  End If
                                              End Sub
            ' Ensure UI returns to idle state after successful logout
            AddHandler mini.LogoutCompleted, Sub() ReturnToIdleView()
        Else
            ' Reinitialize with current session data
            mini.Initialize(currentUid, currentStudentId, currentStudentNo, currentStudentName, currentSessionId, api, queue)
        End If
        mini.SetStudent(currentStudentName, currentStudentNo)
        mini.ShowWithoutFocus()
    End Sub
End Class
