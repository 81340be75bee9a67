' Parses command-line arguments at startup into a seven-slot string array, then shows the main
' window after handing that array to Cmd.CmdFixedParams. If any flag other than "-p" is found with
' a value, slot 0 becomes "1", the process attaches to its parent console and prints a version
' banner; otherwise slot 0 stays "0".
Imports System.Windows
Class Application
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs)
        'CmdParams
        Dim fixedParams(6) As String
        fixedParams(0) = "0"
        fixedParams(1) = "" '-Input
        fixedParams(2) = "" '-p(圖片輸出配置)
        fixedParams(3) = "" '-s(間隔秒數)
        fixedParams(4) = "" '-mindb(音量閾值)
        fixedParams(5) = "" '-f(輸出格式)
        fixedParams(6) = "" '-output(輸出)
        '開始CMD解析
        Dim args = e.Args
        Try
            Dim i As Integer = 0
            Dim isCommand As Boolean = False
            Do While i < args.Length
                ' Arguments are read as flag/value pairs, so a final flag with no value is
                ' ignored: "-s 5 -f" sets slot 3 to "5" and drops "-f".
                If i + 1 >= args.Length Then
                    Exit Do
                End If
                ' Matching ignores case, and an unknown flag skips itself and the next argument.
                Select Case args(i).ToLower
                    Case "-input"
                        fixedParams(1) = args(i + 1)
                        isCommand = True
                    ' "-p" consumes its value but stores nothing and does not turn on command
                    ' mode.
                    Case "-p"
                        '圖片設置在內存中讀寫
                    Case "-s"
                        fixedParams(3) = args(i + 1)
                        isCommand = True
                    Case "-mindb"
                        fixedParams(4) = args(i + 1)
                        isCommand = True
                    Case "-f"
                        fixedParams(5) = args(i + 1)
                        isCommand = True
                    Case "-output"
                        fixedParams(6) = args(i + 1)
                        isCommand = True
                End Select
                i += 2
            Loop
            If isCommand Then
                fixedParams(0) = "1" 'True
                ' -1 attaches to the parent process's console, so Console output reaches the
                ' launching terminal.
                AttachConsole(-1)
                Console.WriteLine("LorraVex - " & My.Application.Info.Version.ToString)
                Console.WriteLine("LorraVex 命令行模式启动...")
            Else
                fixedParams(0) = "0" 'False
            End If
        Catch ex As Exception
            ' A parsing exception exits with code 1 before any window exists.
            Shutdown(1)
            Exit Sub
        End Try
        '開始CMD分發
        StartMainWindow(fixedParams)
    End Sub

    Private Sub StartMainWindow(ByVal params() As String)
        Dim main As New MainWindow()
        Cmd.CmdFixedParams = params
        main.Show()
    End Sub

    Private Sub Application_Exit(ByVal sender As Object, ByVal e As ExitEventArgs)
        Shutdown(0)
    End Sub

    Private Declare Function AttachConsole Lib "kernel32.dll" (ByVal dwProcessId As Integer) As Boolean
End Class
