' Exposes a shared Prism command that hands a URL or file path to Process.Start, ignoring blank
' input and swallowing any launch failure.
Imports Prism.Commands


Public Class Helpers
  Public Shared Property OpenUrlCommand As DelegateCommand(Of String) = New DelegateCommand(Of String)(AddressOf ExecuteOpenUrl)

  Public Shared Sub ExecuteOpenUrl(url As String)
    If Not String.IsNullOrWhiteSpace(url) Then
      Try
        System.Diagnostics.Process.Start(url)?.Dispose()
      Catch ex As Exception
        ' File or URL does not exist.
      End Try
    End If
  End Sub
End Class
