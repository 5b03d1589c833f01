''' <summary>
''' A settings dialog that lets a verified admin change the server URL, API key and lab location
''' held in the AppSettings object passed in. When the form loads, it first shows AdminLoginForm and
''' closes itself with Cancel unless the admin is verified. Only then does it fill the location list
''' from the server. The connection test pings through a separate ApiClient built from the trimmed
''' text boxes, so nothing is saved by testing. Save copies the trimmed values into the shared
''' settings object, calls Save on it and returns OK; Cancel leaves that object untouched.
''' </summary>
Public Class SettingsForm
    Private ReadOnly _settings As AppSettings
    Private ReadOnly _api As ApiClient

    Public Sub New(settings As AppSettings)
        InitializeComponent()
        _settings = settings
        ' Used by the admin gate and the laboratory list; the connection test builds its own
        ' client instead.
        _api = New ApiClient(settings)
        TextBaseUrl.Text = settings.BaseUrl
        TextApiKey.Text = settings.ApiKey
        ComboLocation.Text = settings.Location
    End Sub

    Private Async Sub SettingsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only a verified admin gets to see the settings
        Using gate As New AdminLoginForm(_api)
            gate.ShowDialog(Me)
            If Not gate.Verified Then
                ' Closing from Load ends the dialog before the admin can see or edit anything, and
                ' the caller gets Cancel.
                Me.DialogResult = DialogResult.Cancel
                Me.Close()
                Return
            End If
        End Using

        ' The current Location stays in the box when the list can't be loaded
        Try
            Dim labs = Await _api.GetLaboratoriesAsync()
            If labs IsNot Nothing AndAlso labs.ok AndAlso labs.items IsNot Nothing Then
                ' Read before the items are added and written back afterwards, so the box still
                ' shows the saved location, including one that is not in the server's list.
                Dim current = ComboLocation.Text
                ComboLocation.Items.AddRange(labs.items.ToArray())
                ComboLocation.Text = current
            End If
        Catch
            ' Any failure here, such as a refused key or an unreachable server, is swallowed, and
            ' the form stays usable with the location typed by hand.
            LabelStatus.Text = "Could not load laboratories."
        End Try
    End Sub

    Private Async Sub BtnTest_Click(sender As Object, e As EventArgs) Handles BtnTest.Click
        ' Disabled while the ping is awaited so clicks can't start overlapping tests; Finally
        ' turns it back on even when the ping throws.
        BtnTest.Enabled = False
        LabelStatus.Text = "Testing..."
        Try
            ' Test the URL and key as typed, before they are saved
            Dim typed As New AppSettings With {.BaseUrl = TextBaseUrl.Text.Trim(), .ApiKey = TextApiKey.Text.Trim()}
            Dim ping = Await New ApiClient(typed).PingAsync()
            If ping IsNot Nothing AndAlso ping.ok Then
                LabelStatus.Text = $"Connected: {ping.name} {ping.version}"
            Else
                LabelStatus.Text = "Could not connect."
            End If
        Catch ex As Exception
            LabelStatus.Text = "Could not connect: " & ex.Message
        Finally
            BtnTest.Enabled = True
        End Try
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' Trimming keeps stray spaces around a pasted URL or key out of the stored settings.
        _settings.BaseUrl = TextBaseUrl.Text.Trim()
        _settings.ApiKey = TextApiKey.Text.Trim()
        _settings.Location = ComboLocation.Text.Trim()
        _settings.Save()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
