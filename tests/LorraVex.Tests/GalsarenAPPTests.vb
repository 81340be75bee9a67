Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

Public Class GalsarenAPPTests
    Private ReadOnly dir As String = Media.NewFolder()

    ''' <summary>
    ''' Settings go to a file in this test's own folder, so saving ServerUrl leaves the real
    ''' settings untouched.
    ''' </summary>
    Public Sub New()
        GalsarenSetting.settingPath = Path.Combine(dir, "Setting.json")
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' A connection that succeeds means something is listening; a SocketException means nothing is.
    ''' </summary>
    Private Shared Function Listening(port As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks every 50 ms for up to 30 s and returns without throwing on timeout, leaving the
    ''' asserts below to report the failure.
    ''' </summary>
    Private Shared Async Function WaitFor(condition As Func(Of Boolean)) As Task
        Dim until As DateTime = DateTime.Now.AddSeconds(30)
        While Not condition() AndAlso DateTime.Now < until
            Await Task.Delay(50)
        End While
    End Function

    <Fact>
    Public Async Function CheckIn_ShowsTheNewerVersionAndThePushedLinks() As Task
        Dim port As Integer = FreePort()
        Dim publish As String = Path.Combine(dir, "publish.json")
        ' Slot 2 is empty on purpose, to check that an empty push stays an empty string.
        File.WriteAllText(publish, "{""ver.latest"": ""99.1"", ""ver.msg"": ""fixes"", ""push_1"": ""guide"", ""url_1"": ""https://app.example/guide"", " &
                          """push_2"": """", ""url_2"": """", ""push_3"": ""news"", ""url_3"": ""https://app.example/news""}")
        ' A background thread keeps the server's endless loop from holding the test process open.
        Dim server As New Thread(Sub() CheckInServer.Main({port.ToString(), publish})) With {.IsBackground = True}
        server.Start()
        GalsarenSetting.SaveSetting("ServerUrl", $"http://127.0.0.1:{port}/")

        Dim app As New GalsarenAPP()
        Dim update As String() = Nothing
        Dim pushState As Integer = -1
        ' Both handlers are attached before the check-in, so events raised when it completes are
        ' caught.
        AddHandler app.GetPushData, Sub(state) pushState = state
        AddHandler app.GetGalsarenAPP, Sub(serverData) update = serverData
        ' The check-in goes out once the stand-in accepts connections.
        Await WaitFor(Function() Listening(port))
        app.GalsarenToServer(0)
        Await WaitFor(Function() update IsNot Nothing)

        Assert.Equal({"99.1", "fixes"}, update)
        Assert.Equal(1, pushState)
        Assert.Equal("guide", app.NewServerData.PushText1)
        Assert.Equal("https://app.example/guide", app.NewServerData.PushText1_Url)
        Assert.Equal("", app.NewServerData.PushText2)
        Assert.Equal("news", app.NewServerData.PushText3)
    End Function

    <Fact>
    Public Async Function NothingListening_RaisesNoEventAndThrowsNothing() As Task
        ' The port was just freed, so nothing answers there.
        GalsarenSetting.SaveSetting("ServerUrl", $"http://127.0.0.1:{FreePort()}/")
        Dim app As New GalsarenAPP()
        Dim raised As Boolean = False
        AddHandler app.GetPushData, Sub(state) raised = True
        AddHandler app.GetGalsarenAPP, Sub(serverData) raised = True
        ' Console output is sent to a StringWriter to catch the printed error, and it is restored
        ' in Finally.
        Dim console As TextWriter = System.Console.Out
        Dim log As New StringWriter()
        System.Console.SetOut(log)
        Try
            app.GalsarenToServer(0)
            ' Waits for "Error" in the log, which shows the failure was printed rather than
            ' thrown.
            Await WaitFor(Function() log.ToString().Contains("Error"))
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Contains("Error", log.ToString())
        Assert.False(raised)
    End Function
End Class
