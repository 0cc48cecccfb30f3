' Negates integers for WPF bindings in both directions. Anything CInt cannot convert becomes 0.
Imports System.Globalization
Imports System.Windows.Data

Public Class NegateIntegerConverter
  Implements IValueConverter


  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
    Try
      ' For example, 25 becomes -25 and -25 becomes 25; Nothing converts to 0 and so returns 0.
      Return 0 - CInt(value)
    Catch ex As Exception
      Return 0
    End Try

  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
    Try
      Return 0 - CInt(value)
    Catch ex As Exception
      Return 0
    End Try
  End Function

End Class
