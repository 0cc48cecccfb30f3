''' <summary>
''' Provides a shared helper that makes sure a folder exists, creating it when needed and returning
''' True on success or False on any failure. Each exit is traced through EnterMethod and ExitMethod,
''' and errors go to ReportError.
''' </summary>
Public Class SharedMethods
  Public Shared Function CreateDirectory(ByVal directory As String, Optional silentMode As Boolean = False) As Boolean
    Const DebugParams As String = "Directory='{0}',SilentMode={1}"
    EnterMethod(String.Format(DebugParams, directory, silentMode.ToString))

    ' Only one trailing backslash is removed: "C:\Data\" becomes "C:\Data", while "\" becomes
    ' empty and returns False.
    If directory.EndsWith("\") Then directory = directory.Substring(0, directory.Length - 1)
    If directory = "" Then
      ExitMethod("No Directory specified (post removal of any trailing \)")
      Return False
    End If

    Try
      If IO.Directory.Exists(directory) Then
        ExitMethod("Directory already exists")
        Return True
      End If
    Catch ex As Exception
      ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode)
      ExitMethod()
      Return False
    End Try

    Try
      Append("Need to create folder", DebugMode.Normal, DebugIndent.None)
      ' CreateDirectory also creates any missing parent folders.
      Dim folder As IO.DirectoryInfo = IO.Directory.CreateDirectory(directory)
      If folder Is Nothing Then
        ExitMethod("Really not sure what happened then, somehow a nothing was returned from CreateDirectory")
        Return False
      End If

      ExitMethod("Success")
      Return True

    Catch ex As Exception
      ' silentMode is passed through to ReportError in both catch blocks.
      ReportError($"checking to see if the folder '{directory}' exists", ex, silentMode)
      ExitMethod()
      Return False
    End Try

  End Function
End Class
