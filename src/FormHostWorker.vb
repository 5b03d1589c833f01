Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Logging
Imports System.Threading

Public Class FormHostWorker
    Inherits BackgroundService

    Private ReadOnly _logger As ILogger(Of FormHostWorker)
    Private _formThread As Thread
    Private _mainForm As MainForm

    Public Sub New(logger As ILogger(Of FormHostWorker))
        _logger = logger
    End Sub

    Protected Overrides Function ExecuteAsync(stoppingToken As CancellationToken) As Task
        _logger.LogInformation("CL-SAMS Client Service starting...")

        ' Create a new thread for running the Windows Forms UI
        ' This allows the UI to run independently on its own thread
        ' while the service continues to manage the background processes
        _formThread = New Thread(AddressOf RunForm)
        ' Windows Forms needs an STA thread for OLE, clipboard and common dialogs.
        _formThread.SetApartmentState(ApartmentState.STA)
        ' A foreground thread keeps the process alive until the form closes, even after the host
        ' has stopped.
        _formThread.IsBackground = False
        _formThread.Start()

        _logger.LogInformation("CL-SAMS Client Service started successfully")
        ' Block until service stops
        Return Task.Run(Sub()
                            ' Blocks a pool thread until stop is requested. If the token is
                            ' already cancelled, Task.Run never starts this body and the form is
                            ' not closed here.
                            stoppingToken.WaitHandle.WaitOne()
                            If _mainForm IsNot Nothing AndAlso Not _mainForm.IsDisposed Then
                                ' Controls may only be touched on the thread that created them, so
                                ' Close is marshalled to the form thread; Invoke waits until it
                                ' has run.
                                Try
                                    _mainForm.Invoke(Sub()
                                                         _mainForm.Close()
                                                     End Sub)
                                Catch ex As InvalidOperationException
                                    ' The form closed by itself meanwhile and its handle is gone
                                End Try
                            End If
                            _logger.LogInformation("CL-SAMS Client Service stopped")
                        End Sub, stoppingToken)
    End Function

    Private Sub RunForm()
        Try
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            ' Assigned on the form thread once its handle exists, so a stop can Invoke on it; a
            ' stop that arrives before this sees Nothing and skips closing.
            Dim form As New MainForm()
            Dim handle As IntPtr = form.Handle
            _mainForm = form
            _logger.LogInformation("MainForm created, starting application loop")
            Application.Run(_mainForm)
            _logger.LogInformation("Application loop exited")
        Catch ex As Exception
            ' Only logged, so the service keeps running with no window.
            _logger.LogError(ex, "Error running MainForm")
        End Try
    End Sub

    Public Overrides Sub Dispose()
        If _mainForm IsNot Nothing AndAlso Not _mainForm.IsDisposed Then
            ' Disposed on the form thread, which made it and may still run its message loop
            _mainForm.Invoke(Sub() _mainForm.Dispose())
        End If
        MyBase.Dispose()
    End Sub
End Class
