' Stand-in for NAudio's sound-card classes WaveIn and WaveOut (Windows' winmm), built off Windows
' only: the one input device is the WAV file that the LINEIN_WAV environment variable names, and
' there is no output device.
Imports System.IO
Imports System.Threading

Namespace NAudio.Wave

    Public Structure WaveInCapabilities
        Public ProductName As String
    End Structure

    Public Class WaveIn

        Private Shared ReadOnly Property DevicePath As String
            Get
                Return Environment.GetEnvironmentVariable("LINEIN_WAV")
            End Get
        End Property

        ''' <summary>1 while LINEIN_WAV names a file, else 0</summary>
        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                Return If(File.Exists(DevicePath), 1, 0)
            End Get
        End Property

        ''' <summary>Device -1 (the default) and 0 are the file</summary>
        Public Shared Function GetCapabilities(devNumber As Integer) As WaveInCapabilities
            CheckDevice(devNumber)
            Return New WaveInCapabilities With {.ProductName = Path.GetFileName(DevicePath)}
        End Function

        Private Shared Sub CheckDevice(devNumber As Integer)
            If devNumber < -1 OrElse devNumber >= DeviceCount Then Throw New InvalidOperationException($"There is no input device {devNumber}")
        End Sub

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs)

        Public Property BufferMilliseconds As Integer = 100
        Public Property DeviceNumber As Integer
        Public Property WaveFormat As New WaveFormat(8000, 16, 1)

        Private ReadOnly _Lock As New Object
        Private _Reader As WaveFileReader
        Private _Timer As Timer

        Public Sub StartRecording()
            CheckDevice(DeviceNumber)
            SyncLock _Lock
                If _Reader IsNot Nothing Then Throw New InvalidOperationException("Already recording")
                _Reader = New WaveFileReader(DevicePath)
                _Timer = New Timer(AddressOf DeliverBuffer, Nothing, BufferMilliseconds, BufferMilliseconds)
            End SyncLock
        End Sub

        Public Sub StopRecording()
            SyncLock _Lock
                _Timer?.Dispose()
                _Timer = Nothing
                _Reader?.Dispose()
                _Reader = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' Raises DataAvailable with BufferMilliseconds of the file; once the file has ended the
        ''' rest is silence, as from an unplugged line.
        ''' </summary>
        Private Sub DeliverBuffer(state As Object)
            SyncLock _Lock
                If _Reader Is Nothing Then Return
                Dim buffer(WaveFormat.ConvertLatencyToByteSize(BufferMilliseconds) - 1) As Byte
                Dim filled As Integer = 0
                Dim count As Integer
                Do
                    count = _Reader.Read(buffer, filled, buffer.Length - filled)
                    filled += count
                Loop While count > 0 AndAlso filled < buffer.Length
                RaiseEvent DataAvailable(Me, New WaveInEventArgs(buffer, buffer.Length))
            End SyncLock
        End Sub

    End Class

    Public Class WaveOut

        ''' <summary>No output device off Windows</summary>
        Public Shared ReadOnly Property DeviceCount As Integer
            Get
                Return 0
            End Get
        End Property

    End Class

End Namespace
