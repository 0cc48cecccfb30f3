Imports System.ComponentModel
Imports GaldeLio.Common5
Imports GaldeLio.Multimedia5
Imports NAudio.Wave

Namespace AudioMonitorCore5


''' <summary>
''' Base class for audio monitors
''' </summary>
''' <history>
''' 17-11-21  Created
''' </history>
Public MustInherit Class AudioMonitorBase
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"

    ''' <summary>
    ''' Implementation of INotifyPropertyChanged
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Send property changed event
    ''' </summary>
    ''' <param name="propName"></param>
    ''' <remarks></remarks>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

#End Region

#Region "Metrics (System Usage Tracking) and Logging (AppCenter)"

    ''' <summary>Object to monitor app usage and send to Microsoft App Center</summary>
    Private WithEvents _MetricsWatcher As New Metrics.ObjectWatcher(Me)

    ''' <summary>Handle the Timer event to record periodic metrics</summary>
    Private Sub _MetricsWatcher_Timer(sender As Metrics.ObjectWatcher, e As Metrics.ObjectWatcher.TimerElapsedEventArgs) Handles _MetricsWatcher.Timer
        'Send metrics
        Dim props As New Dictionary(Of String, String) From {
           {"reason", "periodic"}
        }
        SendMetricsStatistics(props)
    End Sub

    ''' <summary>
    ''' Send the AudioMonitor.Statistics event with current stream statistics
    ''' </summary>
    Private Sub SendMetricsStatistics(props As Dictionary(Of String, String))

        'Get the AudioMonitorSettings (for the app or preset stream)
        Dim ams As AudioMonitorSettings = Me.Settings

        'Add dynamic properties
        props("source.Type") = ams.Source.SourceType.ToString
        props("network.UseShareTcpPort") = ams.UseShareTcpPort.ToString
        props("notification.EmailEnabled") = ams.Notification.EmailEnabled
        ' VB string comparison treats Nothing as "", so an unset URL gives False here.
        props("notification.hasMyriadLoggingUrl") = (ams.Notification.MyriadLoggingUrl > "")
        props("url.OnSilenceStart") = (ams.UrlOnSilenceStart > "")
        props("url.OnSilenceEnd") = (ams.UrlOnSilenceEnd > "")
        props("silence.Threshold") = ams.SilenceThreshold
        ' Durations are sent in milliseconds, so 5 seconds becomes "5000".
        props("silence.LengthStart") = ams.SilenceLengthStart.TotalMilliseconds
        props("silence.LengthEnd") = ams.SilenceLengthEnd.TotalMilliseconds

        ' The output device count is reported only for line-in monitors.
        If TypeOf Me Is AudioMonitorLineIn Then
            props("system.WaveOutDeviceCount") = WaveOut.DeviceCount
        End If
        ams = Nothing

        'Track event
        _MetricsWatcher.TrackEvent("AudioMonitor.Statistics", props, Nothing)

    End Sub

