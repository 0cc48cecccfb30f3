Imports System.Reflection
Imports System.Windows

Namespace Common5

''' <summary>General helpers: the running program, ranges, text sections, times and windows</summary>
Public Module ___BRGeneral

    ''' <summary>The running program's assembly (this library's when no program is known)</summary>
    Private ReadOnly Property ApplicationAssembly As Assembly
        Get
            Return If(Assembly.GetEntryAssembly, Assembly.GetExecutingAssembly)
        End Get
    End Property

    ''' <summary>The running program's AssemblyTitle, else its name</summary>
    Public Function GetApplicationTitle() As String
        Dim title = ApplicationAssembly.GetCustomAttribute(Of AssemblyTitleAttribute)
        If title IsNot Nothing AndAlso title.Title > "" Then Return title.Title
        Return ApplicationAssembly.GetName.Name
    End Function

    ''' <summary>The running program's version, e.g. "1.2.3.4"</summary>
    Public Function GetApplicationVersionString() As String
        Return ApplicationAssembly.GetName.Version.ToString
    End Function

    ''' <summary>The value clamped into min..max</summary>
    Public Function ToRange(value As Double, min As Double, max As Double) As Double
        Return Math.Min(Math.Max(value, min), max)
    End Function

    ''' <summary>The longer of two spans</summary>
    Public Function Max(a As TimeSpan, b As TimeSpan) As TimeSpan
        Return If(a > b, a, b)
    End Function

    ''' <summary>The parts of a span that TrimmedTime writes</summary>
    Public Enum TrimTimeParts
        ''' <summary>Hours, minutes and seconds, leading zero parts left out</summary>
        LHoursMinsSecs
    End Enum

    ''' <summary>The span in words: 150 s gives "2 minutes 30 seconds"</summary>
    Public Function TrimmedTime(span As TimeSpan, parts As TrimTimeParts) As String
        Dim words As New List(Of String)
        For Each part In {(CInt(Math.Floor(span.TotalHours)), "hour"), (span.Minutes, "minute"), (span.Seconds, "second")}
            If words.Count > 0 OrElse part.Item1 <> 0 OrElse part.Item2 = "second" Then
                words.Add($"{part.Item1} {part.Item2}{If(part.Item1 = 1, "", "s")}")
            End If
        Next
        Return String.Join(" ", words)
    End Function

    ''' <summary>
    ''' The text after key and separator, up to the terminator, or up to the end when
    ''' terminatorOptional is True; "" when the key or a needed terminator is missing.
    ''' </summary>
    Public Function GetStringSection2(text As String, key As String, separator As String, caseSensitive As Boolean, terminator As String, terminatorOptional As Boolean) As String
        Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim start = text.IndexOf(key & separator, comparison)
        If start < 0 Then Return ""
        start += key.Length + separator.Length
        Dim finish = text.IndexOf(terminator, start, comparison)
        If finish < 0 Then
            If Not terminatorOptional Then Return ""
            finish = text.Length
        End If
        Return text.Substring(start, finish - start)
    End Function

    ''' <summary>Places the window centred over the element on screen once it has its size</summary>
    Public Sub CenterOverElement(targetWindow As Window, element As FrameworkElement)
        Dim source = If(element Is Nothing, Nothing, PresentationSource.FromVisual(element))
        If source Is Nothing Then Exit Sub
        Dim centre = source.CompositionTarget.TransformFromDevice.Transform(element.PointToScreen(New Point(element.ActualWidth / 2, element.ActualHeight / 2)))
        targetWindow.WindowStartupLocation = WindowStartupLocation.Manual
        AddHandler targetWindow.Loaded, Sub()
                                            targetWindow.Left = centre.X - targetWindow.ActualWidth / 2
                                            targetWindow.Top = centre.Y - targetWindow.ActualHeight / 2
                                        End Sub
    End Sub

End Module

End Namespace
