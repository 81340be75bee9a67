' Keeps settings as a flat string-to-string JSON object in Setting.json next to the executable.
' Names are uppercased on both read and write, so lookups ignore case. GetSetting creates a
' default file through SETUP on first use, and every SaveSetting rereads and rewrites the whole
' file.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

Module GalsarenSetting
    Public settingPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Setting.json")
    Public cmdlogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cmdlog.txt")

    ''' <summary>
    ''' Seeds a new file with a generated ID in the same five-dash format GalsarenToServer accepts,
    ''' plus default values; each SaveSetting call rewrites the file, so this is four writes.
    ''' </summary>
    Public Sub SETUP()
        Dim newId As String = ToSha256(Guid.NewGuid.ToString()).Substring(0, 20)
        newId = newId.Insert(5, "-").Insert(11, "-").Insert(17, "-")
        SaveSetting("GUID", newId)
        SaveSetting("WPX", "300")
        SaveSetting("WPY", "300")
        SaveSetting("Run", "1")
    End Sub


    ''' <summary>
    ''' Returns def for a missing name and for any read or parse failure, e.g. a value stored as a
    ''' JSON number cannot bind to String and throws.
    ''' </summary>
    Public Function GetSetting(name As String, Optional def As String = "0") As String
        Try

            name = name.ToUpper
            If Not File.Exists(settingPath) Then
                ' The first call creates the file but still returns def, not the value just
                ' stored.
                SETUP()
                Return def
            End If

            Dim settingsMap = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(File.ReadAllText(settingPath))
            If settingsMap IsNot Nothing AndAlso settingsMap.ContainsKey(name) Then
                Return settingsMap(name)
            Else
                Return def
            End If
        Catch ex As Exception
            Return def
        End Try

    End Function


    Public Sub SaveSetting(name As String, value As String)
        Try
            name = name.ToUpper
            Dim existingSettings As New Dictionary(Of String, String)

            If File.Exists(settingPath) Then
                ' Read-modify-write keeps the other keys; if the file can't be parsed, the
                ' exception is swallowed and nothing is written.
                existingSettings = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(File.ReadAllText(settingPath))
            End If

            existingSettings(name) = value

            Dim options As New JsonSerializerOptions() With {
                .WriteIndented = True
            }

            Dim jsonString As String = JsonSerializer.Serialize(existingSettings, options)
            ' The whole map is written each time, replacing the file's contents.
            Call File.WriteAllText(settingPath, jsonString)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same lowercase 64-character hex digest as the helper in GalsarenAPP, used here to build the
    ''' ID in SETUP.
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

End Module
