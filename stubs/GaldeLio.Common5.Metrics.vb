' Stand-in for the maker's usage-statistics watchers, whose analytics service can't be had: each
' event, with its owner's type and its properties, is written to System.Diagnostics.Trace.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Linq
Imports System.Threading

Namespace GaldeLio.Common5.Metrics

    Public Class ObjectWatcher

        ''' <summary>How often the Timer event is raised while TimerEnabled is True</summary>
        Private Shared ReadOnly TimerPeriod As TimeSpan = TimeSpan.FromMinutes(15)

        Public Class TimerElapsedEventArgs
            Inherits EventArgs
        End Class

        Public Event Timer(sender As ObjectWatcher, e As TimerElapsedEventArgs)

        Private ReadOnly _OwnerName As String
        Private _Timer As Timer

        Public Sub New(owner As Object)
            _OwnerName = owner.GetType.Name
        End Sub

        Public Property TimerEnabled As Boolean
            Get
                Return _Timer IsNot Nothing
            End Get
            Set(value As Boolean)
                If value = TimerEnabled Then Return
                If value Then
                    _Timer = New Timer(Sub() RaiseEvent Timer(Me, New TimerElapsedEventArgs), Nothing, TimerPeriod, TimerPeriod)
                Else
                    _Timer.Dispose()
                    _Timer = Nothing
                End If
            End Set
        End Property

        Public Sub TrackEvent(name As String, Optional properties As Dictionary(Of String, String) = Nothing, Optional metrics As Dictionary(Of String, Double) = Nothing)
            Dim values = If(properties, New Dictionary(Of String, String)).Select(Function(p) $"{p.Key}={p.Value}").
                Concat(If(metrics, New Dictionary(Of String, Double)).Select(Function(m) $"{m.Key}={m.Value}"))
            Trace.WriteLine($"Metrics: {_OwnerName} {name} {String.Join(", ", values)}")
        End Sub

        Public Sub AppCenterTrackEvent(name As String)
            Trace.WriteLine($"AppCenter: {_OwnerName} {name}")
        End Sub

    End Class

    Public Class WindowWatcher

        Private ReadOnly _WindowName As String

        Public Sub New(window As Object)
            _WindowName = window.GetType.Name
        End Sub

        Public Sub UserClickedOk()
            Trace.WriteLine($"Metrics: {_WindowName} UserClickedOk")
        End Sub

        Public Sub UserClickedCancel()
            Trace.WriteLine($"Metrics: {_WindowName} UserClickedCancel")
        End Sub

    End Class

End Namespace
