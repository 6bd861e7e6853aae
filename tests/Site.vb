Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the site with the start script on a free loopback port, and stops what it started.
''' </summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Found once by climbing from the test binaries' folder to the first folder holding start.sh.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Address As Uri
    Private ReadOnly Server As Process

    Public Sub New()
        ' Port 0 lets the system pick a free loopback port, which is read and released so that the
        ' start script can bind it through the PORT variable.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Address = New Uri($"http://127.0.0.1:{port}/")
        Dim start As New ProcessStartInfo("bash", Path.Combine(Root, "start.sh")) With {.UseShellExecute = False}
        start.EnvironmentVariables("PORT") = CStr(port)
        Server = Process.Start(start)
        Using client = NewClient()
            ' Polls once a second, up to 300 times, until Login.aspx answers 200; a refused
            ' connection surfaces from .Result as AggregateException, and a script that has exited
            ' ends the wait early.
            For attempt = 1 To 300
                If Server.HasExited Then Exit For
                Try
                    If client.GetAsync("Login.aspx").Result.StatusCode = HttpStatusCode.OK Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(1000)
            Next
        End Using
        ' The started process is stopped before throwing, so a failed start leaves no server
        ' behind.
        Dispose()
        Throw New TimeoutException("the site did not start")
    End Sub

    Private Shared Function FindRoot() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "start.sh"))
            ' BaseDirectory ends with "/", so it is trimmed first; otherwise GetDirectoryName
            ' would only drop the slash and the loop would not climb.
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Return folder
    End Function

    ''' <summary>A browser of its own: cookies kept, redirects not followed.</summary>
    Public Function NewClient(Optional cookies As CookieContainer = Nothing) As HttpClient
        ' Each client keeps its own cookies unless a container is handed in, which lets a test
        ' read the cookie afterwards.
        Dim handler As New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = If(cookies, New CookieContainer())}
        Return New HttpClient(handler) With {.BaseAddress = Address}
    End Function

    ''' <summary>Gets the sign-in form and posts it back filled in, as a browser does; gives the reply.</summary>
    Public Function SignIn(client As HttpClient, user As String, password As String, Optional remember As Boolean = False, Optional typed As Boolean = True) As String
        Dim form = client.GetStringAsync("Login.aspx").Result
        Dim fields As New Dictionary(Of String, String) From {{"UserKey", user}, {"Password", password}, {"hdnpasswordchange", If(typed, "true", "false")}}
        If remember Then fields("chkRememberMe") = "on"
        For Each hidden In {"__VIEWSTATE", "__EVENTVALIDATION"}
            ' The state fields are copied from the form just fetched, as a browser's postback
            ' would carry them; a missing one is sent empty.
            fields(hidden) = Regex.Match(form, $"id=""{hidden}"" value=""([^""]*)""").Groups(1).Value
        Next
        Return client.PostAsync("Login.aspx", New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
    End Function

    Public Shared Function Field(page As String, name As String) As String
        Return Regex.Match(page, $"name=""{name}"" value=""([^""]*)""").Groups(1).Value
    End Function

    ''' <summary>Signs a stand-in account in (its password is its key and "-pw") and gives its access token.</summary>
    Public Function Token(user As String) As String
        Using client = NewClient()
            ' Signing in again replaces the account's earlier session, so the returned token is
            ' the only live one for that account.
            Return Field(SignIn(client, user, user & "-pw"), "AccessToken")
        End Using
    End Function

    Public Function Send(query As String) As String
        Using client = NewClient()
            ' GetStringAsync throws on any non-success status.
            Return client.GetStringAsync("SendMessage.aspx?" & query).Result
        End Using
    End Function

    Public Shared Function UserKeys(json As String) As String()
        Return Regex.Matches(json, """UserKey"":""([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>The lines that the link server's message log gains while action runs.</summary>
    Public Shared Function LogLines(action As Action) As String()
        Dim log = Path.Combine(Root, "stubs/LSPro/messages.log")
        ' A missing log counts as empty.
        Dim lines = Function() If(File.Exists(log), File.ReadAllLines(log), {})
        Dim before = lines().Length
        action()
        ' Lines present before the action are counted and skipped; this holds only because test
        ' parallelization is disabled.
        Return lines().Skip(before).ToArray()
    End Function

    Public Shared Function Line(ParamArray parts As Object()) As String
        ' Joined with tabs as the log writes them; ReadAllLines has already dropped the line end.
        Return String.Join(vbTab, parts)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", CStr(Server.Id)).WaitForExit()
        Server.WaitForExit(30000)
    End Sub
End Class

''' <summary>
''' One Site is started for all classes in the "site" collection and disposed after the last of
''' them.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
