Imports System.IO
Imports GaldeLio.AudioMonitorCore5
Imports Xunit

''' <summary>Running a program on silence, and opening a URL or file from a binding</summary>
Public Class LaunchTests

    ''' <summary>
    ''' A new folder under the temp path for each test instance, so output files from different
    ''' tests never meet.
    ''' </summary>
    Private ReadOnly _Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)).FullName

    ''' <summary>
    ''' /bin/sh runs the -c script. The doubled quotes pass the whole echo command as one argument,
    ''' and the single quotes keep the output path whole.
    ''' </summary>
    Private Function ShellAction(enabled As Boolean, output As String) As AudioMonitorSettings.LaunchApplication
        Return New AudioMonitorSettings.LaunchApplication With {
            .IsEnabled = enabled, .LaunchPath = "/bin/sh", .CommandLine = $"-c ""echo silence > '{output}'"""}
    End Function

    <Fact>
    Public Sub EnabledActionRunsItsProgramWithItsCommandLine()
        Dim output = Path.Combine(_Folder, "out.txt")
        ' ExecuteAsync can return before the program has written its file, so the test polls until
        ' the text appears.
        ShellAction(True, output).ExecuteAsync(True)
        Assert.True(WaitUntil(Function() File.Exists(output) AndAlso File.ReadAllText(output).Trim = "silence"))
    End Sub

    <Fact>
    Public Sub DisabledOrEmptyActionDoesNothingAndAFailureIsReported()
        Dim output = Path.Combine(_Folder, "out.txt")
        ' Neither the disabled action nor the enabled one with an empty LaunchPath should start
        ' anything. The check for the file comes after the sleep further down.
        ShellAction(False, output).ExecuteAsync(True)
        Dim empty = ShellAction(True, output)
        empty.LaunchPath = ""
        empty.ExecuteAsync(True)
        ' The capture is attached only while the missing program is launched, so its text holds
        ' that launch's error report.
        Using log As New TraceCapture
            Dim missing = ShellAction(True, output)
            missing.LaunchPath = Path.Combine(_Folder, "no such program")
            missing.ExecuteAsync(True)
            Assert.True(WaitUntil(Function() log.Text.Contains("Error launching")))
        End Using
        ' The sleep gives any wrongly started program time to write the file before its absence is
        ' checked.
        Threading.Thread.Sleep(300)
        Assert.False(File.Exists(output))
    End Sub

    <Fact>
    Public Sub OpenUrlCommandOpensAFileWithTheShell()
        Dim script = Path.Combine(_Folder, "open.sh")
        Dim output = Path.Combine(_Folder, "opened.txt")
        File.WriteAllText(script, $"#!/bin/sh{vbLf}echo opened > '{output}'{vbLf}")
        ' The script needs execute permission so that opening it with the shell can run it.
        Process.Start("chmod", $"+x '{script}'").WaitForExit()

        Helpers.OpenUrlCommand.Execute(script)
        Assert.True(WaitUntil(Function() File.Exists(output)))

        ' Blank does nothing, and a missing file is swallowed
        Helpers.ExecuteOpenUrl(" ")
        ' Neither call may throw: a blank argument does nothing, and the error from a missing file
        ' is caught inside.
        Helpers.ExecuteOpenUrl(Path.Combine(_Folder, "missing.sh"))
    End Sub

End Class
