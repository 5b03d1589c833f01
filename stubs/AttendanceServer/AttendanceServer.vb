' Stand-in for the attendance server, which is not part of this repository: a small HttpListener
' server that answers the client's JSON API (ping, register_machine, scan, force_logout, students,
' sessions, laboratories, admin_verify) from data.json, keeping machines and sessions in memory.
Imports System.Globalization
Imports System.Net
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json

<DataContract()>
Public Class StubData
    <DataMember()> Public Property students As List(Of StudentRecord)
    <DataMember()> Public Property admins As List(Of AdminAccount)
    <DataMember()> Public Property laboratories As List(Of String)
End Class

<DataContract()>
Public Class AdminAccount
    Inherits AdminVerifyRequest
    <DataMember()> Public Property role As String
End Class

Public Class Machine
    Public Property id As Integer
    Public Property hostname As String
    Public Property mac As String
    Public Property location As String
End Class

Public Class AttendanceServer
    Private ReadOnly _data As StubData
    Private ReadOnly _apiKey As String
    Private _listener As HttpListener
    Public ReadOnly Machines As New List(Of Machine)()
    Public ReadOnly Sessions As New List(Of SessionItem)()
    ' The last path segment of every request, in the order they came
    Public ReadOnly Requests As New List(Of String)()

    Public Sub New(dataFile As String, apiKey As String)
        Using fs = IO.File.OpenRead(dataFile)
            _data = CType(New DataContractJsonSerializer(GetType(StubData)).ReadObject(fs), StubData)
        End Using
        _apiKey = apiKey
    End Sub

    Public Sub Start(port As Integer)
        _listener = New HttpListener()
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _listener.Start()
        Dim loopTask = ListenAsync(_listener)
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    ' One request at a time, so the lists need no lock
    Private Async Function ListenAsync(listener As HttpListener) As Task
        While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = Await listener.GetContextAsync()
            Catch
                Return
            End Try
            Try
                Serve(ctx)
            Catch ex As Exception
                ctx.Response.StatusCode = 500
                Console.Error.WriteLine(ex)
            End Try
            ctx.Response.Close()
        End While
    End Function

    Private Sub Serve(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim path = req.Url.Segments.Last()
        Requests.Add(path)
        If Not String.IsNullOrEmpty(_apiKey) AndAlso req.Headers("Authorization") <> "Bearer " & _apiKey Then
            ctx.Response.StatusCode = 401
            Return
        End If
        Dim q = req.QueryString
        Dim answer As Object
        Select Case path
            Case "ping.php" : answer = New PingResponse With {.ok = True, .name = "CL-SAMS attendance server stand-in", .version = "1.0"}
            Case "register_machine.php" : answer = RegisterMachine(Read(Of RegisterMachineRequest)(req))
            Case "scan.php" : answer = Scan(Read(Of ScanRequest)(req))
            Case "force_logout.php" : answer = ForceLogout(Read(Of ForceLogoutRequest)(req))
            Case "students.php"
                Dim s = _data.students.FirstOrDefault(Function(x) x.id = CInt(q("id")))
                answer = New StudentDetailsResponse With {.ok = s IsNot Nothing, .student = s}
            Case "sessions.php" : answer = GetSessions(CInt(q("student_id")), q("from"), q("to"))
            Case "laboratories.php" : answer = New LaboratoriesResponse With {.ok = True, .items = _data.laboratories}
            Case "admin_verify.php" : answer = AdminVerify(Read(Of AdminVerifyRequest)(req))
            Case Else
                ctx.Response.StatusCode = 404
                Return
        End Select
        Dim ms As New IO.MemoryStream()
        Dim ser As New DataContractJsonSerializer(answer.GetType())
        ser.WriteObject(ms, answer)
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = ms.Length
        ctx.Response.OutputStream.Write(ms.ToArray(), 0, CInt(ms.Length))
    End Sub

    Private Function Read(Of T)(req As HttpListenerRequest) As T
        Return CType(New DataContractJsonSerializer(GetType(T)).ReadObject(req.InputStream), T)
    End Function

    Private Shared Function UtcNowText() As String
        Return Date.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)
    End Function

    Private Function FindOrAddMachine(hostname As String, mac As String) As Machine
        Dim m = Machines.FirstOrDefault(Function(x) x.hostname = hostname AndAlso x.mac = mac)
        If m Is Nothing Then
            m = New Machine With {.id = Machines.Count + 1, .hostname = hostname, .mac = mac}
            Machines.Add(m)
        End If
        Return m
    End Function

    Private Function RegisterMachine(r As RegisterMachineRequest) As RegisterMachineResponse
        Dim m = FindOrAddMachine(r.hostname, r.mac)
        m.location = r.location
        Return New RegisterMachineResponse With {.ok = True, .machine_id = m.id}
    End Function

    Private Sub CloseSession(s As SessionItem)
        s.logout_at = UtcNowText()
        s.duration_seconds = CInt((Date.Parse(s.logout_at, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind) -
                                   Date.Parse(s.login_at, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)).TotalSeconds)
    End Sub

    Private Function Scan(r As ScanRequest) As ScanResponse
        Dim student = _data.students.FirstOrDefault(Function(x) String.Equals(x.rfid_uid, r.uid, StringComparison.OrdinalIgnoreCase))
        If student Is Nothing Then Return New ScanResponse With {.ok = False, .message = "Unknown card."}
        If student.status <> "active" Then Return New ScanResponse With {.ok = False, .message = "Student is not active."}

        Dim session = Sessions.FirstOrDefault(Function(x) x.student_id = student.id AndAlso x.logout_at Is Nothing)
        Dim action As String
        If session IsNot Nothing Then
            CloseSession(session)
            action = "logout"
        Else
            session = New SessionItem With {.id = Sessions.Count + 1, .student_id = student.id, .student_no = student.student_no,
                .student_name = student.name, .machine_id = FindOrAddMachine(r.hostname, r.mac).id, .login_at = UtcNowText()}
            Sessions.Add(session)
            action = "login"
        End If
        Dim m = Machines.First(Function(x) x.id = session.machine_id)
        Return New ScanResponse With {
            .ok = True,
            .action = action,
            .student = New ScanStudent With {.id = student.id, .student_no = student.student_no, .name = student.name},
            .machine = New ScanMachine With {.id = m.id, .hostname = m.hostname, .location = m.location},
            .session = New ScanSession With {.id = session.id, .login_at = session.login_at, .logout_at = session.logout_at, .duration_seconds = session.duration_seconds}
        }
    End Function

    Private Function ForceLogout(r As ForceLogoutRequest) As ForceLogoutResponse
        Dim session = Sessions.FirstOrDefault(Function(x) x.student_id = r.student_id AndAlso x.machine_id = r.machine_id AndAlso x.logout_at Is Nothing)
        If session Is Nothing Then Return New ForceLogoutResponse With {.ok = False, .message = "No open session for this student on this machine."}
        CloseSession(session)
        Return New ForceLogoutResponse With {.ok = True}
    End Function

    ' Sessions whose UTC login date lies from fromDate to toDate inclusive, newest first
    Private Function GetSessions(studentId As Integer, fromDate As String, toDate As String) As SessionsResponse
        Dim items = Sessions.Where(Function(x) x.student_id = studentId AndAlso
                                       String.CompareOrdinal(x.login_at.Substring(0, 10), fromDate) >= 0 AndAlso
                                       String.CompareOrdinal(x.login_at.Substring(0, 10), toDate) <= 0) _
            .OrderByDescending(Function(x) x.login_at).ThenByDescending(Function(x) x.id).ToList()
        For Each s In items
            Dim m = Machines.First(Function(x) x.id = s.machine_id)
            s.hostname = m.hostname
            s.location = m.location
        Next
        Return New SessionsResponse With {.ok = True, .items = items}
    End Function

    Private Function AdminVerify(r As AdminVerifyRequest) As AdminVerifyResponse
        Dim a = _data.admins.FirstOrDefault(Function(x) x.username = r.username AndAlso x.password = r.password)
        If a Is Nothing Then Return New AdminVerifyResponse With {.ok = False, .[error] = "Invalid username or password."}
        Return New AdminVerifyResponse With {.ok = True, .username = a.username, .role = a.role}
    End Function
End Class

Module Program
    ' AttendanceServerStub.exe PORT [API_KEY]
    Sub Main(args As String())
        Dim server As New AttendanceServer(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.json"), If(args.Length > 1, args(1), ""))
        server.Start(CInt(args(0)))
        Console.WriteLine($"Attendance server stand-in listening on http://127.0.0.1:{args(0)}/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
