''' <summary>
''' Sets Session("KeyFileName") to the name it is given, as the page that writes the key does.
''' </summary>
Public Class SetKeyHandler
    Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' A read-only auto-property with no value set returns False, so ASP.NET does not reuse one
    ''' handler instance across requests.
    ''' </summary>
    Public ReadOnly Property IsReusable As Boolean Implements System.Web.IHttpHandler.IsReusable

    Public Sub ProcessRequest(context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' The test passes the name in the query string, and the session cookie returned here lets
        ' the later postback from the same client read it.
        context.Session("KeyFileName") = context.Request("name")
    End Sub
End Class

''' <summary>
''' A copy of the built site, with SetKeyHandler at /setkey.ashx, served by start.sh.
''' </summary>
Public Class Site
    Implements IDisposable

    Private Const Port = "8181"
    Public Const Address = "http://127.0.0.1:" & Port & "/"
    Private ReadOnly Server As Process

    Public Sub New()
        Dim repo = Path.GetFullPath("../../../..")
        ' Each Site gets a new temp folder with a random name, so runs do not share files.
        Dim root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        FileIO.FileSystem.CopyDirectory(repo & "/src", root)
        ' The test assembly goes into the copy's bin folder so the .ashx directive can resolve
        ' Tests.SetKeyHandler.
        File.Copy(GetType(Site).Assembly.Location, root & "/bin/Tests.dll")
        File.WriteAllText(root & "/setkey.ashx", "<%@ WebHandler Language=""VB"" Class=""Tests.SetKeyHandler"" %>")
        Dim start As New ProcessStartInfo("sh", $"{repo}/start.sh {root}") With {.UseShellExecute = False}
        start.EnvironmentVariables("PORT") = Port
        Server = Process.Start(start)
        ' Polls the page up to 60 times, one second apart, and returns on the first success. If
        ' all attempts fail, the constructor still returns, and the tests then fail on their own
        ' requests.
        For i = 1 To 60
            Try
                ' GetStringAsync faults on a non-success status, so a page error also counts as
                ' not ready.
                Call New HttpClient().GetStringAsync(Address & "hosts/processkey.aspx").Wait()
                Return
            Catch
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start(New ProcessStartInfo("kill", Server.Id) With {.UseShellExecute = False}).WaitForExit()
    End Sub
End Class

Public Class PageTests
    Implements IClassFixture(Of Site)

    ' A new client, and so a new session, for each test.
    Private ReadOnly Client As New HttpClient() With {.BaseAddress = New Uri(Site.Address)}

    <Fact>
    Public Sub PageOpensWithFormAnchorAndScripts()
        Dim html = Client.GetStringAsync("hosts/processkey.aspx").Result
        Assert.Contains("id=""form1""", html)
        Assert.Contains("<a id=""ProcessKeyButton"" href=""javascript:__doPostBack(&#39;ProcessKeyButton&#39;,&#39;&#39;)"">", html)
        Assert.Contains("<script src=""/App_JScript/jquery-3.4.1.min.js""", html)
        Assert.Contains("function processKey()", html)
        Assert.Equal(HttpStatusCode.OK, Client.GetAsync("App_JScript/jquery-3.4.1.min.js").Result.StatusCode)
    End Sub

    ''' <summary>Posts form1 back as the anchor does, with the page's hidden fields.</summary>
    Private Function PostBack() As HttpStatusCode
        Dim html = Client.GetStringAsync("hosts/processkey.aspx").Result
        ' Collects the page's double-underscore fields, such as __VIEWSTATE, so the POST passes
        ' the page's validation.
        Dim fields = Regex.Matches(html, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        ' This matches what __doPostBack('ProcessKeyButton','') sets. The assignment adds the key
        ' if it is missing.
        fields("__EVENTTARGET") = "ProcessKeyButton"
        Return Client.PostAsync("hosts/processkey.aspx", New FormUrlEncodedContent(fields)).Result.StatusCode
    End Function

    <Fact>
    Public Sub PostBackDeletesOnlyTheSessionKeyFile()
        ' Only key is stored in the session, so other must survive the postback.
        Dim key = Path.GetTempFileName(), other = Path.GetTempFileName()
        Client.GetStringAsync("setkey.ashx?name=" & Uri.EscapeDataString(key)).Wait()
        Assert.Equal(HttpStatusCode.OK, PostBack())
        Assert.False(File.Exists(key))
        Assert.True(File.Exists(other))
    End Sub

    <Fact>
    Public Sub PostBackWithoutSessionKeyAnswers()
        ' No setkey call is made, so the session has no KeyFileName, and the page must still
        ' answer OK.
        Assert.Equal(HttpStatusCode.OK, PostBack())
    End Sub
End Class
