Imports GaldeLio.Common5.Metrics
Imports GaldeLio.Multimedia5

Namespace AudioMonitorCore5

Public Class AudioMonitorRemoteTCP
    Inherits AudioMonitorBase

#Region "Module-level declarations"
    Private WithEvents _Connection As TCPConnection
    Private ReadOnly _MetricsWatcher As New ObjectWatcher(Me)

#End Region 'Module-level declarations

#Region "New"

    Private Sub New()
    End Sub

    Sub New(settings As AudioMonitorSettings)
        Me.Settings = settings
    End Sub

#End Region 'New

#Region "Async MTA"

    Private Sub _Connection_StatusChanged(ByVal sender As TCPConnection, ByVal e As EventArgs) Handles _Connection.StatusChanged

    End Sub


    '======================================================================
    ' RECEIVED DATA PROCESSING:
    '======================================================================

    Private Sub _Connection_MessageReceived(sender As Object, e As TCPConnection.MessageEventArgs) Handles _Connection.MessageReceived

        ' Look for:
        ' MONITORNAME=...  (name of the monitor reported by the host)
        If e.MessageText.StartsWith("MONITORNAME", StringComparison.InvariantCultureIgnoreCase) Then
            Dim connectionNameFromHost As String = GetStringSection2(e.MessageText, "MONITORNAME", "=", False, vbCr, True)

            ' a non-zero-length text will automatically update the connection-ID.
            If connectionNameFromHost > "" Then
                Settings.ReportedConnectionCaption = connectionNameFromHost
                UpdateListenerHostWelcomeMessage()
            End If

            ' Look for:
            ' L=10,20  (Log-Scale Levels, Left Channel = 10, Right Channel = 20)
        ElseIf e.MessageText.StartsWith("L=", StringComparison.InvariantCultureIgnoreCase) Then
            Try
                ' "L=10,20" becomes {"10","20"} once the two-character prefix is cut off. Parts
                ' after the second are ignored.
                Dim Parts() As String = e.MessageText.Substring(2).Split(","c)

                ' A message with fewer than two values is dropped and the meter keeps its last
                ' levels.
                If Parts.Count >= 2 Then

                    ' Val gives 0 for text that does not start with a number, so a garbled value
                    ' reads as its log-scale zero instead of throwing.
                    Dim LevelL As Double = LevelsStructure.ConvertFromLog(Val(Parts(0)))
                    Dim LevelR As Double = LevelsStructure.ConvertFromLog(Val(Parts(1)))

                    ' send VU-Meter updates:
                    SetNewLevels(New LevelsStructure(LevelL, LevelR))
                End If
            Catch ex As Exception

            End Try
        End If


    End Sub

    '======================================================================
    ' MULTITHREADED APARTMENT DECLARATIONS AND METHODS
    '======================================================================

    Protected Overrides Function DoStartupWork() As Boolean

        ' _Connection is only created on first startup. 
        ' Subsequent restarts must use the same connection.
        If _Connection Is Nothing Then
            ' The connection is created once and reused, so the handlers wired by WithEvents stay
            ' attached across restarts.
            _Connection = New TCPConnection(___DortaNex.DebugMode)

        ElseIf _Connection.Status <> ETCPConnectionStatus.Stopped Then
            ' only does a startup when _Connection is stopped.
            ' if _Connection is at any other status, bail out.
            Return False
        End If

        ' The carriage return matches the terminator that the name parsing reads up to.
        _Connection.MessageTerminator = vbCr

        ' launch our Async Connection Task
        Dim hostAddress = Settings.Source.RemoteTcpAddress
        Dim hostPort = Settings.Source.RemoteTcpPort

        Try
            ' Not awaited, so True only means the start call returned without throwing. Errors
            ' raised later do not reach this Catch.
            _Connection.StartConnectionAsync(hostAddress, hostPort, False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Overrides Function DoShutdownWork() As Boolean
        Try
            If _Connection IsNot Nothing Then _Connection.StopConnection()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region 'Async MTA

#Region "Async"

    Protected Overrides Async Function DoStartupWorkAsync() As Task(Of Boolean)
        ' Runs the blocking startup on a pool thread, keeping the caller's thread free.
        Return Await Task.Run(AddressOf DoStartupWork)
    End Function

    Protected Overrides Async Function DoShutdownWorkAsync() As Task(Of Boolean)
        Return Await Task.Run(AddressOf DoShutdownWork)
    End Function

#End Region 'Async

End Class
End Namespace
