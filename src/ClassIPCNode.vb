''' <summary>
''' Holds one node's settings as plain properties: name, key, login credentials, network address and
''' port, protocol, stream address and an X/Y position.
''' </summary>
Public Class ClassIPCNode
    Public Property Name As String
    Public Property Key As String
    Public Property UserName As String
    Public Property UserPassword As String
    Public Property IPAddr As String
    Public Property Port As Integer
    Public Property Protocol As ModuleWSQDecoder.IPC_Type
    Public Property StreamAddr As String
    Public Property XPos As Double
    Public Property YPos As Double
End Class
