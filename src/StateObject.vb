' Per-connection containers passed as AsyncState through the socket callbacks. Module1 uses only
' the nested stateclient fields, and the reply accumulates in its in-memory binWriter.
Imports System.Net.Sockets
Imports System.IO

Public Class StateObject
    Public workSocket As Socket = Nothing
    Public buffer As Byte()
    Public sb As New System.Text.StringBuilder
    Public send_buffer As String
    Public stateclient As New StateObjectClient
End Class

Public Class StateObjectClient
    Public workSocket As Socket = Nothing
    Public buffer As Byte()
    Public sb As New System.Text.StringBuilder
    Public send_buffer As String
    Public binWriter As New BinaryWriter(New System.IO.MemoryStream)
    Public filetype As String
End Class

Public Class WaitFlgObject
    Public Flg As Integer = 0
End Class
