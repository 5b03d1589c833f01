' Defines the JSON shapes exchanged with a web API, plus locally stored client settings, all read
' and written with DataContractJsonSerializer. Responses carry an ok flag, and scan and session
' results nest student, machine and session objects. AppSettings keeps its file under the user's
' ApplicationData folder. Load returns fresh defaults when no file exists and rethrows after
' showing a dialog on a read error. Save overwrites the file with the current values.
Imports System.Runtime.Serialization

#Region "Data Contracts"
<DataContract()>
Public Class PingResponse
    <DataMember()> Public Property ok As Boolean
    <DataMember()> Public Property name As String
    <DataMember()> Public Property version As String
End Class

<DataContract()>
Public Class RegisterMachineResponse
    <DataMember()> Public Property ok As Boolean
    ''' <summary>
    ''' An explicit Name fixes the JSON key, so renaming the property would not change the wire
    ''' format.
    ''' </summary>
    <DataMember(Name:="machine_id")> Public Property machine_id As Integer
End Class

<DataContract()>
Public Class ScanResponse
    <DataMember()> Public Property ok As Boolean
    <DataMember()> Public Property action As String
    <DataMember()> Public Property message As String

    ''' <summary>
    ''' These nested objects are filled only when the JSON carries them; a missing key leaves the
    ''' property Nothing, so callers must check before reading fields.
    ''' </summary>
    <DataMember()> Public Property student As ScanStudent
    <DataMember()> Public Property machine As ScanMachine
    <DataMember()> Public Property session As ScanSession
End Class

<DataContract()>
Public Class ScanStudent
    <DataMember()> Public Property id As Integer
    <DataMember(Name:="student_no")> Public Property student_no As String
    <DataMember()> Public Property name As String
End Class

<DataContract()>
Public Class ScanMachine
    <DataMember()> Public Property id As Integer
    <DataMember()> Public Property hostname As String
    <DataMember()> Public Property location As String
End Class

<DataContract()>
Public Class ScanSession
    <DataMember()> Public Property id As Integer
    <DataMember(Name:="login_at")> Public Property login_at As String
    <DataMember(Name:="logout_at")> Public Property logout_at As String
    ''' <summary>
    ''' Nullable, so a JSON null or missing duration stays Nothing rather than becoming 0, keeping
    ''' it distinct from a real zero-second session.
    ''' </summary>
    <DataMember(Name:="duration_seconds")> Public Property duration_seconds As Integer?
End Class

<DataContract()>
Public Class RegisterMachineRequest
    <DataMember()> Public Property hostname As String
    <DataMember()> Public Property mac As String
    <DataMember()> Public Property location As String
End Class

<DataContract()>
Public Class ScanRequest
    <DataMember()> Public Property uid As String
    <DataMember()> Public Property hostname As String
    <DataMember()> Public Property mac As String
End Class

<DataContract()>
Public Class ForceLogoutRequest
    <DataMember(Name:="student_id")> Public Property student_id As Integer
    <DataMember(Name:="machine_id")> Public Property machine_id As Integer
    <DataMember()> Public Property uid As String
End Class

<DataContract()>
Public Class ForceLogoutResponse
    <DataMember()> Public Property ok As Boolean
    <DataMember()> Public Property message As String
End Class

<DataContract()>
Public Class StudentDetailsResponse
    <DataMember()> Public Property ok As Boolean
    <DataMember()> Public Property student As StudentRecord
End Class

<DataContract()>
Public Class StudentRecord
    <DataMember()> Public Property id As Integer
    <DataMember(Name:="student_no")> Public Property student_no As String
    <DataMember()> Public Property name As String
    <DataMember()> Public Property section As String
    <DataMember(Name:="year_level")> Public Property year_level As String
    <DataMember()> Public Property status As String
    <DataMember(Name:="rfid_uid")> Public Property rfid_uid As String
    <DataMember(Name:="created_at")> Public Property created_at As String
End Class

