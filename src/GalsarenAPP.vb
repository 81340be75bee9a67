' Checks in with a remote server and turns its JSON reply into update and push notifications.
' GalsarenToServer makes sure a device ID is stored in the settings, POSTs it with the mod number
' and app version, and passes the reply text to LoadConfig4Json. That parser fills NewServerData
' through LoadPushFromJson and raises GetPushData, then raises GetGalsarenAPP when the server's
' latest version is newer than the running one. Failures are caught and written to the console, so
' callers learn results only through the two events.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json

Public Class GalsarenAPP
    Private ReadOnly serverUrl As String = "https://app.example/server/lorravex/"
    Private ReadOnly UserAgent As String = $"{My.Application.Info.AssemblyName}/{My.Application.Info.Version} ({My.Computer.Info.OSPlatform}; {My.Computer.Info.InstalledUICulture}) (+https://app.example)"

    '事件定义
    Public Event GetGalsarenAPP(serverData As String())

    ''' <summary>
    ''' Raised with 1 once all six push fields were read, or with 0 if reading them threw.
    ''' </summary>
    Public Event GetPushData(state As Integer)

    ''' <summary>
    ''' Holds the push texts and links from the last parsed reply, and stays as empty strings until
    ''' one arrives.
    ''' </summary>
    Public NewServerData As New ServerData()

    Private Sub LoadConfig4Json(responseJson As String)
        Dim configData As Object
        Try
            configData = JsonConvert.DeserializeObject(Of Object)(responseJson)
        Catch ex As Exception
            Console.WriteLine("Json 解析错误 AAAA")
            Exit Sub
        End Try
        Try
            ' state is compared as lowercased text, so JSON true and the string "True" both pass;
            ' any other value leaves everything untouched.
            If CStr(configData("state")).ToLower = "true" Then

                Dim config As Object = configData("config")
                ' ver.latest is parsed before push loading, so an unparseable version skips the
                ' push data too and ends in the outer catch.
                Dim latestVer As New Version(config("ver.latest"))
                Dim vermsg As String = config("ver.msg")

                '判断Push
                Dim currentVer As Version = My.Application.Info.Version
                LoadPushFromJson(config)

                If currentVer < latestVer Then
                    Try
                        ' Exceptions thrown by event handlers are swallowed here, so they never
                        ' reach the outer catch.
                        RaiseEvent GetGalsarenAPP({latestVer.ToString, vermsg})
                    Catch ex As Exception

                    End Try
                End If


            End If
        Catch ex As Exception
            Console.WriteLine("Json 解析错误 BBBB")
        End Try
    End Sub

    Private Sub LoadPushFromJson(config As Object)
        Try
            ' Fields are set one by one, so an exception partway leaves the earlier ones updated
            ' while 0 is reported.
            NewServerData.PushText1 = config("push_1")
            NewServerData.PushText2 = config("push_2")
            NewServerData.PushText3 = config("push_3")

            NewServerData.PushText1_Url = config("url_1")
            NewServerData.PushText2_Url = config("url_2")
            NewServerData.PushText3_Url = config("url_3")

            RaiseEvent GetPushData(1)
        Catch ex As Exception
            RaiseEvent GetPushData(0)
        End Try
    End Sub

    ''' <summary>
    ''' Produces lowercase hex with two digits per byte, 64 characters for a SHA-256 digest.
    ''' </summary>
    Public Function ToSha256(input As String) As String
        Using sha256 As SHA256 = SHA256.Create()
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(input)
            Dim hashBytes As Byte() = sha256.ComputeHash(inputBytes)
            Dim builder As New StringBuilder()
            For Each b As Byte In hashBytes
                builder.Append(b.ToString("x2"))
            Next
            Return builder.ToString()
        End Using
    End Function

    Public Class ServerData
        Property PushText1 As String = ""
        Property PushText2 As String = ""
        Property PushText3 As String = ""

        Property PushText1_Url As String = ""
        Property PushText2_Url As String = ""
        Property PushText3_Url As String = ""

    End Class


    '推送最新版本
    Public Async Sub GalsarenToServer(Optional modID As Integer = 0)
        Dim vID As String
        ' This setting applies to the whole process, not just this client.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        vID = GalsarenSetting.GetSetting("GUID")
        ' A missing GUID reads back as the default "0", length 1, so a new one is generated.
        If vID = Nothing Or vID.Length < 18 Or vID.Length > 24 Then
            ' Twenty hex characters plus dashes inserted at 5, 11 and 17 give four groups of five,
            ' 23 characters in total, inside the accepted 18 to 24 range.
            Dim newId As String = ToSha256(Guid.NewGuid.ToString()).Substring(0, 20)
            newId = newId.Insert(5, "-").Insert(11, "-").Insert(17, "-")
            GalsarenSetting.SaveSetting("GUID", newId)
            vID = newId
        End If

        Using httpClient As New HttpClient()
            httpClient.DefaultRequestHeaders.UserAgent.ParseAdd(UserAgent)
            httpClient.Timeout = TimeSpan.FromSeconds(30)
            Try
                Dim requestObject = New With {
                    .guid = vID,
                    .[mod] = modID,
                    .ver = My.Application.Info.Version.ToString(),
                    .debug = 0
                }


                Dim json As String = JsonConvert.SerializeObject(requestObject)
                Dim content As New StringContent(json, Encoding.UTF8, "application/json")
                content.Headers.ContentType = New Headers.MediaTypeHeaderValue("application/json")

                '向服务器发送请求
                ' Setting.json's ServerUrl, when present, points the check-in at another server.
                Dim response As HttpResponseMessage = Await httpClient.PostAsync(GalsarenSetting.GetSetting("ServerUrl", serverUrl), content)
                ' 读取返回的 JSON 数据
                Dim responseJson As String = Await response.Content.ReadAsStringAsync()
                Console.WriteLine("Server Response: " & responseJson)

                ' The reply is parsed whatever its HTTP status, and JSON errors are handled inside
                ' LoadConfig4Json.
                LoadConfig4Json(responseJson)

            Catch ex As Exception
                Console.WriteLine("Error")
            End Try

        End Using
    End Sub


End Class
