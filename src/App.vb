' Command-line tool that either stores WAPI login credentials encrypted for the current Windows
' user or adds a TXT record to a domain through WAPI. Main reads config.json before anything else,
' so both commands need it. The credentials command writes the encrypted file that the add command
' later decrypts. The add command validates its arguments with Check, then sends two WAPI commands
' in order through SendWapi. Each failure path goes through Close, which writes to standard error
' and the Application event log, then ends the process.
Imports System.Environment
Module App
    Public Enum Result
        Ok
        Failed
    End Enum

    Public Sub Main(args As String())
        Dim cfg As Config = JsonConvert.DeserializeObject(Of Config)(File.ReadAllText("config.json"))
        ' Argument counts must match exactly: three for credentials and four for add. Anything
        ' else, including a known command with the wrong count, prints usage and fails.
        If args.Length = 3 AndAlso args(0) = "credentials" Then
            Dim credentials As New WapiCredentials With {.Login = args(1), .Password = args(2)}
            SecretProtection.EncryptDataToFile(JsonConvert.SerializeObject(credentials), DataProtectionScope.CurrentUser, cfg.CredentialsFile)
            Console.WriteLine(RecordRow($"Credentials saved to {cfg.CredentialsFile}", Result.Ok))
        ElseIf args.Length = 4 AndAlso args(0) = "add" Then
            ' Close never returns because it exits the process. A failed check therefore stops
            ' before the credentials are decrypted or anything is sent.
            If Not Check.IsValidDomain(args(1)) Then Close($"Invalid domain: {args(1)}")
            If Not Check.IsValidRecordName(args(2)) Then Close($"Invalid record name: {args(2)}")
            If Not Check.IsValidTxtValue(args(3)) Then Close($"Invalid TXT value: ""{args(3)}""")
            Dim credentials As WapiCredentials = JsonConvert.DeserializeObject(Of WapiCredentials)(
                SecretProtection.DecryptDataFromFile(DataProtectionScope.CurrentUser, cfg.CredentialsFile))
            SendWapi(cfg, credentials, "dns-row-add", New With {.domain = args(1), .name = args(2), .ttl = 300, .type = "TXT", .rdata = args(3)})
            ' The commit runs only after the row add returned code 1000, because SendWapi exits on
            ' any other code.
            SendWapi(cfg, credentials, "dns-domain-commit", New With {.name = args(1)})
            WriteToLog($"TXT record {args(2)} added to {args(1)}", EventLogEntryType.Information)
        Else
            Close("Usage: wapitxt credentials <login> <password> | wapitxt add <domain> <record name> <TXT value>")
        End If
    End Sub

    ''' <summary>
    ''' Posts one WAPI command and prints its row. Any answer but 1000 ends the program.
    ''' </summary>
    Private Sub SendWapi(cfg As Config, credentials As WapiCredentials, command As String, data As Object)
        ' auth = SHA-1 of login, SHA-1 of password and the current hour in Prague.
        Dim hour As String = TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.FindSystemTimeZoneById("Europe/Prague")).ToString("HH")
        Dim auth As String = Sha1Hex(credentials.Login & Sha1Hex(credentials.Password) & hour)
        Dim request As String = JsonConvert.SerializeObject(New With {
            .request = New With {.user = credentials.Login, .auth = auth, .command = command, .data = data}})
        Dim answer As String = Nothing
        Try
            Using client As New WebClient()
                ' The JSON request goes as one form field named request, and the reply bytes are
                ' decoded as UTF-8.
                answer = Encoding.UTF8.GetString(client.UploadValues(cfg.WapiUrl, New NameValueCollection From {{"request", request}}))
            End Using
        Catch e As Exception
            Close($"WAPI request failed: {e.Message}")
        End Try
        ' Reached only with an answer from the server, because the Catch above calls Close, which
        ' exits.
        Dim response As WapiResponse = JObject.Parse(answer)("response").ToObject(Of WapiResponse)()
        If response.Code = "1000" Then
            Console.WriteLine(RecordRow(command, Result.Ok))
        Else
            Console.WriteLine(RecordRow(command, Result.Failed))
            Close($"{command} refused: {response.Code} {response.Result}")
        End If
    End Sub

    Private Function Sha1Hex(text As String) As String
        Using sha As SHA1 = SHA1.Create()
            ' Hex digits are lowercase and two per byte, so the auth string is built from
            ' lowercase hashes at both levels.
            Return String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>
    ''' Every Result member needs an entry here, or ResultText throws KeyNotFoundException.
    ''' </summary>
    Private ReadOnly EnumToStringMap As New Dictionary(Of Result, String) From {
    {Result.Ok, "OK"},
    {Result.Failed, "Failed"}
        }

    Public Function ResultText(res As Result) As String
        Return EnumToStringMap(res)
    End Function
    Public Function RecordRow(message As String, result As Result) As String
        ' Rows are padded with dots to 80 characters. For dns-row-add (11 chars) with OK: Pad is
        ' max(78, 14) = 78, giving 67 dots and then OK. A message of 90 chars gets Pad 93, so
        ' exactly three dots.
        Dim Pad As Integer = Math.Max(80 - ResultText(result).Length, message.Length + 3)
        Return message.PadRight(Pad, "."c) & ResultText(result)
    End Function

    ''' <summary>
    ''' vbNullChar marks that no separate console text was given. Without it, both the console and
    ''' the log get errMessage. With it, the console gets toConsole while the log still gets
    ''' errMessage.
    ''' </summary>
    Public Sub Close(errMessage As String, Optional toConsole As String = vbNullChar)
        If toConsole = vbNullChar Then
            Console.Error.WriteLine(errMessage)
        Else
            Console.Error.WriteLine(toConsole)
        End If
        WriteToLog(errMessage, EventLogEntryType.Error)
        ' Exit is Environment.Exit through the import at the top, and Result.Failed gives exit
        ' code 1.
        [Exit](Result.Failed)
    End Sub

    Public Sub WriteToLog(eventMessage As String, eventType As EventLogEntryType)
        Try
            Using ev As New EventLog("Application") With {
            .Source = "Application"
        }
                ev.WriteEntry($"WAPI-TXT: {eventMessage}", eventType)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine($"[Logging]: {ex.Message}")
            ' A logging failure also ends the process with code 1, even right after a successful
            ' add.
            [Exit](Result.Failed)
        End Try
    End Sub

End Module
