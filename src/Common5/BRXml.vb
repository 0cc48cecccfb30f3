Imports System.Globalization
Imports System.Xml

Namespace Common5

''' <summary>Settings values to and from XML elements</summary>
Public Module ___BRXml

    ''' <summary>
    ''' An element holding the value as XML text (Booleans, numbers and TimeSpans in their XML
    ''' form); Nothing gives an empty element.
    ''' </summary>
    Public Function ToXElement(value As Object, name As XName) As XElement
        Return New XElement(name, value)
    End Function

    ''' <summary>An element holding the text as a CDATA section</summary>
    Public Function ToXElementCData(text As String, name As XName) As XElement
        Return New XElement(name, New XCData(If(text, "")))
    End Function

    ''' <summary>
    ''' The named child's value as T, as ToXElement writes it; the default when the child is
    ''' missing or its value can't be read.
    ''' </summary>
    Public Function ReadXmlValue(Of T)(parent As XElement, name As XName, defaultValue As T) As T
        Dim child = parent.Element(name)
        If child Is Nothing Then Return defaultValue
        Try
            If GetType(T) = GetType(TimeSpan) Then Return CType(CObj(XmlConvert.ToTimeSpan(child.Value)), T)
            If GetType(T) = GetType(Boolean) Then Return CType(CObj(XmlConvert.ToBoolean(child.Value)), T)
            Return CType(Convert.ChangeType(child.Value, GetType(T), CultureInfo.InvariantCulture), T)
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

End Module

End Namespace
