Partial Class MiniForm
    Inherits Form
    Private lblName As Label
    Private btnLogout As Button
    Private ToolTip1 As ToolTip
    Private hiddenInput As TextBox

    Private Sub InitializeComponent()
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.StartPosition = FormStartPosition.Manual
        Me.TopMost = True
        Me.ShowInTaskbar = True
        Me.MinimizeBox = True
        Me.MaximizeBox = False
        Me.AutoScaleMode = AutoScaleMode.Dpi
        Me.ClientSize = New Size(300, 100)
        Me.Text = "Logged in"

        ' Don't prevent activation; we manage focus ourselves
        Me.KeyPreview = True

        ' Hidden textbox to capture RFID input
        hiddenInput = New TextBox() With {
            .Left = -100,
            .Top = -100,
            .Width = 1,
            .Height = 1,
            .TabStop = False
        }
        AddHandler hiddenInput.KeyPress, AddressOf HiddenInput_KeyPress
        AddHandler hiddenInput.GotFocus, AddressOf HiddenInput_GotFocus
        Me.Controls.Add(hiddenInput)

        ' Label to show student name
        lblName = New Label() With {
            .AutoSize = True,
            .Left = 8,
            .Top = 8,
            .Font = New Drawing.Font("Segoe UI", 11, FontStyle.Bold)
        }
        lblName.Cursor = Cursors.Hand
        ToolTip1 = New ToolTip()
        ToolTip1.SetToolTip(lblName, "Click to view details")
        AddHandler lblName.Click, Sub() RaiseEvent DetailsRequested()

        ' Logout button
        btnLogout = New Button With {
            .Text = "Logout",
            .Width = 76,
            .Height = 28
        }
        AddHandler btnLogout.Click, Sub() RaiseEvent LogoutRequested(True)

        Me.Controls.Add(lblName)
        Me.Controls.Add(btnLogout)

        ' Layout/resize handlers
        LayoutControls()
        AddHandler Me.Resize, Sub() LayoutControls()

        ' Ensure focus to hidden input when the mini form is shown
        AddHandler Me.Shown, AddressOf MiniForm_Shown
    End Sub
End Class
