Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.Common5

Namespace Multimedia5

''' <summary>
''' Listens on a TCP port and sends text messages, each ended by CR, to every client: the welcome
''' message as a client connects, then whatever SendMessageToAll is given.
''' </summary>
Public Class TCPListenerHost

    Public Enum StatusEnum
        Closed
        Started
    End Enum

    Private Const MessageTerminator As String = vbCr

    Public Property ListenPort As Integer
    ''' <summary>How long a send to a client may take; FromMilliseconds(-1) never times out</summary>
    Public Property ConnectionTimeout As TimeSpan = TimeSpan.FromSeconds(30)
    Public Property WelcomeMessage As String = ""
    Public ReadOnly Property Status As StatusEnum = StatusEnum.Closed

    Private _Listener As TcpListener
    ''' <summary>The connected clients; also the lock that keeps one message whole on the wire</summary>
    Private ReadOnly _Clients As New List(Of TcpClient)

    ''' <summary>Listens on ListenPort on this machine's addresses; Status stays Closed on failure</summary>
    Public Sub Startup()
        Try
            _Listener = New TcpListener(IPAddress.Any, ListenPort)
            _Listener.Start()
            _Status = StatusEnum.Started
            ' Accepts on the thread pool, whatever the caller's synchronization context
            Task.Run(Function() AcceptClientsAsync(_Listener))
        Catch ex As Exception
            ReportError($"listening on TCP port {ListenPort}", ex, True)
        End Try
    End Sub

    Private Async Function AcceptClientsAsync(listener As TcpListener) As Task
        Try
            Do
                Dim client = Await listener.AcceptTcpClientAsync()
                ' A send timeout of 0 never times out
                client.SendTimeout = CInt(Math.Max(0, ConnectionTimeout.TotalMilliseconds))
                SyncLock _Clients
                    If Send(client, WelcomeMessage) Then _Clients.Add(client)
                End SyncLock
            Loop
        Catch ex As Exception
            ' The listener was stopped
        End Try
    End Function

    ''' <summary>Closes the port and every client</summary>
    Public Sub Shutdown()
        _Status = StatusEnum.Closed
        _Listener?.Stop()
        SyncLock _Clients
            _Clients.ForEach(Sub(c) c.Close())
            _Clients.Clear()
        End SyncLock
    End Sub

    ''' <summary>Sends the message to every client, dropping any whose send fails</summary>
    Public Function SendMessageToAll(message As String) As Task
        Return Task.Run(Sub()
                            SyncLock _Clients
                                _Clients.RemoveAll(Function(c) Not Send(c, message))
                            End SyncLock
                        End Sub)
    End Function

    ''' <summary>Sends one message; on failure closes the client and returns False</summary>
    Private Shared Function Send(client As TcpClient, message As String) As Boolean
        Try
            Dim bytes = Encoding.UTF8.GetBytes(message & MessageTerminator)
            client.GetStream.Write(bytes, 0, bytes.Length)
            Return True
        Catch ex As Exception
            client.Close()
            Return False
        End Try
    End Function

End Class

End Namespace
