Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Common5
Imports Xunit

''' <summary>Silence e-mails, sent to a small SMTP receiver of the test's own</summary>
Public Class SilenceEmailTests
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system choose a free port; the constructor reads it back for the settings.
    ''' </summary>
    Private ReadOnly _Smtp As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly _Monitor As AudioMonitorExternalMixer

    Public Sub New()
        _Smtp.Start()
        ' AlwaysShowDefaultCaption makes "Studio 3" the caption that the mails are expected to
        ' contain.
        Dim settings As New AudioMonitorSettings With {.DefaultCaption = "Studio 3", .AlwaysShowDefaultCaption = True}
        With settings.Notification
            .EmailEnabled = True
            .EmailServer.ServerAddress = "127.0.0.1"
            .EmailServer.ServerPort = CType(_Smtp.LocalEndpoint, IPEndPoint).Port
            .EmailSender = New EmailAddress("monitor@example.com")
            .EmailRecipients.Add(New EmailAddress("one@example.com"))
            .EmailRecipients.Add(New EmailAddress("two@example.com"))
        End With
        _Monitor = New AudioMonitorExternalMixer(settings)
    End Sub

    ''' <summary>Takes one message over SMTP and returns the whole conversation</summary>
    Private Function ReceiveMail() As String
        ' The accept starts before waiting, and the test fails with a message if no client
        ' connects within 10 seconds.
        Dim receiving = _Smtp.AcceptTcpClientAsync
        Assert.True(receiving.Wait(10000), "no e-mail arrived")
        ' The reader acts as a minimal SMTP server: it greets with 220, answers each command with
        ' 250, and answers DATA with 354. It then takes body lines up to ".", and replies 221 to
        ' QUIT. Every line received is recorded so the asserts can search the envelope and body.
        Using client = receiving.Result, reader As New StreamReader(client.GetStream), writer As New StreamWriter(client.GetStream)
            ' SMTP lines end in CR LF, and AutoFlush sends each reply at once. Without it the
            ' client would keep waiting for an answer still held in the buffer.
            writer.NewLine = vbCrLf
            writer.AutoFlush = True
            Dim conversation As New StringBuilder
            writer.WriteLine("220 ready")
            Do
                Dim line = reader.ReadLine
                ' Nothing means the client closed the connection without QUIT.
                If line Is Nothing Then Exit Do
                conversation.AppendLine(line)
                If line = "DATA" Then
                    writer.WriteLine("354 go on")
                    Do
                        line = reader.ReadLine
                        conversation.AppendLine(line)
                    Loop Until line = "." OrElse line Is Nothing
                    writer.WriteLine("250 queued")
                ElseIf line = "QUIT" Then
                    writer.WriteLine("221 bye")
                    Exit Do
                Else
                    writer.WriteLine("250 ok")
                End If
            Loop
            Return conversation.ToString
        End Using
    End Function

    <Fact>
    Public Sub EachSilenceChangeIsMailedToEveryRecipient()
        ' Setting IsSilent to True is enough to send the silence-start mail.
        _Monitor.IsSilent = True
        Dim mail = ReceiveMail()
        Assert.Contains("MAIL FROM:<monitor@example.com>", mail)
        Assert.Contains("RCPT TO:<one@example.com>", mail)
        Assert.Contains("RCPT TO:<two@example.com>", mail)
        Assert.Contains("Studio 3", mail)
        Assert.Contains(_Monitor.LastSilenceStartUtc.ToLocalTime.ToString("G"), mail)

        ' Moving the start back 150 s makes the end mail report 2 minutes 30 seconds, since 150 =
        ' 2 × 60 + 30.
        _Monitor.LastSilenceStartUtc = _Monitor.LastSilenceStartUtc.AddSeconds(-150)
        _Monitor.IsSilent = False
        Assert.Contains("2 minutes 30 seconds", ReceiveMail())
    End Sub

    <Fact>
    Public Sub NothingIsSentWhenDisabledAndSendErrorsAreReportedSilently()
        _Monitor.Settings.Notification.EmailEnabled = False
        _Monitor.SendSilenceEmail(AudioMonitorBase.SilenceEmailTypeEnum.SilenceStart)
        Threading.Thread.Sleep(300)
        ' With e-mail disabled, no connection attempt is waiting at the listener after 300 ms.
        Assert.False(_Smtp.Pending)

        ' With the listener stopped the send cannot connect. The log is read right after the call,
        ' so the test expects the failure to be written to the trace before SendSilenceEmail
        ' returns, and not thrown.
        _Smtp.Stop()
        _Monitor.Settings.Notification.EmailEnabled = True
        Using log As New TraceCapture
            _Monitor.SendSilenceEmail(AudioMonitorBase.SilenceEmailTypeEnum.SilenceEnd)
            Assert.Contains("Error Failed to send silence Email", log.Text)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Smtp.Stop()
    End Sub

End Class
