' Stand-in for the maker's check-in server, which can't be reached here. It listens on
' 127.0.0.1:<port>, prints the guid, mod and ver of each check-in POSTed to it, and answers with
' state "true" and the config that its operator publishes in a JSON file.
' Usage: CheckInServer.exe <port> [publish.json]
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Module CheckInServer
    Public Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), "8080")
        Dim publishFile As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "publish.json"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"CheckInServer listening on http://127.0.0.1:{port}/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                Dim checkIn As JObject = JObject.Parse(reader.ReadToEnd())
                Console.WriteLine($"check-in: guid {checkIn("guid")}, mod {checkIn("mod")}, ver {checkIn("ver")}")
            End Using
            Dim reply As New JObject(New JProperty("state", "true"), New JProperty("config", JObject.Parse(File.ReadAllText(publishFile))))
            Dim body As Byte() = Encoding.UTF8.GetBytes(reply.ToString())
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
