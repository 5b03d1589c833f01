Imports System.Net.Http
Imports System.Runtime.Serialization.Json
Imports System.Text

''' <summary>
''' One HttpClient per instance, so the Authorization header set here is sent on every request this
''' client makes.
''' </summary>
Public Class ApiClient
    Private ReadOnly _http As HttpClient
    Private ReadOnly _settings As AppSettings

    ''' <summary>
    ''' BaseUrl is read on every call, but ApiKey is read only here, so the Authorization header is
    ''' fixed for this instance's lifetime.
    ''' </summary>
    Public Sub New(settings As AppSettings)
        _settings = settings
        _http = New HttpClient()
        ' With no ApiKey, requests go out without an Authorization header.
        If Not String.IsNullOrEmpty(_settings.ApiKey) Then
            ' The key goes in with the Bearer scheme, giving a header of the form "Authorization:
            ' Bearer <ApiKey>" on every request, GET or POST.
            _http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", _settings.ApiKey)
        End If
    End Sub

    ''' <summary>
    ''' Serializes by the runtime type of obj, so a derived type's data-contract members are
    ''' written. A null obj throws at GetType.
    ''' </summary>
    Private Function JsonContent(obj As Object) As HttpContent
        ' The serializer writes UTF-8 bytes into the stream, which are decoded to a string here
        ' and re-encoded as UTF-8 by StringContent with the application/json media type.
        Dim ms As New IO.MemoryStream()
        Dim ser As New DataContractJsonSerializer(obj.GetType())
        ser.WriteObject(ms, obj)
        Return New StringContent(Encoding.UTF8.GetString(ms.ToArray()), Encoding.UTF8, "application/json")
    End Function

    Public Async Function GetSessionsByStudentAsync(student_id As Integer, fromDate As String, toDate As String) As Task(Of SessionsResponse)
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & $"/sessions.php?student_id={student_id}&from={Uri.EscapeDataString(fromDate)}&to={Uri.EscapeDataString(toDate)}"
        Dim resp = Await _http.GetAsync(url)
        Return Await ReadJsonAsync(Of SessionsResponse)(resp)
    End Function


    ''' <summary>
    ''' This is a plain GET with no query string. Connection failures throw from GetAsync before
    ''' ReadJsonAsync runs.
    ''' </summary>
    Public Async Function GetLaboratoriesAsync() As Task(Of LaboratoriesResponse)
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & "/laboratories.php"
        Dim resp = Await _http.GetAsync(url)
        Return Await ReadJsonAsync(Of LaboratoriesResponse)(resp)
    End Function

    ''' <summary>
    ''' The credentials travel only in the JSON body built by JsonContent, not in the URL.
    ''' </summary>
    Public Async Function AdminVerifyAsync(username As String, password As String) As Task(Of AdminVerifyResponse)
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & "/admin_verify.php"
        Dim body As New AdminVerifyRequest With {.username = username, .password = password}
        Dim resp = Await _http.PostAsync(url, JsonContent(body))
        Return Await ReadJsonAsync(Of AdminVerifyResponse)(resp)
    End Function

    ''' <summary>
    ''' Every public method ends here, so status checking and JSON parsing behave the same for all
    ''' endpoints. T must be a type DataContractJsonSerializer can read.
    ''' </summary>
    Private Async Function ReadJsonAsync(Of T)(resp As HttpResponseMessage) As Task(Of T)
        ' A non-2xx status throws HttpRequestException before the body is read, so callers never
        ' get a parsed error payload.
        resp.EnsureSuccessStatusCode()
        ' Using disposes the content stream once ReadObject finishes, even when parsing throws.
        Using s = Await resp.Content.ReadAsStreamAsync()
            Dim ser As New DataContractJsonSerializer(GetType(T))
            ' Malformed JSON makes ReadObject throw. Fields absent from the JSON keep their type
            ' defaults.
            Return DirectCast(ser.ReadObject(s), T)
        End Using
    End Function

    ''' <summary>
    ''' PingAsync follows the same GET pattern. A reachable server that returns a non-2xx status
    ''' still makes it throw.
    ''' </summary>
    Public Async Function PingAsync() As Task(Of PingResponse)
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & "/ping.php"
        Dim resp = Await _http.GetAsync(url)
        Return Await ReadJsonAsync(Of PingResponse)(resp)
    End Function

    ''' <summary>
    ''' The hostname, mac and location strings go into the JSON body as given, and a Nothing string
    ''' is serialized by the data-contract rules of RegisterMachineRequest.
    ''' </summary>
    Public Async Function RegisterMachineAsync(hostname As String, mac As String, location As String) As Task(Of RegisterMachineResponse)
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & "/register_machine.php"
        Dim body As New RegisterMachineRequest With {.hostname = hostname, .mac = mac, .location = location}
        Dim resp = Await _http.PostAsync(url, JsonContent(body))
        Return Await ReadJsonAsync(Of RegisterMachineResponse)(resp)
    End Function

    Public Async Function ScanAsync(uid As String, hostname As String, mac As String) As Task(Of ScanResponse)
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & "/scan.php"
        Dim body As New ScanRequest With {.uid = uid, .hostname = hostname, .mac = mac}
        Dim resp = Await _http.PostAsync(url, JsonContent(body))
        Return Await ReadJsonAsync(Of ScanResponse)(resp)
    End Function

    ''' <summary>
    ''' Both numeric ids and the uid are sent together in one POST body. The response type is read
    ''' from whatever the server returns for that combination.
    ''' </summary>
    Public Async Function ForceLogoutAsync(student_id As Integer, machine_id As Integer, uid As String) As Task(Of ForceLogoutResponse)
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & "/force_logout.php"
        Dim body As New ForceLogoutRequest With {.student_id = student_id, .machine_id = machine_id, .uid = uid}
        Dim resp = Await _http.PostAsync(url, JsonContent(body))
        Return Await ReadJsonAsync(Of ForceLogoutResponse)(resp)
    End Function

    Public Async Function GetStudentAsync(student_id As Integer) As Task(Of StudentDetailsResponse)
        ' The id is appended without escaping because an Integer's text form has only digits and
        ' an optional sign, so 42 gives ".../students.php?id=42".
        Dim url As String = _settings.BaseUrl.TrimEnd("/"c) & "/students.php?id=" & student_id.ToString()
        Dim resp = Await _http.GetAsync(url)
        Return Await ReadJsonAsync(Of StudentDetailsResponse)(resp)
    End Function

End Class