#End Region

    ''' <summary>Create the monitor and start the metrics timer</summary>
    Protected Sub New()
        ' Periodic statistics are scheduled from construction on, before Startup runs.
        _MetricsWatcher.TimerEnabled = True
    End Sub

#Region "Settings"

    ''' <summary>Audio Monitor settings</summary>
    Private _Settings As AudioMonitorSettings

    ''' <summary>Audio Monitor settings</summary>
    Public Property Settings As AudioMonitorSettings
        Get
            Return _Settings
        End Get
        Set(value As AudioMonitorSettings)
            ' The first assignment always notifies, because there is no previous value to compare
            ' with.
            If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                _Settings = value
                NotifyPropertyChanged("Settings")
            End If
        End Set
    End Property

#End Region

#Region "Levels"

    ''' <summary>Event fires when the levels change</summary>
    Event LevelsChanged(sender As AudioMonitorBase, e As LevelsChangedEventArgs)

    ''' <summary>Event arguments for LevelsChanged event</summary>
    Class LevelsChangedEventArgs
        Inherits EventArgs
        ''' <summary>New peak levels</summary>
        Public Levels As LevelsStructure
        Friend Sub New(levels As LevelsStructure)
            Me.Levels = levels
        End Sub
    End Class

    ''' <summary>Peak levels</summary>
    Private _Levels As LevelsStructure

    ''' <summary>Peak levels</summary>
    Public Property Levels As LevelsStructure
        Get
            Return _Levels
        End Get
        Set(value As LevelsStructure)
            If Not _Levels.Equals(value) Then
                _Levels = value
                NotifyPropertyChanged("Levels")
            End If
        End Set
    End Property

    ''' <summary>Set new levels and fire LevelsChanged event</summary>
    Protected Async Sub SetNewLevels(newLevels As LevelsStructure)

        'Set levels
        newLevels.LeftLevel = ToRange(newLevels.LeftLevel, 0, 100)
        newLevels.RightLevel = ToRange(newLevels.RightLevel, 0, 100)
        Me.Levels = newLevels

        'raise event
        RaiseEvent LevelsChanged(Me, New LevelsChangedEventArgs(newLevels))

        'Check silence
        Dim ams = Me.Settings
        ' Silence needs both channels strictly below the threshold. Sound on either channel counts
        ' as active.
        If newLevels.LeftLevel < ams.SilenceThreshold And newLevels.RightLevel < ams.SilenceThreshold Then
            'Silent
            'Set end time to min
            _LastSilenceEndedUtc = Date.MinValue
            'Set start time when silence starts
            If _SilenceStartUtc = Date.MinValue Then _SilenceStartUtc = Date.UtcNow
            ' IsSilent turns on only once the quiet has lasted strictly longer than
            ' SilenceLengthStart. With 5 s and quiet from 10:00:00, it flips on the first update
            ' after 10:00:05.
            If Date.UtcNow - _SilenceStartUtc > ams.SilenceLengthStart Then
                Me.IsSilent = True
            End If
        Else
            'Active
            'Set last active time when active starts
            If _LastSilenceEndedUtc = Date.MinValue Then _LastSilenceEndedUtc = Date.UtcNow
            'Set silence start to min if still set (don't reset if not set or longer than threshold)
            If _SilenceStartUtc > Date.MinValue Then
                ' Once silent, the flag clears only after sound has lasted longer than
                ' SilenceLengthEnd. With a 3 s end length and sound from 10:00:00, IsSilent turns
                ' off on the first update after 10:00:03.
                If Me.IsSilent Then
                    If Date.UtcNow - _LastSilenceEndedUtc > ams.SilenceLengthEnd Then
                        _SilenceStartUtc = Date.MinValue
                        Me.IsSilent = False
                    End If
                Else
                    ' A quiet spell that has not yet raised IsSilent is dropped here, so the next
                    ' quiet spell times SilenceLengthStart from its own start.
                    _SilenceStartUtc = Date.MinValue
                End If
            End If
        End If

        'Send levels to any remote listeners
        If ams.UseShareTcpPort AndAlso _TcpListenerHost IsNot Nothing AndAlso _TcpListenerHost.Status = TCPListenerHost.StatusEnum.Started Then
            ' Remote clients receive "L=left,right" using the log levels rounded to whole numbers.
            ' Nothing is sent unless the listener reports Started.
            Await _TcpListenerHost.SendMessageToAll($"L={Math.Round(newLevels.LeftLevelLog, 0)},{Math.Round(newLevels.RightLevelLog)}")
        End If
        ams = Nothing

    End Sub

#End Region

#Region "Silence"

    ''' <summary>Date and time that silence starts</summary>
    Private _SilenceStartUtc As Date = Date.MinValue

    ''' <summary>Date and time that last silence ends (raise event)</summary>
    Private _LastSilenceEndedUtc As Date = Date.MinValue

    Private _TcpListenerHost As TCPListenerHost

    ''' <summary>Update the WelcomeMessage on the TCP Listener</summary>
    Protected Sub UpdateListenerHostWelcomeMessage()
        'Sets the TCP Listener welcome message with the current connection properties
        If _Settings IsNot Nothing AndAlso _TcpListenerHost IsNot Nothing Then
            'Include MONITORNAME key in notification on connect
            _TcpListenerHost.WelcomeMessage = "MONITORNAME=" & _Settings.ConnectionCaption
        End If
    End Sub

    ''' <summary>Event arguments for IsSilentChanged event</summary>
    Class SilentChangedEventArgs
        Inherits EventArgs
        ''' <summary>Silent</summary>
        Public IsSilent As Boolean
    End Class

    ''' <summary>Fires when the IsSilent property changes</summary>
    Event IsSilentChanged(sender As AudioMonitorBase, e As SilentChangedEventArgs)

    ''' <summary>Backing var for IsSilent</summary>
    Private _IsSilent As Boolean

    ''' <summary>Audio is Silent</summary>
    Public Property IsSilent As Boolean
        Get
            Return _IsSilent
        End Get
        Set(value As Boolean)
            If Not _IsSilent.Equals(value) Then
                _IsSilent = value
                RaiseEvent IsSilentChanged(Me, New SilentChangedEventArgs With {.IsSilent = value})
                NotifyPropertyChanged("IsSilent")
                ' The timestamp is set before the task starts, so the e-mail's date placeholders
                ' see it. Handlers of IsSilentChanged, raised above, still see the previous value.
                If _IsSilent Then
                    LastSilenceStartUtc = Date.UtcNow
                    ' E-mail and metrics run on the thread pool, so a slow SMTP server does not
                    ' hold up level processing.
                    Task.Run(Sub()
                                 SendSilenceEmail(SilenceEmailTypeEnum.SilenceStart)
                                 _MetricsWatcher.TrackEvent("SilenceDetected")
                                 _MetricsWatcher.AppCenterTrackEvent("SilenceDetected")
                             End Sub)
                Else
                    LastSilenceEndUtc = Date.UtcNow
                    Task.Run(Sub()
                                 SendSilenceEmail(SilenceEmailTypeEnum.SilenceEnd)
                                 _MetricsWatcher.TrackEvent("SilenceEnded")
                                 _MetricsWatcher.AppCenterTrackEvent("SilenceEnded")
                             End Sub)
                End If
            End If
        End Set
    End Property

    ''' <summary>Date and time that silence starts</summary>
    Private _LastSilenceStartUtc As Date
    ''' <summary>Last silence started at - UTC</summary>
    Public Property LastSilenceStartUtc As DateTime
        Get
            Return _LastSilenceStartUtc
        End Get
        Set(value As DateTime)
            If Not _LastSilenceStartUtc.Equals(value) Then
                _LastSilenceStartUtc = value
                NotifyPropertyChanged("LastSilenceStartUtc")
            End If
        End Set
    End Property

    ''' <summary>Date and time that silence ends</summary>
    Private _LastSilenceEndUtc As Date
    ''' <summary>Last silence ended at - UTC</summary>
    Public Property LastSilenceEndUtc As DateTime
        Get
            Return _LastSilenceEndUtc
        End Get
        Set(value As DateTime)
            If Not _LastSilenceEndUtc.Equals(value) Then
                _LastSilenceEndUtc = value
                NotifyPropertyChanged("LastSilenceEndUtc")
            End If
        End Set
    End Property

    ''' <summary>Types of silence messages</summary>
    Public Enum SilenceEmailTypeEnum
        ''' <summary>Silence start</summary>
        SilenceStart
        ''' <summary>Silence end</summary>
        SilenceEnd
    End Enum

    ''' <summary>Send a silence start or end notification</summary>
    ''' <param name="emailType">Type of email</param>
    Public Sub SendSilenceEmail(emailType As SilenceEmailTypeEnum)

        'Check on notify enabled
        If Not Me.Settings.Notification.EmailEnabled Then
            Exit Sub 'Notification not enabled
        End If

        'Read XML
        Dim elTemplate As XElement = Nothing
        Try
            'Read the resource stream
            Using eStream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(Me.GetType, "EmailTemplates.xml")
                ' With no template resource, no e-mail is sent and nothing is reported.
                If eStream Is Nothing Then Exit Sub

                'Read the XML resource file
                Dim xDoc = XDocument.Load(eStream)
                If xDoc IsNot Nothing Then

                    'Get nodes matching the type passed in
                    Dim elNodes = From el In xDoc.Root.Descendants(XName.Get("template", ""))
                                  Where (el.@type = emailType.ToString)
                                  Select el

                    'There should only be 0 or 1 nodes for each type
                    elTemplate = elNodes.FirstOrDefault

                End If
            End Using
        Catch ex As Exception
            'Issue with resource
            Exit Sub
        End Try

        'Send email
        Using smtp As New Net.Mail.SmtpClient
            With Me.Settings.Notification.EmailServer
                smtp.Host = .ServerAddress
                smtp.Port = .ServerPort
                smtp.EnableSsl = .UseSsl
                If .RequireLogin Then
                    smtp.Credentials = .GetCredentials
                End If
            End With

            Try
                'Create and configure the message
                Dim msg As New Net.Mail.MailMessage
                With msg
                    'Sender
                    .From = Me.Settings.Notification.EmailSender.GetMailAddress
                    'Recipients
                    For Each email In Me.Settings.Notification.EmailRecipients.GetMailAddressCollection
                        msg.To.Add(email)
                    Next

                    'Subject and Body
                    For fieldType = 1 To 2
                        Dim f As String = ""
                        'The message is going into either the subject or body
                        If fieldType = 1 Then
                            f = elTemplate.<subject>.Value
                        Else
                            f = elTemplate.<body>.Value
                        End If
                        'Replace special keywords and scripts
                        f = Replace(f, "&lt;", "<")
                        f = Replace(f, "&gt;", ">")
                        ' CompareMethod.Text makes the placeholder match case-insensitive.
                        f = Replace(f, "<AUDIOMONITOR_MONITORNAME>", Me.Settings.ConnectionCaption, Compare:=CompareMethod.Text)
                        f = Replace(f, "<AUDIOMONITOR_APPTITLE>", ___BRGeneral.GetApplicationTitle, Compare:=CompareMethod.Text)
                        f = Replace(f, "<AUDIOMONITOR_APPVERSION>", ___BRGeneral.GetApplicationVersionString, Compare:=CompareMethod.Text)
                        ' The current time is local. The silence times below are stored in UTC and
                        ' converted to local before formatting with "G".
                        f = Replace(f, "<AUDIOMONITOR_DATETIME>", Format(Now, "General Date"), Compare:=CompareMethod.Text)
                        f = Replace(f, "<AUDIOMONITOR_SILENCESTARTDATETIME>", LastSilenceStartUtc.ToLocalTime.ToString("G"), Compare:=CompareMethod.Text)
                        f = Replace(f, "<AUDIOMONITOR_SILENCEENDDATETIME>", LastSilenceEndUtc.ToLocalTime.ToString("G"), Compare:=CompareMethod.Text)
                        ' The value is end minus start, passed to TrimmedTime. A silence from
                        ' 10:00:00 to 10:02:30 gives a 2 min 30 s span.
                        f = Replace(f, "<AUDIOMONITOR_SILENCEDURATION>", TrimmedTime(LastSilenceEndUtc - LastSilenceStartUtc, TrimTimeParts.LHoursMinsSecs), Compare:=CompareMethod.Text)
                        f = Replace(f, "<AUDIOMONITOR_COMPUTERNAME>", My.Computer.Name, Compare:=CompareMethod.Text)
                        If fieldType = 1 Then
                            .Subject = f
                        Else
                            .Body = f
                        End If
                    Next
                    ' Templates are sent as HTML, so the subject and body text are not escaped.
                    .IsBodyHtml = True

                    'Send message
                    Try
                        smtp.Send(msg)

                    Catch ex As Exception
                        ' Send failures are reported separately from failures while building the
                        ' message.
                        ___BRDebug.ReportError("Failed to send silence Email", ex, True)
                    End Try
                End With

            Catch ex As Exception
                ___BRDebug.ReportError("Failed to prepare silence Email", ex, True)
            End Try

        End Using

    End Sub

