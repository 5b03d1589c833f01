''' <summary>
''' Modal dialog that asks for an admin username and password, checks them through the supplied
''' ApiClient, and closes with DialogResult.OK and Verified set to True only when the server answers
''' ok. Cancel closes it with DialogResult.Cancel, leaving Verified False; failed or unreachable
''' checks keep the dialog open with a red status message.
''' </summary>
Public Class AdminLoginForm
    Private ReadOnly _api As ApiClient
    Public Sub New(api As ApiClient)
        InitializeComponent()
        _api = api
    End Sub

    ' Result for caller: True if admin credentials verified
    Public Property Verified As Boolean = False

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' A null success shows a neutral gray in-progress message, True shows green and False shows
    ''' red.
    ''' </summary>
    Private Sub SetStatus(msg As String, success As Boolean?)
        LabelStatus.Text = msg
        If success.HasValue Then
            LabelStatus.ForeColor = If(success.Value, Color.ForestGreen, Color.Firebrick)
        Else
            LabelStatus.ForeColor = Color.DimGray
        End If
    End Sub

    Private Async Sub BtnOK_Click(sender As Object, e As EventArgs) Handles BtnOK.Click
        Await VerifyAsync()
    End Sub

    Private Async Function VerifyAsync() As Task
        ' Only the username is trimmed; the password is sent exactly as typed.
        Dim u = TextUsername.Text.Trim()
        Dim p = TextPassword.Text

        If String.IsNullOrWhiteSpace(u) OrElse String.IsNullOrWhiteSpace(p) Then
            SetStatus("Please enter username and password.", False)
            Return
        End If

        Try
            ' Both buttons stay disabled while awaiting so the user cannot resubmit or cancel
            ' mid-request; Finally re-enables them on every path.
            Me.BtnOK.Enabled = False
            Me.BtnCancel.Enabled = False
            SetStatus("Verifying...", Nothing)

            Dim resp = Await _api.AdminVerifyAsync(u, p)
            ' A null response counts as rejected credentials.
            If resp IsNot Nothing AndAlso resp.ok Then
                Me.Verified = True
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                SetStatus("Invalid credentials.", False)
            End If
        Catch ex As Exception
            ' Any exception gets the same generic message, so the user can retry.
            SetStatus("Unable to verify credentials.", False)
        Finally
            Me.BtnOK.Enabled = True
            Me.BtnCancel.Enabled = True
        End Try
    End Function
End Class
