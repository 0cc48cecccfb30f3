' Records 16-bit stereo audio from a WaveIn device and turns each buffer's per-channel peak into a
' 0–100 level for SetNewLevels. DoStartupWork stops any recording already running and sets the
' buffer length to the settings' level update interval, so one level is reported per interval. It
' then selects the line-in device and starts recording. DoShutdownWork stops recording, and the
' async variants run the sync ones through Task.Run.
Imports GaldeLio.Multimedia5
Imports NAudio.Wave

Namespace AudioMonitorCore5
Public Class AudioMonitorLineIn
    Inherits AudioMonitorBase

#Region "Module-level declarations"
    Private WithEvents _WaveIn As New WaveIn

#End Region 'Module-level declarations

#Region "New"

    Private Sub New()
    End Sub

    Sub New(settings As AudioMonitorSettings)
        Me.Settings = settings
    End Sub

#End Region 'New

#Region "WaveIn callbacks"
    '======================================================================
    ' WAVE IN USAGE
    '======================================================================
    Private Sub _WaveIn_DataAvailable(sender As Object, e As WaveInEventArgs) Handles _WaveIn.DataAvailable

        Dim maxLeft As Integer
        Dim maxRight As Integer

        If e.Buffer.Length > 4 Then

            ' Each 4-byte frame holds a left Int16 sample followed by the right one, matching the
            ' 44100 Hz two-channel format set at startup. Only the recorded bytes are scanned.
            For index = 0 To (e.BytesRecorded - 1) Step 4
                Dim sampleLeft As Integer = Math.Abs(CInt(BitConverter.ToInt16(e.Buffer, index)))
                Dim sampleRight As Integer = Math.Abs(CInt(BitConverter.ToInt16(e.Buffer, index + 2)))

                If sampleLeft > maxLeft Then maxLeft = sampleLeft
                If sampleRight > maxRight Then maxRight = sampleRight
            Next

            ' Peaks scale to a percentage of Int16.MaxValue. For example, a peak of 16384 gives
            ' about 50, and a sample of -32768 gives just over 100.
            Dim newLevels = New LevelsStructure(100 * (maxLeft / Int16.MaxValue), 100 * (maxRight / Int16.MaxValue))

            SetNewLevels(newLevels)
        End If

    End Sub

    Protected Overrides Function DoStartupWork() As Boolean

        ' drop and create (if needed) the waveIn object.
        If _WaveIn Is Nothing Then
            _WaveIn = New WaveIn()

        ElseIf _WaveIn IsNot Nothing Then
            _WaveIn.StopRecording()
            Threading.Thread.Sleep(250)
        End If

        With _WaveIn
            .BufferMilliseconds = CInt(Settings.LevelUpdateInterval.TotalMilliseconds)
            .DeviceNumber = Settings.Source.LineInDeviceId
            .WaveFormat = New WaveFormat(44100, 2)

            Try
                .StartRecording()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End With
    End Function

    Protected Overrides Function DoShutdownWork() As Boolean
        Try
            _WaveIn.StopRecording()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region 'WaveIn callbacks

#Region "Async MTA"

    Protected Overrides Async Function DoStartupWorkAsync() As Task(Of Boolean)
        Return Await Task.Run(AddressOf DoStartupWork)
    End Function

    Protected Overrides Async Function DoShutdownWorkAsync() As Task(Of Boolean)
        Return Await Task.Run(AddressOf DoShutdownWork)
    End Function

#End Region 'Async MTA

End Class
End Namespace
