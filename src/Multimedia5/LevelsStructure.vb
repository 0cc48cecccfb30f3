Namespace Multimedia5

''' <summary>
''' Left and right peak levels, 0-100, a linear percentage of full scale. The log levels put
''' -60 dB..0 dB of full scale onto 0-100, so 100 stays 100, half scale (-6 dB) is about 90, and
''' -60 dB and quieter is 0.
''' </summary>
Public Structure LevelsStructure

    ''' <summary>The decibels below full scale that log level 0 stands for</summary>
    Private Const LogRangeDecibels As Double = 60

    Public Property LeftLevel As Double
    Public Property RightLevel As Double

    Public Sub New(left As Double, right As Double)
        LeftLevel = left
        RightLevel = right
    End Sub

    Public ReadOnly Property LeftLevelLog As Double
        Get
            Return ConvertToLog(LeftLevel)
        End Get
    End Property

    Public ReadOnly Property RightLevelLog As Double
        Get
            Return ConvertToLog(RightLevel)
        End Get
    End Property

    ''' <summary>A linear level on the 0-100 log scale</summary>
    Private Shared Function ConvertToLog(level As Double) As Double
        If level <= 0 Then Return 0
        Dim decibels = 20 * Math.Log10(level / 100)
        Return Math.Max(0, 100 * (1 + decibels / LogRangeDecibels))
    End Function

    ''' <summary>A log level back on the linear scale: the inverse of LeftLevelLog</summary>
    Public Shared Function ConvertFromLog(logLevel As Double) As Double
        If logLevel <= 0 Then Return 0
        Return 100 * Math.Pow(10, (logLevel / 100 - 1) * LogRangeDecibels / 20)
    End Function

End Structure

End Namespace
