Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("client")>
Public Class ClientCollection
    Implements ICollectionFixture(Of ClientFixture)
End Class

''' <summary>
''' Starts the attendance server stand-in, then the client the way Program.Main does under Mono: the
''' generic host of Program.CreateHostBuilder, whose FormHostWorker runs MainForm on its own STA thread.
''' The client's files go to a temporary ApplicationData folder.
''' </summary>
Public Class ClientFixture
    Implements IDisposable

    Public Const ApiKey As String = "test-key"
    Public ReadOnly Port As Integer
    Public ReadOnly ConfigDir As String
    Public ReadOnly Server As AttendanceServer
    Public ReadOnly Host As IHost
    Public ReadOnly Form As MainForm

    Public Sub New()
        Dim home = IO.Path.Combine(IO.Path.GetTempPath(), "pelbelia-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", home)
        ConfigDir = IO.Path.Combine(home, "PelbeLia")
        Port = FreePort()
        Call New AppSettings With {.BaseUrl = $"http://127.0.0.1:{Port}/api/", .ApiKey = ApiKey, .Location = "Lab 1"}.Save()
        Using gif As New Bitmap(4, 4)
            gif.Save(IO.Path.Combine(ConfigDir, "background.gif"), Imaging.ImageFormat.Gif)
        End Using

        Server = New AttendanceServer(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data.json"), ApiKey)
        Server.Start(Port)

        Dim createHostBuilder = GetType(MainForm).Assembly.GetType("PelbeLia.Program").GetMethod("CreateHostBuilder", BindingFlags.NonPublic Or BindingFlags.Static)
        Host = CType(createHostBuilder.Invoke(Nothing, {New String() {}}), IHostBuilder).Build()
        Host.Start()
        Dim worker = Host.Services.GetServices(Of IHostedService)().OfType(Of FormHostWorker)().Single()
        Dim sw = Stopwatch.StartNew()
        While Form Is Nothing OrElse Not Form.IsHandleCreated
            If sw.Elapsed.TotalSeconds > 30 Then Throw New TimeoutException("MainForm did not start")
            Thread.Sleep(50)
            Form = Member(Of MainForm)(worker, "_mainForm")
        End While
        ' MainForm_Load ends with the tray icon and the overlay, after the machine is registered
        WaitUntil(Function() Member(Of NotifyIcon)(Form, "tray") IsNot Nothing AndAlso Form.PanelInput.Visible, "the overlay", 30)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The kiosk refuses to close, so only its message loop is ended, letting the test run exit
        Post(Sub() Application.ExitThread())
        Server.Stop()
    End Sub

    ' Runs f on the form's thread and returns its result
    Public Function Ui(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    ' Queues a on the form's thread without waiting, as input that may open a modal box arrives
    Public Sub Post(a As Action)
        Form.BeginInvoke(a)
    End Sub

    Public Sub WaitUntil(cond As Func(Of Boolean), what As String, Optional seconds As Integer = 10)
        Dim sw = Stopwatch.StartNew()
        While Not Ui(cond)
            If sw.Elapsed.TotalSeconds > seconds Then Throw New Xunit.Sdk.XunitException("Timed out waiting for " & what)
            Thread.Sleep(50)
        End While
    End Sub

    Public Shared Function Member(Of T)(o As Object, name As String) As T
        Const Flags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim p = o.GetType().GetProperty(name, Flags)
        If p IsNot Nothing Then Return CType(p.GetValue(o), T)
        Return CType(o.GetType().GetField(name, Flags).GetValue(o), T)
    End Function

    ' Raises a control's own event handler, such as OnKeyPress or OnClick
    Public Sub Raise(ctrl As Control, method As String, args As EventArgs)
        Post(Sub() GetType(Control).GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ctrl, {args}))
    End Sub

    ' Types text and Enter, as the card reader does
    Public Sub Tap(input As TextBox, uid As String)
        For Each ch In uid & vbCr
            Raise(input, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
    End Sub

    Public Function OpenForm(Of T As Form)(Optional text As String = Nothing) As T
        Return Ui(Function() Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) text Is Nothing OrElse f.Text = text))
    End Function

    Public Function WaitForForm(Of T As Form)(Optional text As String = Nothing) As T
        WaitUntil(Function() OpenForm(Of T)(text) IsNot Nothing, "the window " & If(text, GetType(T).Name))
        Return OpenForm(Of T)(text)
    End Function

    ' Waits for the message box with this caption and closes it; ShowDialog destroys the box's handle
    ' once its modal loop has ended, so the code behind the box has gone on before the next tap
    Public Sub CloseMessageBox(caption As String)
        Dim box = WaitForForm(Of Form)(caption)
        Post(Sub() box.Close())
        WaitUntil(Function() box.IsDisposed OrElse Not box.IsHandleCreated, "the message box to close")
    End Sub

    Public ReadOnly Property Mini As MiniForm
        Get
            Return Member(Of MiniForm)(Form, "mini")
        End Get
    End Property

    Public ReadOnly Property StudentId As Integer
        Get
            Return Ui(Function() Member(Of Integer)(Form, "currentStudentId"))
        End Get
    End Property

    Public Function Login(uid As String) As MiniForm
        Tap(Form.HiddenInput, uid)
        WaitUntil(Function() Mini IsNot Nothing AndAlso Mini.Visible AndAlso Not Form.Visible, "the login of " & uid)
        Return Mini
    End Function

    ' The MiniForm's Logout button
    Public Sub LogoutButton()
        Dim m = Mini
        Post(Sub() Member(Of Button)(m, "btnLogout").PerformClick())
        WaitUntil(Function() Form.Visible AndAlso Not m.Visible, "the overlay after logout")
    End Sub

    Public Function Api() As ApiClient
        Return New ApiClient(AppSettings.Load())
    End Function
End Class
