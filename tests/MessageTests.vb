''' <summary>SendMessage.aspx's jobs: replies, user lists, and the lines that the message log gains.</summary>
<Collection("site")>
Public Class MessageTests
    Private ReadOnly Site As Site

    Public Sub New(site As Site)
        Me.Site = site
    End Sub

    ''' <summary>Signs alice in, sends each query from her session, and gives the lines that the message log gained.</summary>
    Private Function SentByAlice(ParamArray queries As String()) As String()
        ' The token is fetched before LogLines starts counting, so only the queries' lines are
        ' returned.
        Dim token = Site.Token("alice")
        Return Site.LogLines(Sub()
                                 For Each query In queries
                                     Site.Send($"{query}&sessionkey={token}")
                                 Next
                             End Sub)
    End Function

    <Fact>
    Public Sub OnlineUsersComeOnePageAtATimeAndNotForAnUnknownSession()
        Dim token = Site.Token("alice")
        Site.Token("bob")
        Dim online = Site.UserKeys(Site.Send("type=102&sessionkey=" & token))
        Assert.Contains("alice", online)
        Assert.Contains("bob", online)
        ' pindex=1 with psize=1 skips one entry and takes one, so the page must equal the second
        ' entry of the unpaged list.
        Assert.Equal({online(1)}, Site.UserKeys(Site.Send($"type=102&sessionkey={token}&pindex=1&psize=1")))
        ' An unknown session gets "{}" instead of a list.
        Assert.Equal("{}", Site.Send("type=102&sessionkey=unknown"))
    End Sub

    <Fact>
    Public Sub OfflineUsersAreTheAccountsWithNoSession()
        Dim token = Site.Token("alice")
        ' type=10 ends bob's session, which moves his account to the offline list.
        Site.Send("type=10&sessionkey=" & Site.Token("bob"))
        Dim offline = Site.UserKeys(Site.Send("type=101&sessionkey=" & token))
        Assert.Contains("bob", offline)
        Assert.DoesNotContain("alice", offline)
    End Sub

    <Fact>
    Public Sub OnlineCountCountsTheSessions()
        Dim token = Site.Token("alice")
        Dim bob = Site.Token("bob")
        Dim before = CInt(Site.Send("type=17&sessionkey=" & token))
        ' Token signed bob in anew, which drops any earlier session of his, so ending this one
        ' must lower the count by exactly one.
        Site.Send("type=10&sessionkey=" & bob)
        Assert.Equal(CStr(before - 1), Site.Send("type=17&sessionkey=" & token))
    End Sub

    <Fact>
    Public Sub SignOutByAjaxSaysWhetherASessionEnded()
        Dim token = Site.Token("carol")
        Assert.Equal("True", Site.Send("type=10&sessionkey=" & token))
        ' The second sign-out finds no session left, so the Boolean reply turns to False.
        Assert.Equal("False", Site.Send("type=10&sessionkey=" & token))
    End Sub

    <Fact>
    Public Sub ChatModesReplyWithAnEmptyObjectAndReachTheLinkServer()
        Dim token = Site.Token("alice")
        Dim replies As New List(Of String)
        Dim lines = Site.LogLines(Sub()
                                      For mode = 0 To 3
                                          replies.Add(Site.Send($"type={mode}&sessionkey={token}&touser=bob&message=hi&groupchatkey=g{mode}"))
                                      Next
                                  End Sub)
        Assert.All(replies, Sub(reply) Assert.Equal("{}", reply))
        ' Types 0 to 3 are expected in the log under the same number as their mode, with the
        ' sender taken from the session and an empty subject.
        Assert.Equal(Enumerable.Range(0, 4).Select(Function(mode) Site.Line(mode, "alice", "bob", "hi", "g" & mode, "")), lines)
    End Sub

    <Fact>
    Public Sub GroupChatInvitesDropMalformedEntries()
        ' Entries split on "|" and then on "~" into key and name; "carol" without "~", "~Carol"
        ' with no key and "carol~" with no name are all dropped, leaving two mode-2 lines whose
        ' message is the name.
        Dim lines = SentByAlice("type=104&gckey=g&users=bob~Bob|carol|~Carol|carol~|carol~Carol")
        Assert.Equal({Site.Line(2, "alice", "bob", "Bob", "g", ""), Site.Line(2, "alice", "carol", "Carol", "g", "")}, lines)
    End Sub

    <Fact>
    Public Sub GroupChatMessageGoesToEachNonEmptyUser()
        ' The empty entry between "||" yields no line.
        Dim lines = SentByAlice("type=103&gckey=g&users=bob||carol&m=hello")
        Assert.Equal({Site.Line(1, "alice", "bob", "hello", "g", ""), Site.Line(1, "alice", "carol", "hello", "g", "")}, lines)
    End Sub

    <Fact>
    Public Sub RemovalIsSentForEachReceiverAndRemovedUser()
        ' Each receiver gets one line for each removed user, receiver first: 2 × 2 = 4 lines, with
        ' empty entries skipped on both sides.
        Dim lines = SentByAlice("type=4&gckey=g&users=bob||carol&removeusers=dave||erin|")
        Assert.Equal({Site.Line(4, "alice", "bob", "dave", "g", ""), Site.Line(4, "alice", "bob", "erin", "g", ""),
                      Site.Line(4, "alice", "carol", "dave", "g", ""), Site.Line(4, "alice", "carol", "erin", "g", "")}, lines)
    End Sub

    <Fact>
    Public Sub StatusChangesShowInTheUserLists()
        Dim token = Site.Token("alice")
        For Each mode In {11, 12}
            Site.Send($"type={mode}&sessionkey={token}&status=Away{mode}")
            ' In the interpolated string "}}" is one "}", so [^}]* keeps the match inside alice's
            ' own JSON object.
            Assert.Matches($"""UserKey"":""alice""[^}}]*""UserStatus"":""Away{mode}""", Site.Send("type=102&sessionkey=" & token))
        Next
    End Sub

    <Fact>
    Public Sub AnnouncementsAndMailGoOfflineForReceiversTaggedOfflineUsers()
        ' Receivers are comma-separated, each optionally "key~tag"; only the tag Offline Users
        ' turns announce 5 into 7 and mail 6 into 8, while "Other" keeps 5, type 9 stays 9, and
        ' only the mail lines carry the subject.
        Dim lines = SentByAlice("type=5&m=news&tousers=bob,carol~Offline Users,dave~Other",
                                "type=6&m=body&tousers=bob~Offline Users,carol&subject=Hi",
                                "type=9&m=later&tousers=bob~Offline Users")
        Assert.Equal({Site.Line(5, "alice", "bob", "news", "", ""), Site.Line(7, "alice", "carol", "news", "", ""),
                      Site.Line(5, "alice", "dave", "news", "", ""), Site.Line(8, "alice", "bob", "body", "", "Hi"),
                      Site.Line(6, "alice", "carol", "body", "", "Hi"), Site.Line(9, "alice", "bob", "later", "", "")}, lines)
    End Sub

    <Fact>
    Public Sub BuzzGoesToTheUserNamed()
        ' The second query names no user and is expected to log nothing.
        Assert.Equal({Site.Line(15, "alice", "bob", "", "", "")}, SentByAlice("type=15&touser=bob", "type=15"))
    End Sub

    <Fact>
    Public Sub KeepAliveKeepsTheSessionAndSendsNothing()
        Dim token = Site.Token("alice")
        ' Keep-alive replies with an empty body, adds no log line, and leaves alice in the online
        ' list.
        Assert.Empty(Site.LogLines(Sub() Assert.Equal("", Site.Send("type=16&sessionkey=" & token))))
        Assert.Contains("alice", Site.UserKeys(Site.Send("type=102&sessionkey=" & token)))
    End Sub

    <Fact>
    Public Sub NoTypeGivesAnEmptyBodyAndABadTypeFails()
        Assert.Equal("", Site.Send("type="))
        ' A client of its own is used because Send's GetStringAsync would throw on the 500 rather
        ' than return it.
        Using client = Site.NewClient()
            Assert.Equal(HttpStatusCode.InternalServerError, client.GetAsync("SendMessage.aspx?type=x").Result.StatusCode)
        End Using
    End Sub
End Class
