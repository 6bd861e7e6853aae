' Stand-in for the link server, the messaging server that the site signs users in at, which can't be had
' here. It is the server's client and the server at once, in process. The company name and the accounts
' come from the data file that appSettings "LSPro.DataFile" names; sessions and statuses live in memory;
' every other message it accepts is appended as one line to the log that "LSPro.MessageLog" names.
' Relative paths are taken from the site's root.

Public Module LSPro
    ' access token -> user key; a user holds one session at a time
    Private ReadOnly Sessions As New Dictionary(Of String, String)
    ' user key -> status
    Private ReadOnly Statuses As New Dictionary(Of String, String)

    Private Function Setting(name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings(name))
    End Function

    Private Function Data() As XElement
        Return XElement.Load(Setting("LSPro.DataFile"))
    End Function

    Private Function FindAccount(userKey As String) As XElement
        Return Data().<user>.FirstOrDefault(Function(account) account.@key = userKey)
    End Function

    Private Function SessionUser(sessionKey As String) As String
        Dim userKey As String = Nothing
        SyncLock Sessions
            Sessions.TryGetValue(If(sessionKey, ""), userKey)
        End SyncLock
        Return userKey
    End Function

    Private Function ToUser(account As XElement) As User
        Dim status As String = Nothing
        SyncLock Sessions
            Statuses.TryGetValue(account.@key, status)
        End SyncLock
        Return New User With {.UserKey = account.@key, .DisplayName = account.@name, .GroupName = account.@group,
                              .Gender = [Enum].Parse(GetType(Gender), account.@gender), .UserStatus = If(status, "")}
    End Function

    ''' <summary>The accounts whose online state is the one asked for, or Nothing for an unknown session.</summary>
    Private Function Users(sessionKey As String, online As Boolean) As IEnumerable(Of User)
        If SessionUser(sessionKey) Is Nothing Then Return Nothing
        Dim onlineKeys As HashSet(Of String)
        SyncLock Sessions
            onlineKeys = New HashSet(Of String)(Sessions.Values)
        End SyncLock
        Return Data().<user>.Where(Function(account) onlineKeys.Contains(account.@key) = online).Select(AddressOf ToUser)
    End Function

    ''' <summary>Opens a session; Nothing when the server can't be reached (its data file can't be read).</summary>
    Public Function Login(userKey As String, password As String) As OMLogin
        Dim account As XElement
        Try
            account = FindAccount(userKey)
        Catch ex As IOException
            Return Nothing
        End Try
        If account Is Nothing OrElse account.@password <> password Then Return New OMLogin With {.Status = LoginStatus.Failed}

        Dim token = Guid.NewGuid().ToString("N")
        SyncLock Sessions
            For Each earlier In Sessions.Where(Function(session) session.Value = account.@key).ToList()
                Sessions.Remove(earlier.Key)
            Next
            Sessions(token) = account.@key
        End SyncLock
        Dim user = ToUser(account)
        Return New OMLogin With {.Status = LoginStatus.Success, .AccessToken = token, .UserKey = user.UserKey,
                                 .DisplayName = user.DisplayName, .GroupName = user.GroupName, .Gender = user.Gender}
    End Function

    ''' <summary>Ends the session: True, or False when there was none.</summary>
    Public Function Logout(sessionKey As String) As Boolean
        SyncLock Sessions
            Return Sessions.Remove(If(sessionKey, ""))
        End SyncLock
    End Function

    Public Function GetCompanyName(accessToken As String) As String
        If SessionUser(accessToken) Is Nothing Then Return Nothing
        Return Data().@company
    End Function

    Public Function GetUser(accessToken As String, userKey As String) As User
        If SessionUser(accessToken) Is Nothing Then Return Nothing
        Dim account = FindAccount(userKey)
        Return If(account Is Nothing, Nothing, ToUser(account))
    End Function

    ''' <summary>The bytes of the user's photo file (named beside the data file), or Nothing.</summary>
    Public Function GetUserPhoto(accessToken As String, userKey As String) As Byte()
        If SessionUser(accessToken) Is Nothing Then Return Nothing
        Dim account = FindAccount(userKey)
        If account Is Nothing OrElse account.@photo Is Nothing Then Return Nothing
        Return File.ReadAllBytes(Path.Combine(Path.GetDirectoryName(Setting("LSPro.DataFile")), account.@photo))
    End Function

    ''' <summary>The online users, one page of them (page size 0: all); Nothing for an unknown session.</summary>
    Public Function GetOnlineUsers(sessionKey As String, pageIndex As Integer, pageSize As Integer) As List(Of User)
        Dim online = Users(sessionKey, True)
        If online Is Nothing Then Return Nothing
        If pageSize > 0 Then online = online.Skip(pageIndex * pageSize).Take(pageSize)
        Return online.ToList()
    End Function

    Public Function GetOfflineUsers(sessionKey As String) As List(Of User)
        Return Users(sessionKey, False)?.ToList()
    End Function

    Public Function GetOnlineUserCount(sessionKey As String) As Integer
        Return If(Users(sessionKey, True)?.Count(), 0)
    End Function

    Public Sub SendMessage(sessionKey As String, mode As Commands.LS_MODE, message As String)
        SendMessage(sessionKey, mode, "", message, "", "")
    End Sub

    Public Sub SendMessage(sessionKey As String, mode As Commands.LS_MODE, toUser As String, message As String)
        SendMessage(sessionKey, mode, toUser, message, "", "")
    End Sub

    ''' <summary>
    ''' Takes a message from a live session: NOOP only keeps the session, the two status modes set the
    ''' sender's status, and every other mode is appended to the message log as one tab-separated line:
    ''' mode, from, to, message, group chat key, subject.
    ''' </summary>
    Public Sub SendMessage(sessionKey As String, mode As Commands.LS_MODE, toUser As String, message As String, groupChatKey As String, subject As String)
        Dim from = SessionUser(sessionKey)
        If from Is Nothing Then Return
        Select Case mode
            Case Commands.LS_MODE.NOOP
            Case Commands.LS_MODE.CHANGE_STATUS, Commands.LS_MODE.CHANGE_PSTATUS
                SyncLock Sessions
                    Statuses(from) = message
                End SyncLock
            Case Else
                SyncLock Sessions
                    File.AppendAllText(Setting("LSPro.MessageLog"), String.Join(vbTab, CInt(mode), from, toUser, message, groupChatKey, subject) & vbLf)
                End SyncLock
        End Select
    End Sub
End Module
