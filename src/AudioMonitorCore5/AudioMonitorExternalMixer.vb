' Passes levels that the caller supplies on to SetNewLevels, dropping unforced updates that arrive
' within 75 ms of the last one passed on. Startup and shutdown, both sync and async, do no work
' and report success.
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5

Namespace AudioMonitorCore5

Public Class AudioMonitorExternalMixer
    Inherits AudioMonitorBase

#Region "Module-level declarations"

    ''' <summary>
    ''' Earliest UTC time at which an unforced SetLevels call is passed on. It starts at
    ''' Date.MinValue, so the first call always goes through.
    ''' </summary>
    Private _LevelsNextUpdateAfterUtc As Date

#End Region 'Module-level declarations

#Region "MTA Declarations"

    '======================================================================
    ' MULTITHREADED APARTMENT DECLARATIONS AND METHODS
    '======================================================================

    'PROCESSING LOOP CONTROLLER:
    Protected Overrides Function DoStartupWork() As Boolean
        Return True
    End Function

    Protected Overrides Function DoShutdownWork() As Boolean
        Return True
    End Function

#End Region 'MTA Declarations

#Region "New methods to interactive with this object"

    Public Sub SetLevels(ByVal newLevels As LevelsStructure)

        SetLevels(newLevels, False)
    End Sub

    Public Sub SetLevels(ByVal newLevels As LevelsStructure, ByVal forceUpdate As Boolean)

        ' Example: a call at 10.000 s moves the deadline to 10.075 s, so a call at 10.050 s is
        ' dropped and one at 10.080 s passes. Forced calls always pass and restart the window.
        If forceUpdate _
            OrElse _LevelsNextUpdateAfterUtc <= Date.MinValue _
            OrElse DateTime.UtcNow >= _LevelsNextUpdateAfterUtc Then

            _LevelsNextUpdateAfterUtc = DateTime.UtcNow.AddMilliseconds(75)

            SetNewLevels(newLevels)
        End If
    End Sub

#End Region

#Region "New"

    Private Sub New()
    End Sub

    Sub New(settings As AudioMonitorSettings)
        Me.Settings = settings
    End Sub

#End Region

#Region "Async MTA"
    Protected Overrides Async Function DoStartupWorkAsync() As Task(Of Boolean)
        Await Task.CompletedTask
        Return True
    End Function

    Protected Overrides Async Function DoShutdownWorkAsync() As Task(Of Boolean)
        Await Task.CompletedTask
        Return True
    End Function


#End Region

End Class
End Namespace
