' Serves AJAX-style requests for a chat client: Page_Load reads the numeric "type" query value,
' maps it onto the page's LS_MODE enum and dispatches to one handler per request. Handlers read
' their arguments from Request (session key, recipients, message text, group chat key), split
' multi-recipient lists on "," "|" or "~", and hand each resulting message to LSPro.SendMessage.
' Query handlers and some send handlers write a JSON or plain string through WriteContent, which
' ends the response, so at most one such write happens per request.
Option Infer On

Public Class SendMessage
    Inherits System.Web.UI.Page
    Public Enum LS_MODE As UShort
        Chat = 0
        GroupChat = 1
        GroupChatInvite = 2
        GroupUserAdd = 3
        GroupUserRemove = 4
        Announcement = 5
        Mail = 6
        OfflineAnnouncement = 7
        OfflineMail = 8
        OfflineMessage = 9
        Logout = 10
        ChangeStatus = 11
        ChangePersonalStatus = 12
        ChangeGroup = 13
        ChangeName = 14
        Buzz = 15
        NoOperation = 16
        UserCount = 17
        OfflineUsers = 101
        OnlineUsers = 102
        SendGCMessage = 103
        SendGCInvite = 104
    End Enum

    ''' <summary>
    ''' A missing or empty "type" returns without doing anything. Mode values with no case here
    ''' (OfflineAnnouncement, OfflineMail, OfflineMessage's siblings ChangeGroup and ChangeName)
    ''' fall through the Select and nothing is sent or written by this code.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(Request("type")) Then Return
        Dim mode As LS_MODE = CType(CUShort(Request("type")), LS_MODE)
        Select Case mode
            Case LS_MODE.OnlineUsers
                GetOnlineUsers()
            Case LS_MODE.OfflineUsers
                GetOfflineUsers()
            Case LS_MODE.Logout
                Logout()
            Case LS_MODE.GroupChat, LS_MODE.Chat, LS_MODE.GroupChatInvite, LS_MODE.GroupUserAdd
                SendInviteMessage(mode)
            Case LS_MODE.SendGCInvite
                SendGCInvite()
            Case LS_MODE.SendGCMessage
                SendGCMessage()
            Case LS_MODE.GroupUserRemove
                SendGUserRemoveMessage()
            Case LS_MODE.ChangeStatus, LS_MODE.ChangePersonalStatus
                SendStatus(mode)
            Case LS_MODE.Announcement, LS_MODE.OfflineMessage, LS_MODE.Mail
                SendMessages(mode)
            Case LS_MODE.Buzz
                SendBuzz(mode)
            Case LS_MODE.NoOperation
                SendNoOperation()
            Case LS_MODE.UserCount
                GetOnlineUserCount()

        End Select
    End Sub

    Private Sub SendNoOperation()
        Dim key As String = Convert.ToString(Request("sessionkey"))
        LSPro.SendMessage(key, Commands.LS_MODE.NOOP, String.Empty)
    End Sub
    ''' <summary>
    ''' Sends nothing when "touser" is missing or empty, so a buzz always has a single explicit
    ''' target.
    ''' </summary>
    Private Sub SendBuzz(ByVal type As Commands.LS_MODE)
        Dim toUser As String = Convert.ToString(Request("touser"))
        Dim key As String = Convert.ToString(Request("sessionkey"))
        If Not (String.IsNullOrEmpty(toUser)) Then
            LSPro.SendMessage(key, type, toUser, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' "tousers" is a comma-separated list in which each entry may carry a "~" suffix naming its
    ''' group. For "bob~Offline Users" with the announcement mode the entry is sent as OFFLINE_ANN
    ''' to "bob". With the mail mode it is sent as OFFLINE_MAIL. Any other suffix keeps the
    ''' requested mode.
    ''' </summary>
    Private Sub SendMessages(ByVal type As Commands.LS_MODE)
        Dim toUsers As String = Convert.ToString(Request("tousers"))
        Dim message As String = Convert.ToString(Request("m"))
        Dim key As String = Convert.ToString(Request("sessionkey"))
        Dim subject As String = Convert.ToString(Request("subject"))
        If Not (String.IsNullOrEmpty(toUsers)) Then
            Dim receivers As String() = Split(toUsers, ",")
            For Each toUser In receivers
                ' The mode is reset per recipient so an offline switch for one entry does not
                ' carry over to later entries.
                Dim sendType As Commands.LS_MODE = type
                If (toUser.Contains("~")) Then
                    Dim offlinestr As String() = Split(toUser, "~")
                    If offlinestr.Length >= 1 Then
                        toUser = offlinestr(0)
                        ' Split on a string containing "~" yields at least two elements, so index
                        ' 1 exists here.
                        Dim offline As Boolean = offlinestr(1) = "Offline Users"
                        If Not String.IsNullOrEmpty(offlinestr(0)) Then
                            Select Case sendType
                                Case Commands.LS_MODE.ANNOUNCE_MSG
                                    If (Not offline) Then
                                        Exit Select
                                    End If
                                    sendType = Commands.LS_MODE.OFFLINE_ANN
                                Case Commands.LS_MODE.MAIL_MSG
                                    If (offline) Then
                                        sendType = Commands.LS_MODE.OFFLINE_MAIL
                                    End If
                            End Select
                        End If
                    End If

                End If
                ' A subject, when given, selects the longer SendMessage overload. Otherwise the
                ' shorter one is used and no subject is passed.
                If String.IsNullOrEmpty(subject) Then
                    LSPro.SendMessage(key, sendType, toUser, message)
                Else
                    LSPro.SendMessage(key, sendType, toUser, message, String.Empty, subject)
                End If

            Next
        End If
    End Sub
    Private Sub SendStatus(ByVal type As LS_MODE)
        Dim key As String = Convert.ToString(Request("sessionkey"))
        Dim status As String = Convert.ToString(Request("status"))
        LSPro.SendMessage(key, type, status)
    End Sub
    ''' <summary>
    ''' Sends one removal notice for every pairing of a group member with a removed user. For
    ''' example, users "a|b" and removeusers "c|d" produce four calls: (a,c), (a,d), (b,c), (b,d).
    ''' Empty segments from leading, trailing or doubled pipes are skipped on both sides.
    ''' </summary>
    Private Sub SendGUserRemoveMessage()
        Dim users As String = Convert.ToString(Request("users"))
        Dim userArray As String() = Split(users, "|")
        Dim key As String = Convert.ToString(Request("sessionkey"))
        Dim gckey As String = Convert.ToString(Request("gckey"))
        Dim removeUsersArray As String() = Split(Convert.ToString(Request("removeusers")), "|")
        For Each user As String In userArray
            If Not (String.IsNullOrEmpty(user)) Then
                For Each removeuser In removeUsersArray
                    If Not (String.IsNullOrEmpty(removeuser)) Then
                        LSPro.SendMessage(key, Commands.LS_MODE.GUSER_RPLY, user, removeuser, gckey, "")
                    End If
                Next
            End If

        Next
    End Sub
    ''' <summary>
    ''' Fans one message out to each non-empty pipe-separated user, all tagged with the same group
    ''' chat key.
    ''' </summary>
    Private Sub SendGCMessage()
        Dim users As String = Convert.ToString(Request("users"))
        Dim message As String = Convert.ToString(Request("m"))
        Dim userArray As String() = Split(users, "|")
        Dim key As String = Convert.ToString(Request("sessionkey"))
        Dim gckey As String = Convert.ToString(Request("gckey"))
        For Each user As String In userArray
            If Not (String.IsNullOrEmpty(user)) Then
                LSPro.SendMessage(key, Commands.LS_MODE.GCHAT_MSG, user, message, gckey, "")
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each pipe-separated entry must be "first~second" with both parts non-empty. Entries without
    ''' a "~" or with an empty side are skipped silently.
    ''' </summary>
    Private Sub SendGCInvite()
        Dim users As String = Convert.ToString(Request("users"))
        Dim gckey As String = Convert.ToString(Request("gckey"))
        Dim key As String = Convert.ToString(Request("sessionkey"))
        Dim userarray As String() = Split(users, "|")
        Dim infoArray As String()
        For Each user As String In userarray
            infoArray = Split(user, "~")
            If infoArray.Length > 1 AndAlso (Not String.IsNullOrEmpty(infoArray(0)) And Not String.IsNullOrEmpty(infoArray(1))) Then
                LSPro.SendMessage(key, Commands.LS_MODE.GINVITE, infoArray(0), infoArray(1), gckey, "")
            End If
        Next
    End Sub

    Private Sub Logout()
        WriteContent(CStr(LSPro.Logout(Request("sessionkey"))))
    End Sub

    Private Sub GetOnlineUsers()
        ' Val returns 0 for a missing or non-numeric value and reads only a leading number, so
        ' "pindex=3x" becomes 3 and an absent "psize" becomes 0.
        WriteContent(JsonSerialize(LSPro.GetOnlineUsers(Request("sessionkey"), CInt(Val(Request("pindex"))), CInt(Val(Request("psize"))))))
    End Sub
    Private Sub GetOnlineUserCount()
        WriteContent(CStr(LSPro.GetOnlineUserCount(Request("sessionkey"))))
    End Sub

    Private Sub GetOfflineUsers()
        WriteContent(JsonSerialize(LSPro.GetOfflineUsers(Request("sessionkey"))))
    End Sub


    ''' <summary>
    ''' A missing "groupchatkey" becomes an empty string before the call. The reply is always "{}",
    ''' whatever SendMessage does.
    ''' </summary>
    Private Sub SendInviteMessage(ByVal type As LS_MODE)
        Dim gckey As String = Request("groupchatkey")
        If (gckey Is Nothing) Then
            gckey = String.Empty
        End If
        LSPro.SendMessage(Request("sessionkey"), type, Request("touser"), Request("message"), gckey, "")
        WriteContent("{}")
    End Sub
    ''' <summary>
    ''' Response.End stops page processing after the write, so no page markup follows the JSON and
    ''' no later handler code runs.
    ''' </summary>
    Private Sub WriteContent(ByVal content As String)
        Response.ContentType = "application/json"
        Response.Write(content)
        Response.End()
    End Sub
    ''' <summary>
    ''' A Nothing result is written as "{}" rather than the serializer's null output, so the client
    ''' always receives an object.
    ''' </summary>
    Private Function JsonSerialize(ByVal content As Object) As String
        If content Is Nothing Then Return "{}"
        Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
        Return serializer.Serialize(content)
    End Function

End Class