<DataContract()>
Public Class SessionsResponse
    <DataMember()> Public Property ok As Boolean
    ''' <summary>
    ''' A response without an items key leaves this list Nothing rather than empty.
    ''' </summary>
    <DataMember()> Public Property items As List(Of SessionItem)
End Class

<DataContract()>
Public Class SessionItem
    <DataMember()> Public Property id As Integer
    <DataMember(Name:="student_id")> Public Property student_id As Integer
    <DataMember(Name:="student_no")> Public Property student_no As String
    <DataMember(Name:="student_name")> Public Property student_name As String
    <DataMember(Name:="machine_id")> Public Property machine_id As Integer
    <DataMember()> Public Property hostname As String
    <DataMember()> Public Property location As String
    <DataMember(Name:="login_at")> Public Property login_at As String
    <DataMember(Name:="logout_at")> Public Property logout_at As String
    <DataMember(Name:="duration_seconds")> Public Property duration_seconds As Integer?
End Class

<DataContract()>
Public Class LaboratoriesResponse
    <DataMember()> Public Property ok As Boolean
    <DataMember()> Public Property items As List(Of String)
End Class

<DataContract()>
Public Class AdminVerifyRequest
    <DataMember()> Public Property username As String
    <DataMember()> Public Property password As String
End Class

<DataContract()>
Public Class AdminVerifyResponse
    <DataMember()> Public Property ok As Boolean
    <DataMember()> Public Property username As String
    <DataMember()> Public Property role As String
    ''' <summary>
    ''' Bracketed because Error is a Visual Basic keyword; the JSON key is still "error".
    ''' </summary>
    <DataMember()> Public Property [error] As String
End Class
#End Region

#Region "AppSettings"
<DataContract()>
Public Class AppSettings
    ''' <summary>
    ''' The serializer does not run constructors or property initializers when reading, so a
    ''' settings file missing a key yields Nothing or 0 there, not these defaults; the defaults
    ''' apply only to objects made with New, such as Load's no-file path.
    ''' </summary>
    <DataMember()> Public Property BaseUrl As String = "https://lab-attendance.example/api/"
    <DataMember()> Public Property ApiKey As String = ""
    <DataMember()> Public Property Location As String = ""
    <DataMember()> Public Property MachineId As Integer = 0

    Public Shared Function GetConfigPath() As String
        ' The PelbeLia folder under ApplicationData
        Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PelbeLia")

        ' Create it if it does not exist
        If Not IO.Directory.Exists(folder) Then
            ' The folder is created as a side effect even when only Load is called, so Save's
            ' File.Create never fails for a missing directory.
            IO.Directory.CreateDirectory(folder)
        End If

        ' The settings file in that folder
        Return IO.Path.Combine(folder, "appsettings.json")
    End Function

    Public Shared Function Load() As AppSettings
        Dim configPath As String = GetConfigPath()

        ' Defaults are returned without writing anything; no file exists until Save is called.
        If Not IO.File.Exists(configPath) Then
            ' No settings file yet; return defaults
            Return New AppSettings()
        End If

        ' Both an unreadable file and JSON that does not match AppSettings end up in the Catch
        ' below.
        Try
            Using fs = IO.File.OpenRead(configPath)
                Dim dcser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(AppSettings))
                Return CType(dcser.ReadObject(fs), AppSettings)
            End Using
        Catch ex As Exception
            ' The dialog blocks the calling thread until dismissed, then Throw passes the original
            ' exception on, so the caller still sees the failure.
            MessageBox.Show("AppSettings Load error: " & ex.ToString(), "API Error")
            Throw
        End Try
    End Function

    Public Sub Save()
        ' File.Create replaces any existing file, and Using closes the stream even if
        ' serialization throws.
        Using fs = IO.File.Create(GetConfigPath())
            Dim dcser As New System.Runtime.Serialization.Json.DataContractJsonSerializer(GetType(AppSettings))
            ' Writes every DataMember of this instance, BaseUrl, ApiKey, Location and MachineId,
            ' as JSON.
            dcser.WriteObject(fs, Me)
        End Using
    End Sub
End Class
#End Region
