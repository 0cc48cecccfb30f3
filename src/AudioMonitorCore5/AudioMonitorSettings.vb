' Holds the audio monitor's configuration: the caption shown for the connection, the level display
' range and warning and danger thresholds, silence detection timings, the sharing TCP port, e-mail
' notification details, and the application and URL actions for the start and end of silence. Most
' setters raise PropertyChanged only when the stored value really changes, and the derived
' ConnectionCaption is re-announced whenever any of its three inputs changes. GetXml writes the
' whole object as one element in the settings namespace, and SetXml reads such an element back,
' taking missing values from a freshly built instance. The nested LaunchApplication class
' serializes its own element the same way. ShowSettings hands the XML to a modal window and
' returns the edited settings as XML, or Nothing on cancel.
Option Explicit On
Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Email
Imports System.Xml.Linq
Imports System.Diagnostics
Imports <xmlns:ams="http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings">

Namespace AudioMonitorCore5
<Serializable(), Xml.Serialization.XmlType(AnonymousType:=True), Xml.Serialization.XmlRoot(Namespace:="http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings", IsNullable:=False, ElementName:="audioMonitorSettings")>
Public Class AudioMonitorSettings
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Passing Nothing as the name, as both SetXml methods do, is the INotifyPropertyChanged
    ''' convention for telling bound listeners that every property may have changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    ''' <summary>
    ''' The initial caption; SetXml replaces it when the display section has a defaultCaption
    ''' element.
    ''' </summary>
    Private _DefaultCaption As String = "My Station Name"
    Public Property DefaultCaption As String
        Get
            Return _DefaultCaption
        End Get
        Set
            ' The null check must come first because Equals is called on the stored string.
            ' Setting Nothing over a non-empty caption still counts as a change, and
            ' ConnectionCaption then shows "<Unknown>".
            If _DefaultCaption Is Nothing OrElse Not _DefaultCaption.Equals(Value) Then
                _DefaultCaption = Value
                ' Source is created by its field initializer, so it is available here. SetXml sets
                ' DefaultCaption before it reads the source element, so this test sees the source
                ' type from before the load.
                If Source.SourceType = AudioMonitorSource.SourceTypeEnum.StationPlayout Then _
                    ReportedConnectionCaption = Value 'when a new Default Caption is set and the source is set to station playout, update the connection caption
                ' ConnectionCaption is also raised because its getter may return this value.
                NotifyPropertyChanged("DefaultCaption")
                NotifyPropertyChanged("ConnectionCaption")
            End If
        End Set
    End Property

    Private _ReportedConnectionCaption As String = ""
    ''' <summary>
    ''' Only code in this assembly can set it; SetXml overwrites it with DefaultCaption on every
    ''' load.
    ''' </summary>
    Public Property ReportedConnectionCaption As String
        Get
            Return _ReportedConnectionCaption
        End Get
        Friend Set(Value As String)
            ' Same null-first comparison as DefaultCaption; both caption names are raised so
            ' bindings to either one refresh.
            If _ReportedConnectionCaption Is Nothing OrElse Not _ReportedConnectionCaption.Equals(Value) Then
                _ReportedConnectionCaption = Value
                NotifyPropertyChanged("ReportedConnectionCaption")
                NotifyPropertyChanged("ConnectionCaption")
            End If
        End Set
    End Property

    Private _AlwaysShowDefaultCaption As Boolean = False
    Public Property AlwaysShowDefaultCaption() As Boolean
        Get
            Return _AlwaysShowDefaultCaption
        End Get
        Set(value As Boolean)
            ' ConnectionCaption is raised as well because this flag selects which caption it
            ' returns.
            If Not _AlwaysShowDefaultCaption.Equals(value) Then
                _AlwaysShowDefaultCaption = value
                NotifyPropertyChanged("AlwaysShowDefaultCaption")
                NotifyPropertyChanged("ConnectionCaption")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Chooses DefaultCaption when AlwaysShowDefaultCaption is set, otherwise the reported caption.
    ''' VB's Trim turns Nothing into "", so a Nothing, empty or blank caption such as "   " is shown
    ''' as "&lt;Unknown&gt;".
    ''' </summary>
    ReadOnly Property ConnectionCaption As String
        Get
            Dim caption As String
            If _AlwaysShowDefaultCaption Then
                caption = _DefaultCaption
            Else
                caption = _ReportedConnectionCaption
            End If
            If Trim(caption) = "" Then caption = "<Unknown>"
            Return caption
        End Get
    End Property


    Private _Source As New AudioMonitorSource()
    ''' <summary>
    ''' Read-only, so the same AudioMonitorSource instance lives for the whole object; SetXml
    ''' changes its members in place.
    ''' </summary>
    ReadOnly Property Source() As AudioMonitorSource
        Get
            Return _Source
        End Get
    End Property

    ''' <summary>
    ''' Unlike most properties here, this one neither clamps nor raises PropertyChanged, so bound
    ''' views are told of a change only through the catch-all notification at the end of SetXml.
    ''' </summary>
    Public Property LevelUpdateInterval() As TimeSpan
        Get
            Return _LevelUpdateInterval
        End Get
        Set(value As TimeSpan)
            _LevelUpdateInterval = value
        End Set
    End Property
    Private _LevelUpdateInterval As TimeSpan = TimeSpan.FromMilliseconds(100)

    ''' <summary>
    ''' Like LevelUpdateInterval, this has no range check and no change notification.
    ''' </summary>
    Public Property SilenceThreshold() As Double
        Get
            Return _SilenceThreshold
        End Get
        Set(value As Double)
            _SilenceThreshold = value
        End Set
    End Property
    Dim _SilenceThreshold As Double = 5


    Public Property SilenceLengthStart() As TimeSpan
        Get
            Return _SilenceLengthStart
        End Get
        Set(Value As TimeSpan)
            ' The value is passed through Max with one second before the comparison. Setting a
            ' shorter value while one second is already stored therefore raises no event.
            Value = Max(Value, TimeSpan.FromSeconds(1))
            If Not _SilenceLengthStart.Equals(Value) Then
                _SilenceLengthStart = Value
                NotifyPropertyChanged("SilenceLengthStart")
            End If
        End Set
    End Property
    Dim _SilenceLengthStart As TimeSpan = TimeSpan.FromSeconds(8)


    Public Property SilenceLengthEnd() As TimeSpan
        Get
            Return _SilenceLengthEnd
        End Get
        Set(Value As TimeSpan)
            ' Same one-second floor as SilenceLengthStart, applied before the equality test.
            Value = Max(Value, TimeSpan.FromSeconds(1))
            If Not _SilenceLengthEnd.Equals(Value) Then
                _SilenceLengthEnd = Value
                NotifyPropertyChanged("SilenceLengthEnd")
            End If
        End Set
    End Property
    Dim _SilenceLengthEnd As TimeSpan = TimeSpan.FromSeconds(2)


    Public Property MinimumDisplayLevel As Double
        Get
            Return _MinimumDisplayLevel
        End Get
        Set(Value As Double)
            ' Clamped to 0 to 95 before the equality test. This setter does not compare the value
            ' with MaximumDisplayLevel.
            Value = ToRange(Value, 0, 95)
            If Not _MinimumDisplayLevel.Equals(Value) Then
                _MinimumDisplayLevel = Value
                NotifyPropertyChanged("MinimumDisplayLevel")
            End If
        End Set
    End Property
    Dim _MinimumDisplayLevel As Double = 40

    Public Property MaximumDisplayLevel As Double
        Get
            Return _MaximumDisplayLevel
        End Get
        Set(Value As Double)
            ' Clamped to 5 to 100 before the equality test.
            Value = ToRange(Value, 5, 100)
            If Not _MaximumDisplayLevel.Equals(Value) Then
                _MaximumDisplayLevel = Value
                NotifyPropertyChanged("MaximumDisplayLevel")
            End If
        End Set
    End Property
    Dim _MaximumDisplayLevel As Double = 100


    Public Property WarningThreshold As Double
        Get
            Return _WarningThreshold
        End Get
        Set(Value As Double)
            ' Warning and danger thresholds are stored as given, with no clamping.
            If Not _WarningThreshold.Equals(Value) Then
                _WarningThreshold = Value
                NotifyPropertyChanged("WarningThreshold")
            End If
        End Set
    End Property
    Dim _WarningThreshold As Double = 45


    Public Property DangerThreshold As Double
        Get
            Return _DangerThreshold
        End Get
        Set(Value As Double)
            If Not _DangerThreshold.Equals(Value) Then
                _DangerThreshold = Value
                NotifyPropertyChanged("DangerThreshold")
            End If
        End Set
    End Property
    Dim _DangerThreshold As Double = 60


    Public Property UseShareTcpPort() As Boolean
        Get
            Return _UseShareTcpPort
        End Get
        Set(Value As Boolean)
            If Not _UseShareTcpPort.Equals(Value) Then
                _UseShareTcpPort = Value
                NotifyPropertyChanged("UseShareTcpPort")
            End If
        End Set
    End Property
    Private _UseShareTcpPort As Boolean = True

    ''' <summary>
    ''' A Short holds at most 32767, so larger port numbers cannot be stored here. The default of
    ''' 6991 fits.
    ''' </summary>
    Public Property ShareTcpPort() As Short
        Get
            Return _ShareTcpPort
        End Get
        Set(Value As Short)
            If Not _ShareTcpPort.Equals(Value) Then
                _ShareTcpPort = Value
                NotifyPropertyChanged("ShareTcpPort")
            End If
        End Set
    End Property
    Dim _ShareTcpPort As Short = 6991


    ''' <summary>
    ''' Plain holder for e-mail and logging settings. Its setters raise no PropertyChanged events,
    ''' and it has no XML methods of its own: the outer GetXml and SetXml handle it.
    ''' </summary>
    <Serializable, Xml.Serialization.XmlType(AnonymousType:=True, TypeName:="notification")>
    Public Class NotificationSettingsClass

        ''' <summary>
        ''' Server, sender and recipient objects are created up front, so the outer GetXml can call
        ''' their GetXml methods without null checks. MyriadLoggingUrl stays Nothing until it is
        ''' set.
        ''' </summary>
        Public Sub New()
            Me.EmailEnabled = False
            Me.EmailServer = New EmailServerDetails
            Me.EmailSender = New EmailAddress
            Me.EmailRecipients = New EmailAddresses
        End Sub

        Public Property EmailEnabled() As Boolean
            Get
                Return _EmailEnabled
            End Get
            Set(Value As Boolean)
                _EmailEnabled = Value
            End Set
        End Property
        Dim _EmailEnabled As Boolean

        Public Property EmailServer() As EmailServerDetails
            Get
                Return _EmailServer
            End Get
            Set(Value As EmailServerDetails)
                _EmailServer = Value
            End Set
        End Property
        Dim _EmailServer As EmailServerDetails

        Public Property EmailSender() As EmailAddress
            Get
                Return _EmailSender
            End Get
            Set(Value As EmailAddress)
                _EmailSender = Value
            End Set
        End Property
        Dim _EmailSender As EmailAddress

        Public Property EmailRecipients() As EmailAddresses
            Get
                Return _EmailRecipients
            End Get
            Set(Value As EmailAddresses)
                _EmailRecipients = Value
            End Set
        End Property
        Dim _EmailRecipients As EmailAddresses

        Public Property MyriadLoggingUrl() As String
            Get
                Return _MyriadLoggingUrl
            End Get
            Set(Value As String)
                _MyriadLoggingUrl = Value
            End Set
        End Property
        Dim _MyriadLoggingUrl As String

    End Class

    ''' <summary>
    ''' Created once with the settings object; SetXml updates its members rather than replacing it.
    ''' </summary>
    ReadOnly Property Notification As New NotificationSettingsClass


    ''' <summary>
    ''' One configurable program launch, with its own change notifications and XML element. Two
    ''' instances are used, one for silence start and one for silence end.
    ''' </summary>
    Public Class LaunchApplication
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        ''' <summary>
        ''' Goes through the property setters, so listeners get an event for each value that
        ''' actually changes.
        ''' </summary>
        Public Sub ResetParameters()
            IsEnabled = False
            LaunchPath = ""
            CommandLine = ""
        End Sub

        Public Property IsEnabled() As Boolean
            Get
                Return _IsEnabled
            End Get
            Set(Value As Boolean)
                If Not _IsEnabled.Equals(Value) Then
                    _IsEnabled = Value
                    NotifyPropertyChanged("IsEnabled")
                End If
            End Set
        End Property
        Dim _IsEnabled As Boolean

        Public Property LaunchPath As String
            Get
                Return _LaunchPath
            End Get
            Set(Value As String)
                ' Checks for Nothing first, because the field starts as Nothing and Equals is
                ' called on it.
                If _LaunchPath Is Nothing OrElse Not _LaunchPath.Equals(Value) Then
                    _LaunchPath = Value
                    NotifyPropertyChanged("LaunchPath")
                End If
            End Set
        End Property
        Dim _LaunchPath As String

        Public Property CommandLine() As String
            Get
                Return _CommandLine
            End Get
            Set(Value As String)
                If _CommandLine Is Nothing OrElse Not _CommandLine.Equals(Value) Then
                    _CommandLine = Value
                    NotifyPropertyChanged("CommandLine")
                End If
            End Set
        End Property
        Dim _CommandLine As String

        Public Function GetXml() As XElement
            Dim ns As XNamespace = XNamespace.Get("http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")
            ' The literal uses the imported ams prefix for the same namespace as ns, so the
            ' element names match what SetXml and the outer SetXml look up.
            Dim xElement As XElement =
                <ams:launchApplication>
                    <%= ToXElement(IsEnabled, ns + "enabled") %>
                    <%= ToXElementCData(LaunchPath, ns + "launchPath") %>
                    <%= ToXElementCData(CommandLine, ns + "commandLine") %>
                </ams:launchApplication>
            Return xElement
        End Function

        Public Function SetXml(xElement As XElement) As Boolean
            ' Nothing, or an element with no child nodes, leaves the current values untouched and
            ' returns False. The outer SetXml relies on this after calling ResetParameters.
            If xElement Is Nothing OrElse xElement.Nodes.Count = 0 Then Return False
            Dim ns As XNamespace = XNamespace.Get("http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")
            ' Missing children fall back to disabled and empty strings rather than to the current
            ' values.
            Me.IsEnabled = ReadXmlValue(Of Boolean)(xElement, ns + "enabled", False)
            Me.LaunchPath = ReadXmlValue(xElement, ns + "launchPath", "")
            Me.CommandLine = ReadXmlValue(xElement, ns + "commandLine", "")
            NotifyPropertyChanged(Nothing)
            Return True
        End Function

        'launch the application on a background task
        'no error dialogs are shown if "silent mode" is enabled
        Public Async Sub ExecuteAsync(silentMode As Boolean)
            ' The conditions are checked at call time. Async Sub means callers cannot await
            ' completion or observe failures; errors inside the task are handled only by the Catch
            ' below.
            If IsEnabled AndAlso Not String.IsNullOrEmpty(_LaunchPath) Then
                Await Task.Run(
                    Sub()
                        Try
                            ' The fields are read when the task runs, so a change made just before
                            ' is used. On .NET Framework this overload goes through the shell, so
                            ' a document path also opens. The returned process, Nothing when the
                            ' shell starts none, is disposed so that its handle is not held.
                            Process.Start(_LaunchPath, _CommandLine)?.Dispose()
                        Catch ex As Exception
                            ' The message includes both the path and the arguments. silentMode is
                            ' passed through to ReportError.
                            ReportError("launching '" & _LaunchPath & "' ('" & _CommandLine & "') ", ex, silentMode)
                        End Try
                    End Sub)
            End If
        End Sub


    End Class

    ''' <summary>
    ''' Independent instances, written under onSilenceStart and onSilenceEnd by GetXml.
    ''' </summary>
    ReadOnly Property ApplicationOnSilenceStart As New LaunchApplication
    ReadOnly Property ApplicationOnSilenceEnd As New LaunchApplication


    ''' <summary>
    ''' Auto-properties without change notification. Each is written as the getUrl element inside
    ''' its event section.
    ''' </summary>
    Public Property UrlOnSilenceStart() As String = ""

    Public Property UrlOnSilenceEnd() As String = ""