#End Region

    ''' <summary>Startup audio processing</summary>
    Public Function Startup() As Boolean
        ' Without settings, no listener is started, no metrics are sent and the source is not
        ' started.
        If _Settings Is Nothing Then Return False

        'Set up TCP Port Listener?
        With _Settings
            If .UseShareTcpPort Then
                'Set up the listener
                If _TcpListenerHost Is Nothing Then
                    _TcpListenerHost = New TCPListenerHost
                    'Do not time out the client connection
                    _TcpListenerHost.ConnectionTimeout = TimeSpan.FromMilliseconds(-1)
                    ' The welcome message is set only when the listener is created. A later
                    ' caption change needs UpdateListenerHostWelcomeMessage to be called.
                    UpdateListenerHostWelcomeMessage()
                End If
                'Shut down if already open
                If _TcpListenerHost.Status <> TCPListenerHost.StatusEnum.Closed Then _TcpListenerHost.Shutdown()
                _TcpListenerHost.ListenPort = .ShareTcpPort
                _TcpListenerHost.Startup()
            End If
        End With

        'Observe and track common events with Metrics and AppCenter
        Dim props As New Dictionary(Of String, String) From {
            {"reason", "firstRun"}
        }
        ' Startup statistics are sent before the source starts, so they are recorded even if
        ' DoStartupWork fails.
        SendMetricsStatistics(props)

        Return DoStartupWork()
    End Function

    ''' <summary>Startup audio processing asynchronously</summary>
    Public Async Function StartupAsync() As Task(Of Boolean)
        If _Settings Is Nothing Then Return False

        'Set up TCP Port Listener?
        With _Settings
            If .UseShareTcpPort Then
                'Set up the listener
                If _TcpListenerHost Is Nothing Then
                    _TcpListenerHost = New TCPListenerHost
                    'Do not time out the client connection
                    _TcpListenerHost.ConnectionTimeout = TimeSpan.FromMilliseconds(-1)
                    UpdateListenerHostWelcomeMessage()
                End If
                'Shut down if already open
                If _TcpListenerHost.Status <> TCPListenerHost.StatusEnum.Closed Then _TcpListenerHost.Shutdown()
                _TcpListenerHost.ListenPort = .ShareTcpPort
                _TcpListenerHost.Startup()
            End If
        End With

        'Observe and track common events with Metrics and AppCenter
        Dim props As New Dictionary(Of String, String) From {
            {"reason", "firstRun"}
        }
        ' Startup statistics are sent before DoStartupWorkAsync, so they are recorded even if it
        ' fails.
        SendMetricsStatistics(props)

        Return Await DoStartupWorkAsync()
    End Function

    ''' <summary>Invoked to initialise the audio source</summary>
    Protected MustOverride Function DoStartupWork() As Boolean
    ''' <summary>Invoked to initialise the audio source</summary>
    Protected MustOverride Function DoStartupWorkAsync() As Task(Of Boolean)

    ''' <summary>Shutdown audio processing</summary>
    Public Function Shutdown() As Boolean
        If _TcpListenerHost IsNot Nothing Then
            If _TcpListenerHost.Status <> TCPListenerHost.StatusEnum.Closed Then
                _TcpListenerHost.Shutdown()
            End If
            ' Dropping the listener makes the next Startup build a new one and set the welcome
            ' message again.
            _TcpListenerHost = Nothing
        End If
        Return DoShutdownWork()
    End Function

    ''' <summary>Shutdown audio processing asynchronously</summary>
    Public Async Function ShutdownAsync() As Task(Of Boolean)
        If _TcpListenerHost IsNot Nothing Then
            If _TcpListenerHost.Status <> TCPListenerHost.StatusEnum.Closed Then
                _TcpListenerHost.Shutdown()
            End If
            ' Dropping the listener makes the next startup build a new one and set the welcome
            ' message again.
            _TcpListenerHost = Nothing
        End If
        Return Await DoShutdownWorkAsync()
    End Function


    ''' <summary>Invoked to shutdown the audio source</summary>
    Protected MustOverride Function DoShutdownWork() As Boolean
    ''' <summary>Invoked to shutdown the audio source</summary>
    Protected MustOverride Function DoShutdownWorkAsync() As Task(Of Boolean)

End Class

End Namespace
