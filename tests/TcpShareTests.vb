Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports GaldeLio.AudioMonitorCore5
Imports GaldeLio.Multimedia5
Imports Xunit

''' <summary>A monitor sharing its levels on a TCP port, and a remote monitor that reads them</summary>
Public Class TcpShareTests
    Implements IDisposable

    ''' <summary>
    ''' The port is a Short to fit ShareTcpPort. It is declared before _Sharing because that field's
    ''' initializer reads it.
    ''' </summary>
    Private ReadOnly _Port As Short = FreePort()
    Private ReadOnly _Sharing As New AudioMonitorExternalMixer(New AudioMonitorSettings With {
        .DefaultCaption = "Studio 1", .AlwaysShowDefaultCaption = True, .UseShareTcpPort = True, .ShareTcpPort = _Port})

    ''' <summary>
    ''' The remote monitor's own sharing is turned off, so only _Sharing listens on a port.
    ''' </summary>
    Private Function RemoteMonitor(port As Integer) As AudioMonitorRemoteTCP
        Dim settings As New AudioMonitorSettings With {.UseShareTcpPort = False}
        settings.Source.SourceType = AudioMonitorSource.SourceTypeEnum.RemoteTcp
        settings.Source.RemoteTcpAddress = "127.0.0.1"
        settings.Source.RemoteTcpPort = port
        Return New AudioMonitorRemoteTCP(settings)
    End Function

    <Fact>
    Public Sub ClientReadsTheCaptionThenLogLevelsUntilShutdown()
        Assert.True(_Sharing.Startup())
        Using client As New TcpClient("127.0.0.1", _Port)
            Dim stream = client.GetStream
            ' The first message on a new connection is MONITORNAME= followed by the caption, ended
            ' by CR.
            Assert.Equal("MONITORNAME=Studio 1", ReadMessage(stream))
            _Sharing.SetLevels(New LevelsStructure(50, 100), True)
            ' Shared values are not the raw levels. Traced here: 50 goes out as 90, 100 as 100, 0
            ' as 0, and 10 as 67.
            Assert.Equal("L=90,100", ReadMessage(stream))
            _Sharing.SetLevels(New LevelsStructure(0, 10), True)
            Assert.Equal("L=0,67", ReadMessage(stream))

            ' Shutdown closes the client connection, so ReadMessage returns Nothing, and
            ' afterwards new connections are refused.
            _Sharing.Shutdown()
            Assert.Null(ReadMessage(stream))
        End Using
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", _Port))
    End Sub

    <Fact>
    Public Sub RemoteMonitorFollowsTheSharingMonitor()
        Assert.True(_Sharing.Startup())
        Dim remote = RemoteMonitor(_Port)
        Dim levels As New List(Of LevelsStructure)
        AddHandler remote.LevelsChanged, Sub(sender, e) levels.Add(e.Levels)

        Assert.True(remote.Startup())
        Assert.True(WaitUntil(Function() remote.Settings.ConnectionCaption = "Studio 1"))
        ' A second Startup while the monitor is already running returns False.
        Assert.False(remote.Startup())
        _Sharing.SetLevels(New LevelsStructure(50, 25), True)
        Assert.True(WaitUntil(Function() levels.Count = 1))
        ' A precision of 0 compares rounded to whole numbers: the remote's conversion turns the
        ' shared values back into 50 and 25 within that rounding.
        Assert.Equal(50, levels(0).LeftLevel, 0)
        Assert.Equal(25, levels(0).RightLevel, 0)

        ' Stopped, it starts again and reconnects
        Assert.True(remote.Shutdown())
        ' Startup is retried because it returns False until the previous connection has fully
        ' stopped.
        Assert.True(WaitUntil(Function() remote.Startup()))
        ' Levels are sent again on each poll because the moment of reconnection is unknown; a
        ' single send could arrive before the remote is connected.
        Assert.True(WaitUntil(Function()
                                  _Sharing.SetLevels(New LevelsStructure(80, 80), True)
                                  Return levels.Count > 1
                              End Function))
        remote.Shutdown()
    End Sub

    <Fact>
    Public Sub RemoteMonitorTakesTheCaptionInAnyCaseAndDropsShortLevelMessages()
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim remote = RemoteMonitor(CType(server.LocalEndpoint, IPEndPoint).Port)
        Dim levels As New List(Of LevelsStructure)
        AddHandler remote.LevelsChanged, Sub(sender, e) levels.Add(e.Levels)

        Assert.True(remote.Startup())
        Using client = server.AcceptTcpClient
            ' The caption is taken from a lower-case "monitorname". "L=90" carries one value and
            ' is dropped. In "L=x,100" the unparsable value becomes 0, so exactly one update,
            ' (0,100), arrives.
            Dim bytes = Encoding.ASCII.GetBytes($"monitorname=Studio 2{vbCr}L=90{vbCr}L=x,100{vbCr}")
            client.GetStream.Write(bytes, 0, bytes.Length)
            Assert.True(WaitUntil(Function() levels.Count = 1))
        End Using
        Assert.Equal("Studio 2", remote.Settings.ConnectionCaption)
        Assert.Equal(New LevelsStructure(0, 100), levels(0))
        remote.Shutdown()
        server.Stop()
    End Sub

    <Fact>
    Public Sub RemoteMonitorWithNothingListeningEndsStopped()
        ' Nothing listens on this port, so the connection fails after Startup has already returned
        ' True.
        Dim remote = RemoteMonitor(FreePort())
        Assert.True(remote.Startup())
        ' Startup succeeds again only once the failed connection has stopped
        Assert.True(WaitUntil(Function() remote.Startup()))
        Assert.True(remote.Shutdown())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Shutting the sharing monitor down after each test frees its port and its listener.
        _Sharing.Shutdown()
    End Sub

End Class
