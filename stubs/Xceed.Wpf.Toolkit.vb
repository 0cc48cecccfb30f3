' Stand-in for the Extended WPF Toolkit's watermark boxes, which no package registry here serves:
' plain text boxes that carry a Watermark; the password box keeps its Password as its text, unmasked.
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Namespace Xceed.Wpf.Toolkit

    Public Class WatermarkTextBox
        Inherits TextBox

        Public Property Watermark As Object
    End Class

    Public Class WatermarkPasswordBox
        Inherits WatermarkTextBox

        Public Property Password As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property
    End Class

End Namespace
