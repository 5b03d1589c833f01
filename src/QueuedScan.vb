' Data-contract record of one scan queued when the server call fails.
Imports System.Runtime.Serialization

<DataContract()>
Public Class QueuedScan
    <DataMember()> Public Property Uid As String
    <DataMember()> Public Property Ts As String
    <DataMember()> Public Property Hostname As String
    <DataMember()> Public Property Mac As String
End Class
