' Starts either a Windows service host that runs FormHostWorker and logs to the Event Log, or the
' interactive WinForms MainForm. The choice is made by the "--service" argument or by a
' non-interactive session.
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging

Module Program
	<STAThread()>
	Sub Main(args As String())
		Dim isService As Boolean = IsRunningAsService(args)
		If isService Then
			Dim builder = CreateHostBuilder(args)
			Dim serviceHost = builder.Build()
			serviceHost.Run()
		Else
			Application.EnableVisualStyles()
			Application.SetCompatibleTextRenderingDefault(False)
			Application.Run(New MainForm())
		End If
	End Sub

	Private Function IsRunningAsService(args As String()) As Boolean
		' Matches "--service" exactly and with case; otherwise a non-interactive session means
		' service mode, and an exception there falls back to the interactive app.
		If args IsNot Nothing AndAlso args.Contains("--service") Then
			Return True
		End If
		Try
			Return Not Environment.UserInteractive
		Catch
			Return False
		End Try
	End Function

	Private Function CreateHostBuilder(args As String()) As IHostBuilder
		Return Host.CreateDefaultBuilder(args) _
			.UseWindowsService(Sub(options) options.ServiceName = "CL-SAMS Client") _
			.ConfigureServices(Sub(services) services.AddHostedService(Of FormHostWorker)()) _
			.ConfigureLogging(Sub(logging) logging.AddEventLog())
	End Function
End Module
