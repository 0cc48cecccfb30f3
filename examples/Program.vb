Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Multimedia5

''' <summary>
''' A host's part: loads the settings file named by the argument, runs the monitor for its source
''' type and prints what it reports until standard input ends. For an external mixer, each input
''' line "left,right" is a level update.
''' </summary>
Module Program

    Sub Main(args As String())
        Trace.Listeners.Add(New ConsoleTraceListener)
        Dim settings As New AudioMonitorSettings
        settings.SetXml(XElement.Load(args(0)))

        Dim monitor As AudioMonitorBase
        Select Case settings.Source.SourceType
            Case AudioMonitorSource.SourceTypeEnum.LineIn
                monitor = New AudioMonitorLineIn(settings)
            Case AudioMonitorSource.SourceTypeEnum.RemoteTcp
                monitor = New AudioMonitorRemoteTCP(settings)
            Case Else
                monitor = New AudioMonitorExternalMixer(settings)
        End Select

        AddHandler monitor.LevelsChanged, Sub(sender, e) Console.WriteLine($"Levels {e.Levels.LeftLevel:0},{e.Levels.RightLevel:0}")
        AddHandler monitor.IsSilentChanged,
            Sub(sender, e)
                Console.WriteLine(If(e.IsSilent, "Silence started", "Silence ended"))
                Dim action = If(e.IsSilent, settings.ApplicationOnSilenceStart, settings.ApplicationOnSilenceEnd)
                action.ExecuteAsync(True)
            End Sub
        AddHandler settings.PropertyChanged,
            Sub(sender, e)
                If e.PropertyName = "ConnectionCaption" Then Console.WriteLine($"Caption {settings.ConnectionCaption}")
            End Sub

        Console.WriteLine($"Monitoring {settings.ConnectionCaption}: startup {monitor.Startup()}")
        Dim line = Console.ReadLine
        Do Until line Is Nothing
            Dim parts = line.Split(","c)
            If TypeOf monitor Is AudioMonitorExternalMixer AndAlso parts.Length = 2 Then
                CType(monitor, AudioMonitorExternalMixer).SetLevels(New LevelsStructure(Val(parts(0)), Val(parts(1))))
            End If
            line = Console.ReadLine
        Loop
        monitor.Shutdown()
    End Sub

End Module
