Partial Class StudentDetailsForm
    Inherits Form

    Private lblTitle As Label
    Private lblStudentNo As Label
    Private lblRfid As Label
    Private grid As DataGridView
    Private btnClose As Button
End Class
