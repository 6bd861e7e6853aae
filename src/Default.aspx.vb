Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Text

Public Class Default_
    Inherits System.Web.UI.Page

#Region "Methods"

    ''' <summary>
    ''' Login.aspx posts the login result's properties here as form fields, and Request(...) reads
    ''' each value from either the query string or the form. The handler fills the photo, sign-out
    ''' and company literals, then emits a startup script that passes the user to the client-side
    ''' WEBACTION and UserCollection objects.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()

        Dim accessToken As String = Request("AccessToken")
        Dim userKey As String = Request("UserKey")
        Dim groupName As String = Request("GroupName")
        Dim displayName As String = Request("DisplayName")
        Dim genderText As String = Request("Gender")

        Dim userData = New With {.AccessToken = accessToken, .DisplayName = displayName, .UserKey = userKey, .GroupName = groupName, .Gender = genderText, .UserStatus = String.Empty}

        Dim sb As StringBuilder = New StringBuilder()
        ' Token and key are URL-encoded as query values first, then the whole URL is
        ' attribute-encoded because it sits inside a single-quoted src attribute pointing at
        ' ProfileImage.aspx.
        litPhoto.Text = "<img src='" & HttpUtility.HtmlAttributeEncode("ProfileImage.aspx?AccessToken=" & HttpUtility.UrlEncode(accessToken) & "&userkey=" & HttpUtility.UrlEncode(userKey)) & "' />"

        litLogOut.Text = String.Format("<a tabindex=""-1"" href=""javascript:WEBACTION.logout(true);"">Sign Out</a>", accessToken)

        Try
            ' Any exception from the company lookup is caught, so the literal keeps its default
            ' and the rest of the page still renders.
            litCompanyName.Text = LSPro.GetCompanyName(accessToken)
        Catch ex As Exception

        End Try

        sb.Append("<script>$(document).ready(function(){")
        sb.AppendFormat("WEBACTION.EncKey=""{0}"";", HttpUtility.JavaScriptStringEncode(accessToken))
        sb.AppendFormat("WEBACTION.UserKey=""{0}"";", HttpUtility.JavaScriptStringEncode(userKey))
        ' The display name is HTML-encoded because .html() inserts markup, then JS-string-encoded
        ' for the quoted literal, so "A<b" arrives as the text A&lt;b.
        sb.AppendFormat("$(""#userkey"").html(""{0}"");", HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(displayName)))
        sb.Append("WEBACTION.showUser();")
        ' The serializer turns the anonymous object into a JSON object literal with these property
        ' names, and UserStatus becomes "".
        sb.AppendFormat("var data={0};", serializer.Serialize(userData))
        sb.AppendFormat("data.UserKey=""{0}"";", HttpUtility.JavaScriptStringEncode(userKey))
        sb.Append("UserCollection.addUser(data);")
        sb.Append("WEBACTION.displayUser(data,true);")
        sb.Append("WEBACTION.init();")
        sb.Append("});</script>")
        litScript.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' PreInit runs before Load, so a request without AccessToken is redirected to Login.aspx and
    ''' Load's work never starts.
    ''' </summary>
    Protected Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
        If String.IsNullOrEmpty(Request("AccessToken")) Then
            Response.Redirect("Login.aspx")
        End If
    End Sub

#End Region

End Class
