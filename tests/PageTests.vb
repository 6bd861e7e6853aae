Imports System.Drawing

''' <summary>The pages' jobs, tried over HTTP as a browser would.</summary>
<Collection("site")>
Public Class PageTests
    Private ReadOnly Site As Site

    Public Sub New(site As Site)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub SignInPostsTheLoginToTheHomePage()
        Using client = Site.NewClient()
            Dim page = Site.SignIn(client, "bob", "bob-pw")
            ' The sign-in reply is a form that a script submits at once to Default.aspx, carrying
            ' the login result as named hidden values.
            Assert.Contains("<form id=""f"" name=""f"" action=""Default.aspx"" method=""post"">", page)
            Assert.Contains("document.getElementById(""f"").submit();", page)
            Assert.Equal("Success", Site.Field(page, "Status"))
            ' Guid.NewGuid formatted "N" gives 32 lowercase hex digits.
            Assert.Matches("^[0-9a-f]{32}$", Site.Field(page, "AccessToken"))
            Assert.Equal({"bob", "Bob Baker", "Sales", "Male"}, {"UserKey", "DisplayName", "GroupName", "Gender"}.Select(Function(name) Site.Field(page, name)))
            ' Quotes in the display name must arrive HTML-encoded, since Field's pattern stops at
            ' the first raw quote.
            Assert.Equal("Carol ""Cookie"" Cook", WebUtility.HtmlDecode(Site.Field(Site.SignIn(client, "carol", "carol-pw"), "DisplayName")))
        End Using
    End Sub

    <Fact>
    Public Sub SignInSaysWhyItFailed()
        Using client = Site.NewClient()
            ' Both empty fields are reported together, each message ending in <br/>.
            Assert.Contains("Username is required<br/>Password is required<br/>", Site.SignIn(client, "", ""))
            Assert.Contains("Invalid Login", Site.SignIn(client, "bob", "alice-pw"))
            Dim data = Path.Combine(Site.Root, "stubs/LSPro/linkserver.xml")
            ' Without the data file, the link server's Login catches the IOException and returns
            ' Nothing, which the page is expected to report; Finally puts the file back for the
            ' tests that follow.
            File.Move(data, data & ".away")
            Try
                Assert.Contains("Link server not connected", Site.SignIn(client, "bob", "bob-pw"))
            Finally
                File.Move(data & ".away", data)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RememberMeKeepsAnEncryptedPasswordAndSignsInWithIt()
        Dim cookies As New CookieContainer()
        Using client = Site.NewClient(cookies)
            Site.SignIn(client, "carol", "carol-pw", remember:=True)
            Dim saved = cookies.GetCookies(Site.Address)("OMBROAUTH")
            Assert.True(saved.HttpOnly)
            Dim cookie = saved.Value
            ' The cookie value pairs the user name with the encrypted password in URL-token
            ' characters.
            Assert.Matches("^OMBROUSERNAME=carol&OMBROPASSWORD=[\w-]+$", cookie)
            Assert.DoesNotContain("carol-pw", cookie)

            Dim form = client.GetStringAsync("Login.aspx").Result
            Assert.Contains("value=""carol"" name=""UserKey""", form)
            Assert.Contains("name=""chkRememberMe"" checked=""checked""", form)
            ' 8 is the length of "carol-pw"; the form gives only that length, and the posted
            ' "********" with hdnpasswordchange false is expected to sign in with the cookie's
            ' password.
            Assert.Contains("id=""hdnpasswordlength"" type=""hidden"" value=""8""", form)
            Assert.Equal("Success", Site.Field(Site.SignIn(client, "carol", "********", remember:=True, typed:=False), "Status"))
        End Using
    End Sub

    <Fact>
    Public Sub HomePageShowsTheSignedInUser()
        Using client = Site.NewClient()
            ' Redirects are not followed, so the redirect of a visitor with no session to
            ' Login.aspx shows in Location.
            Assert.EndsWith("/Login.aspx", client.GetAsync("Default.aspx").Result.Headers.Location.OriginalString)

            Dim login = Site.SignIn(client, "alice", "alice-pw")
            ' Every name/value pair in the sign-in reply is posted, as the auto-submitting form
            ' would post it.
            Dim fields = Regex.Matches(login, "name=""(\w+)"" value=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
            Dim home = client.PostAsync("Default.aspx", New FormUrlEncodedContent(fields)).Result.Content.ReadAsStringAsync().Result
            Assert.Contains("<h1>Northwind Traders</h1>", home)
            ' The image URL carries the token from the form, with "&" HTML-encoded as "&amp;".
            Assert.Contains($"<img src='ProfileImage.aspx?AccessToken={fields("AccessToken")}&amp;userkey=alice' />", home)
            Assert.Contains("id=""userkey""", home)
            Assert.Contains("$(""#userkey"").html(""Alice Archer"");", home)
            Assert.Contains("href=""javascript:WEBACTION.logout(true);"">Sign Out</a>", home)
            Dim scripts = Regex.Matches(home, "<script src=""([^""]+)""").Cast(Of Match)().ToList()
            ' Exactly two script tags are expected, and each must load with 200.
            Assert.Equal(2, scripts.Count)
            For Each script In scripts
                Assert.Equal(HttpStatusCode.OK, client.GetAsync(script.Groups(1).Value).Result.StatusCode)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ProfilePictureIsThePhotoElseTheDefaultForTheGender()
        Dim token = Site.Token("bob")
        Using client = Site.NewClient()
            Dim picture = Function(user As String) client.GetAsync($"ProfileImage.aspx?AccessToken={token}&userkey={user}").Result
            ' alice's account has a photo, served as JPEG at 80 by 60; the others have no photo or
            ' no account and get the GIF for their gender, with "nobody" falling to the male one.
            Dim photo = picture("alice")
            Assert.Equal("image/jpeg", photo.Content.Headers.ContentType.MediaType)
            Using image As New Bitmap(photo.Content.ReadAsStreamAsync().Result)
                Assert.Equal(New Size(80, 60), image.Size)
            End Using
            For Each expected In {("carol", "female_big.gif"), ("bob", "male_big.gif"), ("nobody", "male_big.gif")}
                Dim response = picture(expected.Item1)
                Assert.Equal("image/gif", response.Content.Headers.ContentType.MediaType)
                Using image As New Bitmap(response.Content.ReadAsStreamAsync().Result), file As New Bitmap(Path.Combine(Site.Root, "src/images", expected.Item2))
                    ' The top-left pixel is compared with the file in src/images to tell the two
                    ' defaults apart.
                    Assert.Equal(file.GetPixel(0, 0).ToArgb(), image.GetPixel(0, 0).ToArgb())
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SignOutEndsTheSessionAndLandsOnLogin()
        Dim token = Site.Token("carol")
        Dim other = Site.Token("bob")
        Using client = Site.NewClient()
            ' Logout.aspx ends the session and redirects to Login.aspx.
            Assert.EndsWith("/Login.aspx", client.GetAsync("Logout.aspx?sessionkey=" & token).Result.Headers.Location.OriginalString)
        End Using
        ' Another live session is needed to read the online list, since an unknown session gets no
        ' list.
        Assert.DoesNotContain("carol", Site.UserKeys(Site.Send("type=102&sessionkey=" & other)))
    End Sub
End Class
