<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        HiddenInput = New TextBox()
        LabelPrompt = New Label()
        PanelResult = New Panel()
        LabelAction = New Label()
        LabelStudent = New Label()
        ListLog = New ListBox()
        PictureBackground = New PictureBox()
        TitlePanel = New Panel()
        LabelTitle = New Label()
        PictureLogo = New PictureBox()
        PanelInput = New Panel()
        LabelInput = New Label()
        RfidTextDisplay = New TextBox()
        PanelResult.SuspendLayout()
        TitlePanel.SuspendLayout()
        CType(PictureLogo, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' HiddenInput
        ' 
        HiddenInput.AcceptsReturn = True
        HiddenInput.BackColor = SystemColors.Control
        HiddenInput.BorderStyle = BorderStyle.None
        HiddenInput.ForeColor = SystemColors.Control
        HiddenInput.Location = New Point(14, 14)
        HiddenInput.Margin = New Padding(4, 3, 4, 3)
        HiddenInput.MaxLength = 256
        HiddenInput.Name = "HiddenInput"
        HiddenInput.PasswordChar = "*"c
        HiddenInput.Size = New Size(1, 16)
        HiddenInput.TabIndex = 0
        HiddenInput.TabStop = False
        ' 
        ' LabelPrompt
        ' 
        LabelPrompt.Anchor = AnchorStyles.None
        LabelPrompt.BackColor = Color.White
        LabelPrompt.BorderStyle = BorderStyle.FixedSingle
        LabelPrompt.Font = New Font("Segoe UI", 26F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        LabelPrompt.Location = New Point(40, 140)
        LabelPrompt.Margin = New Padding(4, 0, 4, 0)
        LabelPrompt.Name = "LabelPrompt"
        LabelPrompt.Padding = New Padding(20)
        LabelPrompt.Size = New Size(600, 110)
        LabelPrompt.TabIndex = 1
        LabelPrompt.Text = "Tap your ID..."
        LabelPrompt.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' PanelResult
        ' 
        PanelResult.Anchor = AnchorStyles.None
        PanelResult.BackColor = Color.White
        PanelResult.BorderStyle = BorderStyle.FixedSingle
        PanelResult.Controls.Add(LabelAction)
        PanelResult.Controls.Add(LabelStudent)
        PanelResult.Location = New Point(40, 260)
        PanelResult.Margin = New Padding(4, 3, 4, 3)
        PanelResult.Name = "PanelResult"
        PanelResult.Size = New Size(640, 160)
        PanelResult.TabIndex = 2
        PanelResult.Visible = False
        ' 
        ' LabelAction
        ' 
        LabelAction.Font = New Font("Segoe UI", 16F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LabelAction.Location = New Point(4, 96)
        LabelAction.Margin = New Padding(4, 0, 4, 0)
        LabelAction.Name = "LabelAction"
        LabelAction.Size = New Size(632, 40)
        LabelAction.TabIndex = 1
        LabelAction.Text = "Action"
        LabelAction.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' LabelStudent
        ' 
        LabelStudent.Font = New Font("Segoe UI", 22F, FontStyle.Bold)
        LabelStudent.Location = New Point(4, 12)
        LabelStudent.Margin = New Padding(4, 0, 4, 0)
        LabelStudent.Name = "LabelStudent"
        LabelStudent.Size = New Size(632, 72)
        LabelStudent.TabIndex = 0
        LabelStudent.Text = "Student Name"
        LabelStudent.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' ListLog
        ' 
        ListLog.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ListLog.FormattingEnabled = True
        ListLog.IntegralHeight = False
        ListLog.ItemHeight = 15
        ListLog.Location = New Point(14, 324)
        ListLog.Margin = New Padding(4, 3, 4, 3)
        ListLog.Name = "ListLog"
        ListLog.Size = New Size(653, 152)
        ListLog.TabIndex = 3
        ' 
        ' PictureBackground
        ' 
        PictureBackground.Dock = DockStyle.Fill
        PictureBackground.Location = New Point(0, 0)
        PictureBackground.Margin = New Padding(4, 3, 4, 3)
        PictureBackground.Name = "PictureBackground"
        PictureBackground.Size = New Size(681, 417)
        PictureBackground.SizeMode = PictureBoxSizeMode.StretchImage
        PictureBackground.TabIndex = 5
        PictureBackground.TabStop = False
        ' 
        ' TitlePanel
        ' 
        TitlePanel.BackColor = Color.FromArgb(CByte(240), CByte(244), CByte(248))
        TitlePanel.Controls.Add(LabelTitle)
        TitlePanel.Controls.Add(PictureLogo)
        TitlePanel.Dock = DockStyle.Top
        TitlePanel.Location = New Point(0, 0)
        TitlePanel.Margin = New Padding(4, 3, 4, 3)
        TitlePanel.Name = "TitlePanel"
        TitlePanel.Padding = New Padding(14)
        TitlePanel.Size = New Size(681, 115)
        TitlePanel.TabIndex = 4
        ' 
        ' LabelTitle
        ' 
        LabelTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        LabelTitle.Font = New Font("Segoe UI", 16F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        LabelTitle.ForeColor = Color.Maroon
        LabelTitle.Location = New Point(117, 18)
        LabelTitle.Margin = New Padding(4, 0, 4, 0)
        LabelTitle.Name = "LabelTitle"
        LabelTitle.Size = New Size(551, 83)
        LabelTitle.TabIndex = 1
        LabelTitle.Text = "Computer Laboratory - Student Access Monitoring System"
        LabelTitle.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' PictureLogo
        ' 
        PictureLogo.BackColor = Color.WhiteSmoke
        PictureLogo.BorderStyle = BorderStyle.FixedSingle
        PictureLogo.Image = My.Resources.Resources.ccs_logo
        PictureLogo.Location = New Point(19, 18)
        PictureLogo.Margin = New Padding(4, 3, 4, 3)
        PictureLogo.Name = "PictureLogo"
        PictureLogo.Size = New Size(84, 83)
        PictureLogo.SizeMode = PictureBoxSizeMode.Zoom
        PictureLogo.TabIndex = 0
        PictureLogo.TabStop = False
        ' 
        ' PanelInput
        ' 
        PanelInput.Anchor = AnchorStyles.None
        PanelInput.BackColor = Color.White
        PanelInput.BorderStyle = BorderStyle.FixedSingle
        PanelInput.Controls.Add(RfidTextDisplay)
        PanelInput.Controls.Add(LabelInput)
        PanelInput.Location = New Point(40, 260)
        PanelInput.Margin = New Padding(4, 3, 4, 3)
        PanelInput.Name = "PanelInput"
        PanelInput.Size = New Size(600, 120)
        PanelInput.TabIndex = 6
        PanelInput.Visible = False
        ' 
        ' LabelInput
        ' 
        LabelInput.Dock = DockStyle.Top
        LabelInput.Font = New Font("Segoe UI", 14F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        LabelInput.Location = New Point(0, 0)
        LabelInput.Margin = New Padding(4, 0, 4, 0)
        LabelInput.Name = "LabelInput"
        LabelInput.Size = New Size(598, 40)
        LabelInput.TabIndex = 0
        LabelInput.Text = "Tap your ID"
        LabelInput.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' RfidTextDisplay
        ' 
        RfidTextDisplay.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        RfidTextDisplay.Font = New Font("Segoe UI", 18F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        RfidTextDisplay.Location = New Point(20, 60)
        RfidTextDisplay.Margin = New Padding(4, 3, 4, 3)
        RfidTextDisplay.Name = "RfidTextDisplay"
        RfidTextDisplay.ReadOnly = True
        RfidTextDisplay.Size = New Size(560, 39)
        RfidTextDisplay.TabIndex = 1
        RfidTextDisplay.TabStop = False
        RfidTextDisplay.TextAlign = HorizontalAlignment.Center
        ' 
        ' MainForm
        ' 
        AutoScaleDimensions = New SizeF(96F, 96F)
        AutoScaleMode = AutoScaleMode.Dpi
        BackColor = Color.White
        ClientSize = New Size(681, 417)
        Controls.Add(PictureBackground)
        Controls.Add(TitlePanel)
        Controls.Add(PanelInput)
        Controls.Add(ListLog)
        Controls.Add(PanelResult)
        Controls.Add(LabelPrompt)
        Controls.Add(HiddenInput)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Margin = New Padding(4, 3, 4, 3)
        MaximizeBox = False
        MinimizeBox = False
        Name = "MainForm"
        StartPosition = FormStartPosition.CenterScreen
        Text = "CL-SAMS Client"
        PanelResult.ResumeLayout(False)
        TitlePanel.ResumeLayout(False)
        CType(PictureLogo, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents HiddenInput As TextBox
    Friend WithEvents LabelPrompt As Label
    Friend WithEvents PanelResult As Panel
    Friend WithEvents LabelAction As Label
    Friend WithEvents LabelStudent As Label
    Friend WithEvents ListLog As ListBox
    Friend WithEvents PictureBackground As PictureBox
    Friend WithEvents TitlePanel As Panel
    Friend WithEvents PictureLogo As PictureBox
    Friend WithEvents LabelTitle As Label
    Friend WithEvents PanelInput As Panel
    Friend WithEvents LabelInput As Label
    Friend WithEvents RfidTextDisplay As TextBox

End Class
