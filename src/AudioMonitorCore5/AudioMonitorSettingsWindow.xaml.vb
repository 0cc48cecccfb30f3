' Backs a WPF settings dialog for an audio monitor. The constructor parses XML into an
' AudioMonitorSettings object, and the Settings setter copies the parts it fills in by hand into
' controls: the source option buttons, the sender and recipient addresses, and the SMTP password.
' On OK those control values are copied back into the same Settings object, the level and email
' options are checked, and DialogResult is set only after the checks pass. The input device list
' is built once from NAudio and then cached.
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Windows
Imports System.Xml.Linq
Imports GaldeLio.Common5
Imports GaldeLio.Common5.Email

Namespace AudioMonitorCore5
Friend Class AudioMonitorSettingsWindow
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Pairs an NAudio wave-in device number with its product name for the device list.
  ''' </summary>
  Public Class InputDevice
    Public Property DeviceId As Integer
    Public Property DeviceName As String
  End Class

  'Implementation of INotifyPropertyChanged interface
  Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  ''' <summary>
  ''' Is told of each OK and Cancel click, and is created with this window as its argument.
  ''' </summary>
  Private ReadOnly _WindowWatcher As New Metrics.WindowWatcher(Me)

  Private _Settings As AudioMonitorSettings
  ''' <summary>
  ''' Setting a different object raises PropertyChanged and pushes its source type, sender,
  ''' recipients and SMTP password into controls. When the current value is Nothing, any assignment
  ''' is taken, even Nothing.
  ''' </summary>
  Public Property Settings As AudioMonitorSettings
    Get
      Return _Settings
    End Get
    Set(ByVal value As AudioMonitorSettings)
      If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
        _Settings = value
        NotifyPropertyChanged(NameOf(Settings))

        'Tell GUI to select or deselect items in the controls 
        '(this is done this way because controls can be grits groups or sets or simple lists)
        If _Settings IsNot Nothing Then
          ' Only LineIn and RemoteTcp have option buttons, so for the other source types both
          ' buttons end up unchecked.
          LineInOption.IsChecked = (_Settings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.LineIn)
          RemoteTcpOption.IsChecked = (_Settings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTcp)
          ' Any exception while reading the sender address is swallowed, and the text box keeps
          ' its previous text.
          Try
            If _Settings.Notification.EmailSender.GetMailAddress IsNot Nothing Then SenderEmailAddressTextBox.Text = _Settings.Notification.EmailSender.GetMailAddress.ToString
          Catch ex As Exception

          End Try
          ' With no recipients the text box is left as it was rather than cleared.
          If _Settings.Notification.EmailRecipients.Count > 0 Then
            Dim temp As String = ""
            For Each recipient As EmailAddress In _Settings.Notification.EmailRecipients
              Try
                Dim mailAddr As MailAddress = recipient.GetMailAddress
                ' The comma goes before every address except the first, so two recipients A and B
                ' give "A,B". Recipients whose conversion throws or returns Nothing are skipped.
                If mailAddr IsNot Nothing Then temp = temp & If(temp > "", ",", "") & mailAddr.ToString
              Catch ex As Exception
                'ignore

              End Try
            Next
            EmailRecipientsTextBox.Text = temp
          End If
          ' PasswordBox.Password is not a dependency property in WPF, so it is set here rather
          ' than through binding.
          SmtpPasswordTextBox.Password = Settings.Notification.EmailServer.Password
        End If

      End If
    End Set
  End Property

  Private _ShowNotifications As Boolean
  Public Property ShowNotifications As Boolean
    Get
      Return _ShowNotifications
    End Get
    Set(ByVal value As Boolean)
      If Not _ShowNotifications.Equals(value) Then
        _ShowNotifications = value
        NotifyPropertyChanged(NameOf(ShowNotifications))
      End If
    End Set
  End Property

  'AVAILABLE INPUT DEVICES
  Private _AvailableInputDevices As List(Of InputDevice)
  ''' <summary>
  ''' The list is built on first read and cached, so devices attached later are not listed until a
  ''' new window is created. Real devices are sorted by product name, and device -1 is put first.
  ''' </summary>
  Public ReadOnly Property AvailableInputDevices As List(Of InputDevice)
    Get
      If _AvailableInputDevices Is Nothing Then
        Dim devices As New List(Of InputDevice)

        For i As Integer = 0 To NAudio.Wave.WaveIn.DeviceCount - 1
          Dim name As String = NAudio.Wave.WaveIn.GetCapabilities(i).ProductName
          devices.Add(New InputDevice() With {.DeviceId = i, .DeviceName = name})
        Next
        devices = devices.OrderBy(Function(x) x.DeviceName).ToList
        ' -1 is the wave mapper in the Windows wave API, and this call supplies the name for the
        ' default input entry.
        Dim defaultDeviceName As String = NAudio.Wave.WaveIn.GetCapabilities(-1).ProductName
        devices.Insert(0, New InputDevice() With {.DeviceId = -1, .DeviceName = defaultDeviceName})
        _AvailableInputDevices = devices
      End If
      Return _AvailableInputDevices
    End Get
  End Property

  ''' <summary>
  ''' This constructor is private, so callers must use the XML constructor. That constructor chains
  ''' here so the XAML is loaded before the Settings setter touches any control.
  ''' </summary>
  Private Sub New()
    InitializeComponent()
  End Sub

  Public Sub New(ByVal settingsX As XElement, showNotifications As Boolean)
    Me.New()

    ' With no XML, Settings stays Nothing and ShowNotifications stays False, so OK skips every
    ' check and just closes with True.
    If settingsX IsNot Nothing Then
      Dim newSettings As New AudioMonitorSettings
      newSettings.SetXml(settingsX)
      Me.Settings = newSettings
      Me.ShowNotifications = showNotifications
    End If
  End Sub

  ''' <summary>
  ''' Each check that fails shows a message and returns without setting DialogResult, so the window
  ''' stays open. The watcher has already been told of the click either way, and any values copied
  ''' into Settings before the failure stay in it.
  ''' </summary>
  Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
    _WindowWatcher.UserClickedOk()

    'before accepting the dialog, check the settings are good

    'VU bars
    If Me.Settings IsNot Nothing Then
      With Me.Settings 'to simplify the references and error checking
        ' The radio choices are copied back before the checks run. If neither button is checked,
        ' the old source type is kept.
        If LineInOption.IsChecked Then .Source.SourceType = AudioMonitorSource.SourceTypeEnum.LineIn
        If RemoteTcpOption.IsChecked Then .Source.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTcp
        ' Equal values are rejected too: from 60 to 60 fails, while from 10 to 60 passes.
        If .MinimumDisplayLevel >= .MaximumDisplayLevel Then
          MessageBox.Show("Your VU bars display 'from' percentage must be less than the 'to' percentage!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
          Exit Sub
        End If
        ' Unlike the display range, equal warning and danger values are allowed.
        If .WarningThreshold > .DangerThreshold Then
          MessageBox.Show("Your 'Warning' percentage must be below the 'Danger' percentage!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
          Exit Sub
        End If


        'Notifications 
        If Me.ShowNotifications Then
          With .Notification 'to simplify references and error checking

            'sender address
            If .EmailEnabled AndAlso SenderEmailAddressTextBox.Text = "" Then
              MessageBox.Show("You need to enter the email address to send email notifications from ", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
              Exit Sub
            End If
            ' When email is disabled, an unparsable sender is ignored and the previous EmailSender
            ' is kept.
            Try
              .EmailSender = New EmailAddress(SenderEmailAddressTextBox.Text)
            Catch sender_ex As Exception
              If .EmailEnabled Then
                ReportError($"converting '{SenderEmailAddressTextBox.Text}' into an email address for the sender of notification emails", sender_ex, False)
                Exit Sub
              End If
            End Try

            'extract the recipients from the text area
            .EmailRecipients.Clear()
            If EmailRecipientsTextBox.Text > "" Then
              Try
                ' Entries are split on commas without trimming, so "A, B" passes " B" with its
                ' leading space, and a trailing comma adds an empty entry. The first entry that
                ' fails stops the save, with the entries before it already added.
                Dim recipientsL As List(Of String) = EmailRecipientsTextBox.Text.Split(",").ToList
                For Each r As String In recipientsL
                  Try
                    .EmailRecipients.Add(New EmailAddress(r))
                  Catch ex As Exception
                    ReportError($"converting '{r}' into an email address for silence notifications", ex, False)
                    Exit Sub
                  End Try
                Next
              Catch ex As Exception
                ReportError("determining the list of recipients for silence emails", ex, False)
                Exit Sub
              End Try
            End If

            'Smtp mail server to deliver the emails
            If .EmailEnabled Then
              ' The server address, and the user name when login is required, are only demanded
              ' while email is enabled.
              If String.IsNullOrEmpty(.EmailServer.ServerAddress) Then
                MessageBox.Show("You need to enter the name or IP address of your SMTP mail server", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
              End If
              If .EmailServer.RequireLogin AndAlso String.IsNullOrEmpty(.EmailServer.UserName) Then
                MessageBox.Show("You need to enter the username to use with the SMTP mail server", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Exit Sub
              End If
            End If

            ' The password is copied whenever notifications are shown, even when email is
            ' disabled.
            .EmailServer.Password = SmtpPasswordTextBox.Password

          End With
        End If

      End With
    End If

    ' Setting DialogResult closes a window opened with ShowDialog and returns True to the caller.
    Me.DialogResult = True
  End Sub

  ''' <summary>
  ''' Only notifies the watcher; DialogResult is not set here.
  ''' </summary>
  Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
    _WindowWatcher.UserClickedCancel()
  End Sub

End Class
End Namespace
