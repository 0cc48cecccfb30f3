Imports System.Runtime.CompilerServices
Imports System.Windows

Namespace Common5

''' <summary>How much a debug log entry asks to be written</summary>
Public Enum DebugMode
    Normal
End Enum

''' <summary>How a debug log entry changes the log's indent</summary>
Public Enum DebugIndent
    None
End Enum

''' <summary>The program's current debug settings</summary>
Public Module ___DortaNex

    ''' <summary>The program's current debug mode</summary>
    Public Property DebugMode As DebugMode = DebugMode.Normal

End Module

''' <summary>The debug log, written to System.Diagnostics.Trace, and error reports</summary>
Public Module ___BRDebug

    ''' <summary>Writes the text when the program's debug mode takes entries of this mode</summary>
    Public Sub Append(text As String, mode As DebugMode, indent As DebugIndent)
        If mode <= ___DortaNex.DebugMode Then Trace.WriteLine(text)
    End Sub

    ''' <summary>Logs the calling method's start with its parameters and indents what follows</summary>
    Public Sub EnterMethod(params As String, <CallerMemberName> Optional method As String = "")
        EnterMethod2(DebugMode.Normal, params, method)
    End Sub

    ''' <summary>Ends the indent that EnterMethod began and logs the calling method's end</summary>
    Public Sub ExitMethod(Optional message As String = "", <CallerMemberName> Optional method As String = "")
        ExitMethod2(DebugMode.Normal, message, method)
    End Sub

    Public Sub EnterMethod2(mode As DebugMode, params As String, <CallerMemberName> Optional method As String = "")
        Append($"{method}({params})", mode, DebugIndent.None)
        Trace.Indent()
    End Sub

    Public Sub ExitMethod2(mode As DebugMode, message As String, <CallerMemberName> Optional method As String = "")
        Trace.Unindent()
        Append($"{method} done {message}", mode, DebugIndent.None)
    End Sub

    ''' <summary>
    ''' Logs the failed action and the exception's message; unless silent, also shows them to the
    ''' user.
    ''' </summary>
    Public Sub ReportError(action As String, ex As Exception, silentMode As Boolean)
        Dim text = $"Error {action}: {ex.Message}"
        Trace.WriteLine(text)
        If Not silentMode Then ShowError(text)
    End Sub

    ''' <summary>Kept apart from ReportError so that a silent report needs no WPF</summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub ShowError(text As String)
        MessageBox.Show(text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

End Module

End Namespace
