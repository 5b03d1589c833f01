''' <summary>
''' A fixed-size dialog that shows one student's account details and their sessions from the last 30
''' days. The constructor builds every control in code and only hooks the Shown event, so
''' LoadDataAsync runs once the window is visible. LoadDataAsync fetches the student record, then
''' the sessions, and fills the labels and grid, passing each timestamp through ToPHT. Any exception
''' during loading ends in an error message box.
''' </summary>
Public Class StudentDetailsForm

    Private ReadOnly _api As ApiClient
    Private ReadOnly _studentId As Integer
    Private ReadOnly _studentName As String

    Public Sub New(api As ApiClient, studentId As Integer, studentName As String)
        _api = api
        _studentId = studentId
        _studentName = studentName

        Text = "Account Details"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(720, 480)

        lblTitle = New Label() With {.AutoSize = True, .Left = 12, .Top = 12}
        lblTitle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        lblTitle.Text = _studentName

        lblStudentNo = New Label() With {.AutoSize = True, .Left = 12, .Top = 44}
        lblStudentNo.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        lblStudentNo.Text = "Student No.:"

        lblRfid = New Label() With {.AutoSize = True, .Left = 12, .Top = 68}
        lblRfid.Font = New Font("Segoe UI", 10, FontStyle.Regular)
        lblRfid.Text = "RFID UID:"

        ' The grid spans 720-24 = 696 wide and 480-152 = 328 tall from y=100, ending at 428 and
        ' leaving the strip below for the Close button.
        grid = New DataGridView() With {
            .Left = 12,
            .Top = 100,
            .Width = ClientSize.Width - 24,
            .Height = ClientSize.Height - 152,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
        }
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom

        btnClose = New Button() With {
            .Text = "Close",
            .Width = 90,
            .Height = 30,
            .Left = ClientSize.Width - 12 - 90,
            .Top = ClientSize.Height - 40
        }
        btnClose.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        AddHandler btnClose.Click, Sub() Close()

        Controls.Add(lblTitle)
        Controls.Add(lblStudentNo)
        Controls.Add(lblRfid)
        Controls.Add(grid)
        Controls.Add(btnClose)

        ' LoadDataAsync catches its own exceptions, so this async handler needs no try block of
        ' its own.
        AddHandler Shown, Async Sub(sender, e)
            Await LoadDataAsync()
        End Sub
    End Sub

    ''' <summary>
    ''' The parsed value is relabelled as UTC without shifting, then converted to Singapore Standard
    ''' Time (UTC+8), so 16:30 becomes 00:30 the next day. Blank input gives an empty string, and a
    ''' parse or zone-lookup failure returns the input unchanged.
    ''' </summary>
    Private Function ToPHT(utcStr As String) As String
        If String.IsNullOrWhiteSpace(utcStr) Then Return ""
        Try
            Dim utc = DateTime.SpecifyKind(DateTime.Parse(utcStr), DateTimeKind.Utc)
            Dim tz = TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
            Dim pht = TimeZoneInfo.ConvertTimeFromUtc(utc, tz)
            Return pht.ToString("yyyy-MM-dd HH:mm")
        Catch
            Return utcStr
        End Try
    End Function

    Private Async Function LoadDataAsync() As Task
        Try
            Dim details = Await _api.GetStudentAsync(_studentId)
            ' On a failed or empty lookup the title keeps the name passed to the constructor, and
            ' sessions are still loaded.
            If details IsNot Nothing AndAlso details.ok AndAlso details.student IsNot Nothing Then
                lblTitle.Text = details.student.name
                lblStudentNo.Text = "Student No.: " & details.student.student_no
                lblRfid.Text = "RFID UID: " & details.student.rfid_uid
            Else
                lblStudentNo.Text = "Student No.: (unavailable)"
                lblRfid.Text = "RFID UID: (unavailable)"
            End If

            ' Default to the last 30 days
            Dim fromDate = DateTime.UtcNow.AddDays(-30).ToString("yyyy-MM-dd")
            ' Both bounds are UTC calendar dates, so the 30-day window is computed in UTC rather
            ' than local time.
            Dim toDate = DateTime.UtcNow.ToString("yyyy-MM-dd")

            Dim sessions = Await _api.GetSessionsByStudentAsync(_studentId, fromDate, toDate)

            ' Rebuilding the columns on each load keeps repeated loads from adding duplicate
            ' columns.
            grid.Columns.Clear()
            grid.Columns.Add("login", "Login (PHT)")
            grid.Columns.Add("logout", "Logout (PHT)")
            grid.Columns.Add("duration", "Duration")
            grid.Columns.Add("machine", "Machine")
            grid.Columns.Add("location", "Location")

            grid.Rows.Clear()
            If sessions IsNot Nothing AndAlso sessions.ok AndAlso sessions.items IsNot Nothing Then
                For Each r In sessions.items
                    Dim dur As String = ""
                    ' A session with no duration gets a blank cell.
                    If r.duration_seconds.HasValue Then
                        Dim ts = TimeSpan.FromSeconds(r.duration_seconds.Value)
                        ' Hours come from TotalHours so they don't wrap at a day: 90061 seconds
                        ' shows as 25:01:01.
                        dur = $"{Math.Floor(ts.TotalHours):00}:{ts.Minutes:00}:{ts.Seconds:00}"
                    End If

                    grid.Rows.Add(
                        ToPHT(r.login_at),
                        ToPHT(r.logout_at),
                        dur,
                        r.hostname,
                        r.location
                    )
                Next
            End If
        Catch ex As Exception
            ' Rows already added before a failure stay in the grid.
            MessageBox.Show("Failed to load details: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function
End Class
