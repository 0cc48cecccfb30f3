Imports System.Net
Imports System.Net.Mail

Namespace Common5

''' <summary>E-mail addresses and the SMTP server that notifications go through</summary>
Public Module Email

    ''' <summary>One e-mail address, empty until set</summary>
    Public Class EmailAddress

        ''' <summary>
        ''' Holds the text that MailAddress.ToString gave; "" stands for no address, which
        ''' GetMailAddress turns into Nothing and GetXml writes as an empty element.
        ''' </summary>
        Private _Address As String = ""

        Public Sub New()
        End Sub

        ''' <summary>Throws on text that is no e-mail address</summary>
        Public Sub New(address As String)
            ' MailAddress throws on text it can't parse. The address is kept in the form
            ' MailAddress.ToString gives, so a display name, when given, is kept with it.
            _Address = New MailAddress(address).ToString
        End Sub

        ''' <summary>The address, Nothing while empty</summary>
        Public Function GetMailAddress() As MailAddress
            ' A new MailAddress is parsed on each call, so text that SetXml read unchecked throws
            ' here rather than when it was read.
            Return If(_Address = "", Nothing, New MailAddress(_Address))
        End Function

        Public Function GetXml() As XElement
            Return <emailAddress><%= _Address %></emailAddress>
        End Function

        Public Sub SetXml(x As XElement)
            ' A missing element leaves the address empty; the element's text is taken as it
            ' stands, without parsing.
            _Address = If(x?.Value, "")
        End Sub

    End Class

    ''' <summary>A list of e-mail addresses</summary>
    Public Class EmailAddresses
        Inherits List(Of EmailAddress)

        ''' <summary>The addresses as MailAddress, empty ones left out</summary>
        Public Function GetMailAddressCollection() As MailAddressCollection
            Dim addresses As New MailAddressCollection
            ' Empty entries give Nothing and are dropped, so a list of only empty addresses gives
            ' an empty collection.
            For Each address In Me.Select(Function(a) a.GetMailAddress).Where(Function(a) a IsNot Nothing)
                addresses.Add(address)
            Next
            Return addresses
        End Function

        Public Function GetXml() As XElement
            ' One child per entry in list order, empty entries included, so SetXml reads back the
            ' same number of entries.
            Return <emailAddresses><%= Me.Select(Function(a) a.GetXml()) %></emailAddresses>
        End Function

        Public Sub SetXml(x As XElement)
            ' Cleared first, so reading replaces the list rather than adding to it; a missing
            ' element leaves the list empty.
            Clear()
            If x Is Nothing Then Exit Sub
            ' Every child is read as an address, whatever its name.
            For Each element In x.Elements
                Dim address As New EmailAddress
                address.SetXml(element)
                Add(address)
            Next
        End Sub

    End Class

    ''' <summary>The SMTP server and its login</summary>
    Public Class EmailServerDetails

        Public Property ServerAddress As String = ""
        Public Property ServerPort As Integer = 25
        Public Property UseSsl As Boolean
        Public Property RequireLogin As Boolean
        Public Property UserName As String = ""
        Public Property Password As String = ""

        ''' <summary>
        ''' Built whether or not RequireLogin is set; the caller decides whether to use it.
        ''' </summary>
        Public Function GetCredentials() As NetworkCredential
            Return New NetworkCredential(UserName, Password)
        End Function

        Public Function GetXml() As XElement
            ' The child names here must match the ones SetXml reads, or those values fall back to
            ' their defaults.
            Return <emailServerDetails>
                       <%= ToXElement(ServerAddress, "serverAddress") %>
                       <%= ToXElement(ServerPort, "serverPort") %>
                       <%= ToXElement(UseSsl, "useSsl") %>
                       <%= ToXElement(RequireLogin, "requireLogin") %>
                       <%= ToXElement(UserName, "userName") %>
                       <%= ToXElement(Password, "password") %>
                   </emailServerDetails>
        End Function

        Public Sub SetXml(x As XElement)
            ' A missing element keeps the current values, whereas EmailAddresses.SetXml empties
            ' its list.
            If x Is Nothing Then Exit Sub
            ServerAddress = ReadXmlValue(x, "serverAddress", "")
            ' A missing port, or one that isn't a whole number such as "abc", gives 25, the same
            ' as the property's default.
            ServerPort = ReadXmlValue(x, "serverPort", 25)
            UseSsl = ReadXmlValue(x, "useSsl", False)
            RequireLogin = ReadXmlValue(x, "requireLogin", False)
            UserName = ReadXmlValue(x, "userName", "")
            Password = ReadXmlValue(x, "password", "")
        End Sub

    End Class

End Module

End Namespace
