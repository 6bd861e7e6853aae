' Stand-in for the link server's client library: the types that the pages use, shaped as they read them.

Namespace Commands
    ''' <summary>
    ''' The message modes, each at the value of the SendMessage.LS_MODE mode it stands for: the pages hand
    ''' those values straight in.
    ''' </summary>
    Public Enum LS_MODE As UShort
        GCHAT_MSG = 1
        GINVITE = 2
        GUSER_RPLY = 4
        ANNOUNCE_MSG = 5
        MAIL_MSG = 6
        OFFLINE_ANN = 7
        OFFLINE_MAIL = 8
        CHANGE_STATUS = 11
        CHANGE_PSTATUS = 12
        NOOP = 16
    End Enum
End Namespace

Public Enum Gender
    Male
    Female
End Enum

Public Enum LoginStatus
    Success
    Failed
End Enum

Public Class OMLogin
    Public Property Status As LoginStatus
    Public Property AccessToken As String
    Public Property UserKey As String
    Public Property DisplayName As String
    Public Property GroupName As String
    Public Property Gender As Gender
End Class

Public Class User
    Public Property UserKey As String
    Public Property DisplayName As String
    Public Property GroupName As String
    Public Property Gender As Gender
    Public Property UserStatus As String
End Class
