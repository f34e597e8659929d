' Stand-in for the WEDOS WAPI JSON interface, for running and testing wapitxt where the real
' server can't be reached. It checks the login as WAPI does and keeps the DNS rows it is sent
' in memory, for as long as it runs.
Public Class WapiStub
    Private Shared ReadOnly ResultTexts As New Dictionary(Of Integer, String) From {
        {1000, "OK"},
        {2010, "Unknown command"},
        {2050, "Authentication failure"},
        {2316, "This record already exists"}
    }

    ''' <summary>
    ''' Each row holds domain, name, ttl, type and rdata.
    ''' </summary>
    Public ReadOnly Rows As New List(Of String())
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _login As String
    Private ReadOnly _password As String

    Public Sub New(prefix As String, login As String, password As String)
        _listener.Prefixes.Add(prefix)
        _login = login
        _password = password
    End Sub

    ''' <summary>
    ''' wapistub &lt;prefix&gt; &lt;login&gt; &lt;password&gt;, for example http://127.0.0.1:8089/wapi/json/
    ''' </summary>
    Public Shared Sub Main(args As String())
        Call New WapiStub(args(0), args(1), args(2)).Start()
        Console.WriteLine($"WAPI stand-in listening on {args(0)}")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        _listener.Start()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve()
        While True
            Dim context As HttpListenerContext = _listener.GetContext()
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim request As JToken = JObject.Parse(HttpUtility.ParseQueryString(body)("request"))("request")
            Dim command As String = request.Value(Of String)("command")
            Dim code As Integer = Answer(request, command)
            Dim answerBytes As Byte() = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(New With {
                .response = New With {.code = code, .result = ResultTexts(code), .command = command}}))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(answerBytes, 0, answerBytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Answer(request As JToken, command As String) As Integer
        Dim hour As String = TimeZoneInfo.ConvertTime(DateTime.Now, TimeZoneInfo.FindSystemTimeZoneById("Europe/Prague")).ToString("HH")
        If request.Value(Of String)("user") <> _login OrElse
            request.Value(Of String)("auth") <> Sha1Hex(_login & Sha1Hex(_password) & hour) Then
            Return 2050
        End If
        Dim data As JToken = request("data")
        Select Case command
            Case "dns-row-add"
                Dim row As String() = {"domain", "name", "ttl", "type", "rdata"}.Select(Function(key) data.Value(Of String)(key)).ToArray()
                SyncLock Rows
                    If Rows.Any(Function(held) held.SequenceEqual(row)) Then
                        Return 2316
                    End If
                    Rows.Add(row)
                End SyncLock
                Console.WriteLine($"Row added: {String.Join(" ", row)}")
            ' Here a commit only prints the domain name and changes nothing, while WAPI's commit
            ' publishes the domain's pending row changes.
            Case "dns-domain-commit"
                Console.WriteLine($"Domain committed: {data.Value(Of String)("name")}")
            ' This stub answers every other command with 2010, ping included, while WAPI answers
            ' ping with 1000.
            Case Else
                Return 2010
        End Select
        Return 1000
    End Function

    Private Shared Function Sha1Hex(text As String) As String
        Using sha As SHA1 = SHA1.Create()
            Return String.Concat(sha.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function
End Class
