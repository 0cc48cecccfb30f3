' Passes values through unchanged toward the target. On the way back, it turns Nothing, or
' anything whose text is empty, into Nothing.
Imports System.Globalization
Imports System.Windows.Data

Public Class NullableValueConverter
  Implements IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    Return value
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    ' An emptied input therefore maps to Nothing rather than to an empty string.
    If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then
      Return Nothing
    Else
      Return value
    End If
  End Function
End Class
