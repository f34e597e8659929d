' The commands, each run as the program itself: the built wapitxt.exe under mono, in a fresh folder
' with a config.json that points at a WapiStub on a free loopback port.
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random temp folder, and
    ''' Dispose removes it with its config, credentials and log.
    ''' </summary>
    Private ReadOnly _folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly _stub As WapiStub

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port, which is read and released so that the
        ' stub's HttpListener can take it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url As String = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/wapi/json/"
        probe.Stop()
        ' The stub accepts only login and secret, so a test that saves another password gets 2050
        ' from it.
        _stub = New WapiStub(url, "login", "secret")
        _stub.Start()
        ' Doubled braces are literal braces in the interpolated string; CredentialsFile is
        ' relative, and the tests find credentials.dat in the working folder.
        File.WriteAllText(Path.Combine(_folder, "config.json"), $"{{""CredentialsFile"": ""credentials.dat"", ""WapiUrl"": ""{url}""}}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    Private Function Run(ParamArray args As String()) As (Code As Integer, Out As String, Err As String)
        ' Each argument is wrapped in quotes, after the exe path, so that values with spaces such
        ' as w w or value of www reach the program as single arguments.
        Dim start As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(AppContext.BaseDirectory, "wapitxt.exe")}.Concat(args).Select(Function(a) $"""{a}""")))
        start.WorkingDirectory = _folder
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        ' This sends mono's event log to files under the test folder's log directory, which
        ' InvalidInputIsRefused reads back.
        start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(_folder, "log")
        Using proc As Process = Process.Start(start)
            ' Standard error is read asynchronously while standard output is read to its end, so a
            ' full pipe on either stream cannot stall the child.
            Dim errText = proc.StandardError.ReadToEndAsync()
            Dim outText As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return (proc.ExitCode, outText, errText.Result)
        End Using
    End Function

    <Fact>
    Public Sub CredentialsAreSavedEncrypted()
        Dim result = Run("credentials", "login", "secret")
        Assert.Equal(0, result.Code)
        Assert.EndsWith("OK", result.Out.TrimEnd())
        ' The raw bytes are read as ASCII to check that the plain password does not appear in the
        ' file.
        Dim saved As String = Text.Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(_folder, "credentials.dat")))
        Assert.DoesNotContain("secret", saved)
        Run("credentials", "login", "sécret")
        ' A second save with a non-ASCII password checks the round trip through CurrentUser
        ' protection; the decrypted text holds the password in quotes.
        Assert.Contains("""sécret""", SecretProtection.DecryptDataFromFile(Security.Cryptography.DataProtectionScope.CurrentUser, Path.Combine(_folder, "credentials.dat")))
    End Sub

    <Fact>
    Public Sub TxtRecordsAreAdded()
        Run("credentials", "login", "secret")
        For Each record In {"_acme-challenge", "www"}
            Dim result = Run("add", "example.com", record, $"value of {record}")
            Assert.Equal(0, result.Code)
            Assert.Contains(App.RecordRow("dns-row-add", App.Result.Ok), result.Out)
            Assert.Contains(App.RecordRow("dns-domain-commit", App.Result.Ok), result.Out)
        Next
        ' The program supplies TTL 300 and type TXT itself, and the rows keep the order in which
        ' they were added.
        Assert.Equal({"example.com _acme-challenge 300 TXT value of _acme-challenge", "example.com www 300 TXT value of www"},
                     _stub.Rows.Select(Function(row) String.Join(" ", row)))
    End Sub

    <Theory>
    <InlineData("example", "www", "v", "Invalid domain")>
    <InlineData("example.com", "w w", "v", "Invalid record name")>
    <InlineData("example.com", "www", "", "Invalid TXT value")>
    Public Sub InvalidInputIsRefused(domain As String, record As String, value As String, reason As String)
        Run("credentials", "login", "secret")
        Dim result = Run("add", domain, record, value)
        Assert.Equal(1, result.Code)
        Assert.Contains(reason, result.Err)
        Assert.Empty(_stub.Rows)
        ' Log files are searched in all subfolders, so the refusal must be logged as well as
        ' printed.
        Assert.Contains(reason, String.Concat(Directory.GetFiles(Path.Combine(_folder, "log"), "*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText)))
    End Sub

    <Fact>
    Public Sub FailuresEndTheProgram()
        ' No credentials have been saved yet, so the error names the missing credentials.dat.
        Dim missingFile = Run("add", "example.com", "www", "v")
        Assert.Equal(1, missingFile.Code)
        Assert.Contains("credentials.dat", missingFile.Err)
        Dim unknown = Run("remove")
        Assert.Equal(1, unknown.Code)
        Assert.Contains("Usage", unknown.Err)
        ' The wrong password makes the auth hash differ, so the stub returns 2050 and the program
        ' reports that code.
        Run("credentials", "login", "wrong")
        Dim result = Run("add", "example.com", "www", "v")
        Assert.Equal(1, result.Code)
        Assert.Contains("2050", result.Err)
        Assert.Empty(_stub.Rows)
    End Sub
End Class
