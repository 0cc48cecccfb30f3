Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

' Ports, TCP listeners, the trace log and timing: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelpers

    ''' <summary>A free port that fits the settings' Short share port</summary>
    Function FreePort() As Short
        Dim random As New Random
        Do
            Dim port = random.Next(20000, 32000)
            Dim listener As New TcpListener(IPAddress.Any, port)
            Try
                listener.Start()
                listener.Stop()
                Return CShort(port)
            Catch ex As SocketException
            End Try
        Loop
    End Function

    ''' <summary>Reads one CR-terminated message; Nothing once the connection has ended</summary>
    Function ReadMessage(stream As NetworkStream) As String
        Dim text As New StringBuilder
        Do
            Dim b = stream.ReadByte
            If b < 0 Then Return Nothing
            If b = 13 Then Return text.ToString
            text.Append(ChrW(b))
        Loop
    End Function

    ''' <summary>True once the condition holds, False if it doesn't within the timeout</summary>
    Function WaitUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim watch = Stopwatch.StartNew
        Do Until condition()
            If watch.ElapsedMilliseconds > timeoutMs Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Collects what is written to the trace log while it is attached</summary>
    Class TraceCapture
        Inherits TraceListener

        Private ReadOnly _Text As New StringBuilder

        Sub New()
            Trace.Listeners.Add(Me)
        End Sub

        ReadOnly Property Text As String
            Get
                SyncLock _Text
                    Return _Text.ToString
                End SyncLock
            End Get
        End Property

        Public Overrides Sub Write(message As String)
            SyncLock _Text
                _Text.Append(message)
            End SyncLock
        End Sub

        Public Overrides Sub WriteLine(message As String)
            Write(message & vbLf)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            Trace.Listeners.Remove(Me)
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Module