#Region "Conversion of Settings and XElement"
    ''' <summary>
    ''' When includeNotification is False, the embedded Nothing adds no content, so the notification
    ''' section is left out entirely. Display values are grouped under display and source values
    ''' under source, while the silence and sharing values sit directly under the root, matching
    ''' where SetXml looks for them.
    ''' </summary>
    Public Function GetXml(includeNotification As Boolean) As XElement
        Dim ns As XNamespace = XNamespace.Get("http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")
        Dim displayElement As XElement = ToXElementCData(Me.DefaultCaption, ns + "defaultCaption")
        ' The attribute is written only when true. On load, a missing attribute reads as false.
        If Me.AlwaysShowDefaultCaption Then displayElement.SetAttributeValue("alwaysShow", True)
        Dim notificationElement As XElement
        Dim sourceElement As XElement
        notificationElement =
            <ams:notification>
                <%= ToXElement(Me.Notification.EmailEnabled, ns + "emailEnabled") %>
                <ams:emailServer><%= Me.Notification.EmailServer.GetXml() %></ams:emailServer>
                <ams:emailSender><%= Me.Notification.EmailSender.GetXml() %></ams:emailSender>
                <ams:emailRecipients><%= Me.Notification.EmailRecipients.GetXml() %></ams:emailRecipients>
                <%= ToXElement(Me.Notification.MyriadLoggingUrl, ns + "myriadLoggingUrl") %>
            </ams:notification>
        sourceElement =
            <ams:source>
                <%= ToXElement(Me.Source.LineInDeviceId, ns + "lineInDeviceId") %>
                <%= ToXElement(Me.Source.RemoteTcpAddress, ns + "remoteTcpAddress") %>
                <%= ToXElement(Me.Source.RemoteTcpPort, ns + "remoteTcpPort") %>
                <%= ToXElement(Me.Source.ExternalMixerSourceReference, ns + "externalMixerSourceReference") %>
            </ams:source>
        ' The enum is written through its string form, which Enum.TryParse in SetXml reads back.
        sourceElement.SetAttributeValue("type", Me.Source.SourceType)
        Dim xelem As XElement =
            <ams:audioMonitorSettings>
                <ams:display>
                    <%= displayElement %>
                    <%= ToXElement(Me.MinimumDisplayLevel, ns + "minimumDisplayLevel") %>
                    <%= ToXElement(Me.MaximumDisplayLevel, ns + "maximumDisplayLevel") %>
                    <%= ToXElement(Me.WarningThreshold, ns + "warningThreshold") %>
                    <%= ToXElement(Me.DangerThreshold, ns + "dangerThreshold") %>
                </ams:display>
                <%= sourceElement %>
                <%= ToXElement(Me.LevelUpdateInterval, ns + "levelUpdateInterval") %>
                <%= ToXElement(Me.UseShareTcpPort, ns + "useShareTcpPort") %>
                <%= ToXElement(Me.ShareTcpPort, ns + "shareTcpPort") %>
                <%= ToXElement(Me.SilenceThreshold, ns + "silenceThreshold") %>
                <%= ToXElement(Me.SilenceLengthStart, ns + "silenceLengthStart") %>
                <%= ToXElement(Me.SilenceLengthEnd, ns + "silenceLengthEnd") %>
                <%= If(includeNotification, notificationElement, Nothing) %>
                <ams:events>
                    <ams:onSilenceStart>
                        <%= Me.ApplicationOnSilenceStart.GetXml() %>
                        <%= ToXElementCData(Me.UrlOnSilenceStart, ns + "getUrl") %>
                    </ams:onSilenceStart>
                    <ams:onSilenceEnd>
                        <%= Me.ApplicationOnSilenceEnd.GetXml() %>
                        <%= ToXElementCData(Me.UrlOnSilenceEnd, ns + "getUrl") %>
                    </ams:onSilenceEnd>
                </ams:events>
            </ams:audioMonitorSettings>
        Return xelem
    End Function
    Public Function SetXml(x As XElement) As Boolean
        ' Returns False without touching anything for Nothing or an element without child nodes.
        ' Otherwise it always returns True.
        If x Is Nothing OrElse x.Nodes.Count = 0 Then Return False
        ' A fresh instance supplies the built-in defaults used when an element is missing from the
        ' XML.
        Dim defaultSettings As New AudioMonitorSettings
        Dim ns As XNamespace = XNamespace.Get("http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")
        Dim sectionElement As XElement
        ' When the display section is absent, caption and level settings keep their current values
        ' rather than being reset to defaults.
        sectionElement = x.Elements(XName.Get("display", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
        If sectionElement IsNot Nothing Then
            Dim displayElement = sectionElement.Elements(XName.Get("defaultCaption", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
            If displayElement IsNot Nothing Then
                Dim alwaysShow As Boolean = Me.AlwaysShowDefaultCaption
                ' Boolean.TryParse sets its output to False when parsing fails, so a missing or
                ' unreadable alwaysShow attribute turns the option off even though the variable
                ' starts from the current value.
                Boolean.TryParse(displayElement.@alwaysShow, alwaysShow)
                Me.AlwaysShowDefaultCaption = alwaysShow
                ' The flag is set before the caption, so each raises its own ConnectionCaption
                ' notification.
                Me.DefaultCaption = displayElement.Value
            End If
            ' These go through the clamping setters, so a stored 120 for maximumDisplayLevel loads
            ' as 100.
            Me.MinimumDisplayLevel = ReadXmlValue(Of Double)(sectionElement, ns + "minimumDisplayLevel", defaultSettings.MinimumDisplayLevel)
            Me.MaximumDisplayLevel = ReadXmlValue(Of Double)(sectionElement, ns + "maximumDisplayLevel", defaultSettings.MaximumDisplayLevel)
            Me.WarningThreshold = ReadXmlValue(Of Double)(sectionElement, ns + "warningThreshold", defaultSettings.WarningThreshold)
            Me.DangerThreshold = ReadXmlValue(Of Double)(sectionElement, ns + "dangerThreshold", defaultSettings.DangerThreshold)
        End If
        'the connection button is set to the default caption - even if a connection caption is reported after this
        Me.ReportedConnectionCaption = Me.DefaultCaption
        Dim sourceElement = x.Elements(XName.Get("source", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
        If sourceElement IsNot Nothing Then
            ' The property is passed ByRef, so it is copied back even when parsing fails. A
            ' missing or unknown type attribute then leaves SourceType at the enum's zero value.
            [Enum].TryParse(sourceElement.@type, Source.SourceType)
            ' These fallbacks are fixed literals rather than values from defaultSettings.
            Me.Source.LineInDeviceId = ReadXmlValue(Of Integer)(sourceElement, ns + "lineInDeviceId", -1)
            Me.Source.RemoteTcpAddress = ReadXmlValue(sourceElement, ns + "remoteTcpAddress", "MyOtherPc")
            ' The port is read as text and converted with CInt, so a non-numeric value throws here
            ' instead of falling back.
            Me.Source.RemoteTcpPort = CInt(ReadXmlValue(sourceElement, ns + "remoteTcpPort", "6991"))
            Me.Source.ExternalMixerSourceReference = ReadXmlValue(sourceElement, ns + "externalMixerSourceReference", "")
        End If
        ' These root-level values are read on every load, with defaultSettings supplying any that
        ' are missing.
        Me.LevelUpdateInterval = ReadXmlValue(Of TimeSpan)(x, ns + "levelUpdateInterval", defaultSettings.LevelUpdateInterval)
        Me.UseShareTcpPort = ReadXmlValue(Of Boolean)(x, ns + "useShareTcpPort", defaultSettings.UseShareTcpPort)
        Me.ShareTcpPort = ReadXmlValue(Of Short)(x, ns + "shareTcpPort", defaultSettings.ShareTcpPort)
        Me.SilenceThreshold = ReadXmlValue(Of Double)(x, ns + "silenceThreshold", defaultSettings.SilenceThreshold)
        ' The one-second floor in the setters also applies to loaded values, so "00:00:00" loads
        ' as one second.
        Me.SilenceLengthStart = ReadXmlValue(Of TimeSpan)(x, ns + "silenceLengthStart", defaultSettings.SilenceLengthStart)
        Me.SilenceLengthEnd = ReadXmlValue(Of TimeSpan)(x, ns + "silenceLengthEnd", defaultSettings.SilenceLengthEnd)

        sectionElement = x.Elements(XName.Get("notification", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
        If sectionElement IsNot Nothing Then
            With Me.Notification
                .EmailEnabled = ReadXmlValue(Of Boolean)(sectionElement, ns + "emailEnabled", defaultSettings.Notification.EmailEnabled)
                Dim emailServerElement = sectionElement.Elements(XName.Get("emailServer", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
                If emailServerElement IsNot Nothing Then
                    ' Only the first child element inside emailServer is passed on; the same
                    ' pattern is used for the sender and recipients.
                    .EmailServer.SetXml(emailServerElement.Elements.FirstOrDefault)
                End If
                Dim emailSenderElement = sectionElement.Elements(XName.Get("emailSender", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
                If emailSenderElement IsNot Nothing Then
                    .EmailSender.SetXml(emailSenderElement.Elements.FirstOrDefault)
                End If
                Dim emailRecipientListElement = sectionElement.Elements(XName.Get("emailRecipients", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
                If emailRecipientListElement IsNot Nothing Then
                    .EmailRecipients.SetXml(emailRecipientListElement.Elements.FirstOrDefault)
                End If
                ' The default for this URL is Nothing, taken from the fresh instance.
                .MyriadLoggingUrl = ReadXmlValue(sectionElement, ns + "myriadLoggingUrl", defaultSettings.Notification.MyriadLoggingUrl)
            End With
        End If

        ' Event actions are cleared on every load, even when the XML has no events section, so
        ' loading XML without events removes any configured launch or URL.
        Me.ApplicationOnSilenceStart.ResetParameters()
        Me.ApplicationOnSilenceEnd.ResetParameters()
        Me.UrlOnSilenceStart = ""
        Me.UrlOnSilenceEnd = ""

        Dim eventsElement = x.Elements(XName.Get("events", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
        If eventsElement IsNot Nothing Then
            Dim startElement = eventsElement.Elements(XName.Get("onSilenceStart", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
            If startElement IsNot Nothing Then
                Dim startApp = startElement.Elements(XName.Get("launchApplication", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
                If startApp IsNot Nothing Then
                    Me.ApplicationOnSilenceStart.SetXml(startApp)
                Else
                    ' SetXml(Nothing) returns False without changing anything, so the values
                    ' cleared above remain.
                    Me.ApplicationOnSilenceStart.SetXml(Nothing)
                End If
                Dim startUrl = startElement.Elements(XName.Get("getUrl", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
                If startUrl IsNot Nothing Then
                    ' A missing getUrl leaves the URL as the empty string set above.
                    Me.UrlOnSilenceStart = startUrl.Value
                End If
            End If

            Dim endElement = eventsElement.Elements(XName.Get("onSilenceEnd", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
            If endElement IsNot Nothing Then
                Dim endApp = endElement.Elements(XName.Get("launchApplication", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
                If endApp IsNot Nothing Then
                    Me.ApplicationOnSilenceEnd.SetXml(endApp)
                Else
                    Me.ApplicationOnSilenceEnd.SetXml(Nothing)
                End If
                Dim endUrl = endElement.Elements(XName.Get("getUrl", "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings")).FirstOrDefault
                If endUrl IsNot Nothing Then
                    Me.UrlOnSilenceEnd = endUrl.Value
                End If
            End If
        End If

        ' One catch-all notification refreshes bindings for members that have no notifications of
        ' their own, such as LevelUpdateInterval, the URLs and the Notification values.
        NotifyPropertyChanged(Nothing)

        Return True
    End Function
    ''' <summary>
    ''' show the settings dialog
    ''' </summary>
    ''' <returns>the new settings if OK, Nothing if CANCEL</returns>
    Public Shared Function ShowSettings(parentElement As System.Windows.FrameworkElement, settingsXml As XElement, showNotifications As Boolean) As XElement
        ' The window receives the XML rather than a live settings object. The caller's settings
        ' change only if it applies the returned XML.
        EnterMethod2(DebugMode.Normal, "")
        Dim sw As New AudioMonitorSettingsWindow(settingsXml, showNotifications)
        With sw
            ' Ownership is set only when the parent is a Window; for any other element, the dialog
            ' is just positioned over it.
            If TypeOf parentElement Is Windows.Window Then .Owner = CType(parentElement, Windows.Window)
        End With
        CenterOverElement(sw, parentElement)
        If sw.ShowDialog = False Then
            ExitMethod2(DebugMode.Normal, "User cancelled settings dialog")
            Return Nothing
        End If
        ' The returned XML always includes the notification section, whatever showNotifications
        ' was.
        Return sw.Settings.GetXml(True)
    End Function

#End Region

End Class

End Namespace
