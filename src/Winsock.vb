Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Enum WinsockStates
    Closed
    Listening
    Connected
End Enum

''' <summary>
''' A listening TCP port or one accepted connection. Its events are raised on the thread that
''' called Listen or Accept (the form's), since their handlers write to the form.
''' </summary>
Public Class Winsock
    Public Event ConnectionRequest(ByVal sender As Winsock, ByVal requestID As Socket)
    Public Event DataArrival(ByVal sender As Winsock, ByVal BytesTotal As Integer)
    Public Event StateChanged(ByVal sender As Winsock, ByVal state As WinsockStates)

    Public LocalPort As Integer
    Public SId As String = ""
    Public Data As String = ""
    Public Tag As String = ""
    Public IsHQ As Boolean = False
    Public RemoteHostIP As String = ""

    Private listener As TcpListener
    Private sock As Socket
    Private context As SynchronizationContext
    Private State As WinsockStates = WinsockStates.Closed
    Private ReadOnly buffer(8191) As Byte
    Private ReadOnly decoder As Text.Decoder = Text.Encoding.Default.GetDecoder()
    Private ReadOnly arrived As New Text.StringBuilder

    ''' <summary>Listens on IPv4 at LocalPort; each incoming connection raises ConnectionRequest.</summary>
    Public Sub Listen()
        context = If(SynchronizationContext.Current, New SynchronizationContext())
        listener = New TcpListener(IPAddress.Any, LocalPort)
        listener.Start()
        State = WinsockStates.Listening
        listener.BeginAcceptSocket(AddressOf Accepted, Nothing)
    End Sub

    Private Sub Accepted(ByVal ar As IAsyncResult)
        Dim s As Socket
        Try
            s = listener.EndAcceptSocket(ar)
            listener.BeginAcceptSocket(AddressOf Accepted, Nothing)
        Catch ex As Exception
            Return ' the listener was stopped
        End Try
        context.Post(Sub() RaiseEvent ConnectionRequest(Me, s), Nothing)
    End Sub

    ''' <summary>Takes an accepted connection and starts receiving from it.</summary>
    Public Sub Accept(ByVal requestID As Socket)
        context = If(SynchronizationContext.Current, New SynchronizationContext())
        sock = requestID
        RemoteHostIP = CType(sock.RemoteEndPoint, IPEndPoint).Address.ToString
        State = WinsockStates.Connected
        BeginReceive()
    End Sub

    Private Sub BeginReceive()
        Try
            sock.BeginReceive(buffer, 0, buffer.Length, SocketFlags.None, AddressOf Received, Nothing)
        Catch ex As Exception
            context.Post(Sub() Close(), Nothing)
        End Try
    End Sub

    Private Sub Received(ByVal ar As IAsyncResult)
        Dim n As Integer = 0
        Try
            n = sock.EndReceive(ar)
        Catch ex As Exception
        End Try
        If n <= 0 Then
            context.Post(Sub() Close(), Nothing)
            Return
        End If
        Dim chars(decoder.GetCharCount(buffer, 0, n) - 1) As Char
        decoder.GetChars(buffer, 0, n, chars, 0)
        SyncLock arrived
            arrived.Append(chars)
        End SyncLock
        context.Post(Sub() RaiseEvent DataArrival(Me, n), Nothing)
        BeginReceive()
    End Sub

    ''' <summary>Hands over what has arrived since the last call.</summary>
    Public Sub GetData(ByRef data As String)
        SyncLock arrived
            data = arrived.ToString
            arrived.Clear()
        End SyncLock
    End Sub

    Public Sub Send(ByVal data As String)
        sock.Send(Text.Encoding.Default.GetBytes(data))
    End Sub

    ''' <summary>Sends a file's bytes followed by the end-of-message mark.</summary>
    Public Sub SendFile(ByVal FileName As String)
        sock.Send(File.ReadAllBytes(FileName))
        Send("<EOM>")
    End Sub

    ''' <summary>Sends a text file followed by the end-of-message mark.</summary>
    Public Sub SendTextFile(ByVal FileName As String)
        Send(File.ReadAllText(FileName) & "<EOM>")
    End Sub

    ''' <summary>Closes the port or the connection; StateChanged tells of it once.</summary>
    Public Sub Close()
        If State = WinsockStates.Closed Then Return
        State = WinsockStates.Closed
        If listener IsNot Nothing Then listener.Stop()
        If sock IsNot Nothing Then
            Try
                sock.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            sock.Close()
        End If
        RaiseEvent StateChanged(Me, WinsockStates.Closed)
    End Sub
End Class
