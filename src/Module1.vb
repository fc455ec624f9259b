' Relays a request string to a remote host over TCP and collects the reply, all with asynchronous
' socket calls that share one StateObject. RequestToWebserver stores the host and port in module
' fields, and ConnectToServer reads them synchronously right away. The order of steps is connect,
' send the request, then receive repeatedly into stateclient.binWriter until a read returns zero
' bytes. At that point the state goes to Form1.SendToWebbrowser and the socket is closed. A failed
' connect also reaches SendToWebbrowser, with nothing written.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Module Module1
    Private _ServerAddress As String
    Private _PortNumber As Integer

    ''' <summary>
    ''' The receive count for every read; the writer gets at most this many bytes per callback.
    ''' </summary>
    Private _buffer_size As Integer = 1024
    Public Sub RequestToWebserver(ByRef state As StateObject, ByVal hostname As String, ByVal port As Integer)
        _ServerAddress = hostname
        _PortNumber = port
        _Connect(state)
    End Sub

    Private Sub AppCallbackConnectClient(ByVal SocketHandler As Socket, ByRef state As StateObject)
        _Send(SocketHandler, state.stateclient.send_buffer)
    End Sub
    Private Sub AppCallbackReceive(ByRef state As StateObject, ByVal bytesRead As Integer)
        If bytesRead > 0 Then
            state.stateclient.binWriter.Write(state.stateclient.buffer, 0, bytesRead)
            ' The chunk is copied into binWriter before the same buffer is re-armed, because the
            ' next read overwrites it.
            state.stateclient.workSocket.BeginReceive(state.stateclient.buffer, 0, _buffer_size, SocketFlags.None, AddressOf CallbackReceive, state)
        Else
            ' Zero bytes marks the end of the stream, and a failed EndReceive also arrives here as
            ' zero.
            Form1.SendToWebbrowser(state)
            _Close(state)
        End If
    End Sub

    Private Sub AppCallbackSend(ByVal SocketHandler As Socket)
    End Sub

    Private Sub _Connect(ByRef state As StateObject)
        ConnectToServer(state)
    End Sub

    Private Sub _Close(ByRef state As StateObject)
        Try
            ' Shutdown can throw if the peer has already gone; the error is ignored so that Close
            ' still runs.
            state.stateclient.workSocket.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        state.stateclient.workSocket.Close()
    End Sub

    Private Sub ConnectToServer(ByRef state As StateObject)
        Dim entry As IPHostEntry = Dns.GetHostEntry(_ServerAddress)
        ' Only the first resolved address is tried, with a socket of its family.
        Dim ipAddress As IPAddress = entry.AddressList(0)
        Dim EndPoint As New IPEndPoint(ipAddress, _PortNumber)
        Dim SocketHandler As Socket = New Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        state.stateclient.workSocket = SocketHandler

        ' The state is passed as AsyncState so that CallbackConnectToServer can recover it and its
        ' socket.
        SocketHandler.BeginConnect(EndPoint, AddressOf CallbackConnectToServer, state)
    End Sub

    Private Sub _Send(ByVal SocketHandler As Socket, ByVal strSendData As String)
        Dim byteData As Byte() = Encoding.Default.GetBytes(strSendData)
        ' The socket itself is the AsyncState here, which CallbackSend uses to call EndSend.
        SocketHandler.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, AddressOf CallbackSend, SocketHandler)
    End Sub

    Private Sub CallbackConnectToServer(ByVal ar As IAsyncResult)
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim SocketHandler As Socket
        SocketHandler = state.stateclient.workSocket
        Try
            'End the Connection
            SocketHandler.EndConnect(ar)
        Catch ex As Exception
            ' On connect failure the browser gets the empty reply and is closed.
            SocketHandler.Close()
            Form1.SendToWebbrowser(state)
            Exit Sub
        End Try

        ' The request is sent before the first receive is posted.
        AppCallbackConnectClient(SocketHandler, state)

        'Begin receiving data
        state.stateclient.buffer = New Byte(_buffer_size) {}
        ' The array has _buffer_size + 1 elements because VB takes the upper bound, but each read
        ' asks for only _buffer_size bytes, e.g. 1025 slots and 1024 read.
        SocketHandler.BeginReceive(state.stateclient.buffer, 0, _buffer_size, SocketFlags.None, AddressOf CallbackReceive, state)
    End Sub

    Private Sub CallbackReceive(ByVal ar As IAsyncResult)
        Dim bytesRead As Integer
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim SocketHandler As Socket
        SocketHandler = state.stateclient.workSocket
        Try
            'End the receive.
            bytesRead = SocketHandler.EndReceive(ar)
        Catch
        End Try
        ' bytesRead stays 0 if EndReceive threw.
        AppCallbackReceive(state, bytesRead)
    End Sub

    Private Sub CallbackSend(ByVal ar As IAsyncResult)
        Try
            ar.AsyncState.EndSend(ar)
        Catch
        End Try
        AppCallbackSend(ar.AsyncState)
    End Sub
End Module
