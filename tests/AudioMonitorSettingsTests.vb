Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5
Imports Xunit

Public Class AudioMonitorSettingsTests

    ''' <summary>
    ''' Namespace that every element of the settings XML is qualified with. The hand-written XML
    ''' below and the lookup of the events element must use it, or their element names would not
    ''' match.
    ''' </summary>
    Private Const Ns As String = "http://schemas.galdelio.com/audioMonitor/2016/audioMonitorSettings"

    ''' <summary>Settings with every value away from its default</summary>
    Private Shared Function ChangedSettings() As AudioMonitorSettings
        ' Every value here differs from its default. A round trip that drops a value, or loads it
        ' back as the default, then shows up as a difference in the XML comparison.
        Dim settings As New AudioMonitorSettings With {
            .DefaultCaption = "Studio 2", .AlwaysShowDefaultCaption = True,
            .MinimumDisplayLevel = 10, .MaximumDisplayLevel = 90, .WarningThreshold = 50, .DangerThreshold = 70,
            .LevelUpdateInterval = TimeSpan.FromMilliseconds(250), .UseShareTcpPort = False, .ShareTcpPort = 7001,
            .SilenceThreshold = 3.5, .SilenceLengthStart = TimeSpan.FromSeconds(12), .SilenceLengthEnd = TimeSpan.FromSeconds(4),
            .UrlOnSilenceStart = "http://localhost/start", .UrlOnSilenceEnd = "http://localhost/end"}
        ' Source, Notification and the two actions are existing objects changed in place, so these
        ' blocks set members on them rather than replacing them.
        With settings.Source
            .SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTcp
            .LineInDeviceId = 2
            .RemoteTcpAddress = "studio-pc"
            .RemoteTcpPort = 7002
            .ExternalMixerSourceReference = "desk 1"
        End With
        With settings.Notification
            .EmailEnabled = True
            .EmailServer.ServerAddress = "mail.example.com"
            .EmailServer.ServerPort = 587
            .EmailServer.UseSsl = True
            .EmailServer.RequireLogin = True
            .EmailServer.UserName = "monitor"
            .EmailServer.Password = "secret"
            .EmailSender = New EmailAddress("monitor@example.com")
            ' Two recipients, so the later counts of 2 show that the whole list is written and
            ' read back.
            .EmailRecipients.Add(New EmailAddress("one@example.com"))
            .EmailRecipients.Add(New EmailAddress("two@example.com"))
            .MyriadLoggingUrl = "http://localhost/log"
        End With
        ' The array holds both action objects, so one loop gives each the same enabled program and
        ' command line.
        For Each action In {settings.ApplicationOnSilenceStart, settings.ApplicationOnSilenceEnd}
            action.IsEnabled = True
            action.LaunchPath = "/bin/echo"
            action.CommandLine = "silence <now>"
        Next
        Return settings
    End Function

    <Fact>
    Public Sub EverySettingSurvivesARoundTrip()
        Dim original = ChangedSettings()
        Dim loaded As New AudioMonitorSettings
        ' SetXml reports success with True. Both sides use the same GetXml(True) form, so the text
        ' comparison below compares like with like.
        Assert.True(loaded.SetXml(original.GetXml(True)))

        ' Comparing the whole XML text covers every value at once. The typed checks after it make
        ' sure that loaded values, and not only their text, came back.
        Assert.Equal(original.GetXml(True).ToString, loaded.GetXml(True).ToString)
        Assert.Equal(AudioMonitorSource.SourceTypeEnum.RemoteTcp, loaded.Source.SourceType)
        Assert.Equal(TimeSpan.FromSeconds(12), loaded.SilenceLengthStart)
        Assert.Equal("secret", loaded.Notification.EmailServer.Password)
        Assert.Equal(2, loaded.Notification.EmailRecipients.GetMailAddressCollection.Count)
        Assert.Equal("silence <now>", loaded.ApplicationOnSilenceEnd.CommandLine)
    End Sub

    <Fact>
    Public Sub MissingElementsTakeTheDefaults()
        Dim settings = ChangedSettings()
        ' Only minimumDisplayLevel is present, and silenceThreshold cannot be parsed as a number.
        ' The asserts require every other value, and the unparsable one, to go back to its default
        ' instead of keeping what ChangedSettings set.
        settings.SetXml(XElement.Parse(
            $"<audioMonitorSettings xmlns='{Ns}'><display><minimumDisplayLevel>20</minimumDisplayLevel></display>" &
            "<silenceThreshold>not a number</silenceThreshold></audioMonitorSettings>"))

        ' A fresh instance supplies the defaults, so the test does not hard-code them.
        Dim defaults As New AudioMonitorSettings
        Assert.Equal(20, settings.MinimumDisplayLevel)
        Assert.Equal(defaults.MaximumDisplayLevel, settings.MaximumDisplayLevel)
        Assert.Equal(defaults.SilenceThreshold, settings.SilenceThreshold)
        Assert.Equal(defaults.SilenceLengthStart, settings.SilenceLengthStart)
        Assert.Equal(defaults.ShareTcpPort, settings.ShareTcpPort)
        Assert.Equal(defaults.UseShareTcpPort, settings.UseShareTcpPort)
    End Sub

    <Fact>
    Public Sub WithoutNotificationEmailIsKeptAndAbsentEventsAreReset()
        Dim withoutNotification = New AudioMonitorSettings().GetXml(False)
        ' Elements finds the direct children named events in the settings namespace, and Remove
        ' takes them out of the tree before it is loaded.
        withoutNotification.Elements(XName.Get("events", Ns)).Remove()
        Dim settings = ChangedSettings()
        ' Loading this XML must keep the email notification values from ChangedSettings. Because
        ' the events element is gone, both actions and the silence URLs go back to disabled and
        ' empty.
        settings.SetXml(withoutNotification)

        Assert.True(settings.Notification.EmailEnabled)
        Assert.Equal("mail.example.com", settings.Notification.EmailServer.ServerAddress)
        Assert.Equal("monitor@example.com", settings.Notification.EmailSender.GetMailAddress.Address)
        ' Still 2: loading neither clears the recipients nor adds them a second time.
        Assert.Equal(2, settings.Notification.EmailRecipients.Count)
        For Each action In {settings.ApplicationOnSilenceStart, settings.ApplicationOnSilenceEnd}
            Assert.False(action.IsEnabled)
            Assert.Equal("", action.LaunchPath)
        Next
        Assert.Equal("", settings.UrlOnSilenceStart)
    End Sub

    <Fact>
    Public Sub SettingsRules()
        ' The initializer sets the minimum first, so each value is limited on its own. 99 becomes
        ' 95 and 2 becomes 5.
        Dim settings As New AudioMonitorSettings With {
            .MinimumDisplayLevel = 99, .MaximumDisplayLevel = 2, .SilenceLengthStart = TimeSpan.FromSeconds(0.5), .SilenceLengthEnd = TimeSpan.Zero}
        Assert.Equal(95, settings.MinimumDisplayLevel)
        Assert.Equal(5, settings.MaximumDisplayLevel)
        ' With the other two bounds: the minimum stays within 0 to 95 and the maximum within 5 to
        ' 100, so -3 becomes 0 and 120 becomes 100.
        settings.MinimumDisplayLevel = -3
        settings.MaximumDisplayLevel = 120
        Assert.Equal(0, settings.MinimumDisplayLevel)
        Assert.Equal(100, settings.MaximumDisplayLevel)
        ' Silence lengths below one second are raised to one second, for 0.5 s and for zero alike.
        Assert.Equal(TimeSpan.FromSeconds(1), settings.SilenceLengthStart)
        Assert.Equal(TimeSpan.FromSeconds(1), settings.SilenceLengthEnd)
    End Sub

    <Fact>
    Public Sub ConnectionCaptionRules()
        Dim settings As New AudioMonitorSettings With {.DefaultCaption = "Studio 2"}
        ' Without AlwaysShowDefaultCaption, and before any caption is reported, the caption is
        ' "<Unknown>".
        Assert.Equal("<Unknown>", settings.ConnectionCaption)
        settings.AlwaysShowDefaultCaption = True
        Assert.Equal("Studio 2", settings.ConnectionCaption)
        ' A caption of only spaces counts as no caption and also gives "<Unknown>".
        settings.DefaultCaption = "  "
        Assert.Equal("<Unknown>", settings.ConnectionCaption)

        ' Loading reports the default caption until the source reports its own
        settings.SetXml(New AudioMonitorSettings With {.DefaultCaption = "Studio 3"}.GetXml(False))
        ' The loaded XML turns AlwaysShowDefaultCaption off, yet its default caption becomes the
        ' reported caption straight away.
        Assert.False(settings.AlwaysShowDefaultCaption)
        Assert.Equal("Studio 3", settings.ConnectionCaption)

        ' Only a station-playout source reports a new default caption at once
        settings.DefaultCaption = "Studio 4"
        ' With the source loaded from default XML, a later change of DefaultCaption is not
        ' reported; the caption stays "Studio 3".
        Assert.Equal("Studio 3", settings.ConnectionCaption)
        settings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.StationPlayout
        ' Once the source is StationPlayout, the new default caption is reported as soon as it is
        ' set.
        settings.DefaultCaption = "Studio 5"
        Assert.Equal("Studio 5", settings.ReportedConnectionCaption)
    End Sub

End Class
