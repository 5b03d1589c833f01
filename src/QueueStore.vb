Imports System.IO
Imports System.Runtime.Serialization.Json

Public Class QueueStore
    Private ReadOnly filePath As String

    Public Sub New()
        Dim baseDir = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PelbeLia")
        If Not IO.Directory.Exists(baseDir) Then IO.Directory.CreateDirectory(baseDir)
        filePath = IO.Path.Combine(baseDir, "queue.json")
    End Sub

    ''' <summary>
    ''' A missing file yields an empty list; otherwise the whole stored list is deserialized in one
    ''' read.
    ''' </summary>
    Public Function LoadAll() As List(Of QueuedScan)
        If Not File.Exists(filePath) Then
            Return New List(Of QueuedScan)()
        End If

        Using fs = File.OpenRead(filePath)
            Dim ser As New DataContractJsonSerializer(GetType(List(Of QueuedScan)))
            Return CType(ser.ReadObject(fs), List(Of QueuedScan))
        End Using
    End Function

    Public Sub SaveAll(items As List(Of QueuedScan))
        ' File.Create truncates any existing file, so each save replaces the entire queue rather
        ' than appending.
        Using fs = File.Create(filePath)
            Dim ser As New DataContractJsonSerializer(GetType(List(Of QueuedScan)))
            ser.WriteObject(fs, items)
        End Using
    End Sub

    Public Sub Enqueue(item As QueuedScan)
        ' Adding one item reads the full list, appends, then rewrites the whole file.
        Dim items = LoadAll()
        items.Add(item)
        SaveAll(items)
    End Sub

    Public Async Function FlushAsync(api As ApiClient) As Task(Of Integer)
        Dim sent As Integer = 0
        Dim items = LoadAll()
        Dim remaining As New List(Of QueuedScan)()
        For Each it In items
            Try
                Await api.ScanAsync(it.Uid, it.Hostname, it.Mac)
                sent += 1
            Catch ex As Exception
                ' Any exception keeps the item for a later flush, while items that were sent are
                ' dropped.
                remaining.Add(it)
            End Try
        Next
        ' For example, with 5 items queued and 2 failing, the file keeps 2 and the method returns
        ' 3.
        SaveAll(remaining)
        Return sent
    End Function
End Class
