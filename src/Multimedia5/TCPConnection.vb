Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.Common5

Namespace Multimedia5

''' <summary>The states a TCPConnection passes through</summary>
Public Enum ETCPConnectionStatus
    Stopped
    Connecting
    Connected
End Enum

''' <summary>
''' A TCP client that reads text messages, each ended by MessageTerminator, and raises
''' MessageReceived for each.
''' </summary>
Public Class TCPConnection

    Public Class MessageEventArgs
        Inherits EventArgs
        ''' <summary>The message, without its terminator</summary>
        Public ReadOnly Property MessageText As String
        Public Sub New(messageText As String)
            Me.MessageText = messageText
        End Sub
    End Class

    Public Event StatusChanged(sender As TCPConnection, e As EventArgs)
    Public Event MessageReceived(sender As TCPConnection, e As MessageEventArgs)

    Public Property MessageTerminator As String = vbCrLf

    Private ReadOnly _DebugMode As DebugMode
    Private _Client As TcpClient

    Public Sub New(debugMode As DebugMode)
        _DebugMode = debugMode
    End Sub

    Private _Status As ETCPConnectionStatus = ETCPConnectionStatus.Stopped
    Public Property Status As ETCPConnectionStatus
        Get
            Return _Status
        End Get
        Private Set(value As ETCPConnectionStatus)
            If _Status <> value Then
                _Status = value
                Append($"TCP connection {value}", _DebugMode, DebugIndent.None)
                RaiseEvent StatusChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Connects and reads messages until the connection ends or StopConnection is called, then
    ''' Status is Stopped again. A failed connect ends the same way. With
    ''' raiseEventsOnCallerContext the events are raised on the caller's synchronization context
    ''' (a window's thread), else on any thread.
    ''' </summary>
    Public Async Function StartConnectionAsync(host As String, port As Integer, raiseEventsOnCallerContext As Boolean) As Task
        Dim client As New TcpClient
        _Client = client
        Status = ETCPConnectionStatus.Connecting
        Try
            Await client.ConnectAsync(host, port).ConfigureAwait(raiseEventsOnCallerContext)
            Status = ETCPConnectionStatus.Connected
            Dim stream = client.GetStream
            Dim decoder = Encoding.UTF8.GetDecoder
            Dim bytes(4095) As Byte
            Dim chars(Encoding.UTF8.GetMaxCharCount(bytes.Length) - 1) As Char
            Dim pending As New StringBuilder
            Do
                Dim count = Await stream.ReadAsync(bytes, 0, bytes.Length).ConfigureAwait(raiseEventsOnCallerContext)
                If count = 0 Then Exit Do
                pending.Append(chars, 0, decoder.GetChars(bytes, 0, count, chars, 0))
                Dim text = pending.ToString
                Dim finish = text.IndexOf(MessageTerminator, StringComparison.Ordinal)
                Dim start = 0
                Do While finish >= 0
                    RaiseEvent MessageReceived(Me, New MessageEventArgs(text.Substring(start, finish - start)))
                    start = finish + MessageTerminator.Length
                    finish = text.IndexOf(MessageTerminator, start, StringComparison.Ordinal)
                Loop
                pending.Remove(0, start)
            Loop
        Catch ex As Exception
            Append($"TCP connection to {host}:{port} ended: {ex.Message}", _DebugMode, DebugIndent.None)
        Finally
            client.Close()
            ' A newer connection started since keeps its own status
            If _Client Is client Then Status = ETCPConnectionStatus.Stopped
        End Try
    End Function

    ''' <summary>Ends the connection; StartConnectionAsync then sets Status to Stopped</summary>
    Public Sub StopConnection()
        _Client?.Close()
    End Sub

End Class

End Namespace
