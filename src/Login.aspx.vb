Imports System.Reflection
Imports System.Web.HttpCookie
Imports System.Text

Public Class Login
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Collects messages as HTML fragments ending in &lt;br/&gt;, and an empty value means no error
    ''' has been found.
    ''' </summary>
    Public _ErrorMessage As String = String.Empty

#Region "Methods"


    ''' <summary>
    ''' A first GET only prefills the form from the remember-me cookie. A postback validates, logs
    ''' in and, on success, answers with a self-submitting form that posts to Default.aspx.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ocrypt As New Crypt

        If Not Page.IsPostBack Then
            Dim cookie_authentication As HttpCookie = Request.Cookies.[Get]("OMBROAUTH")
            If cookie_authentication IsNot Nothing Then
                UserKey.Text = cookie_authentication.Values("OMBROUSERNAME")
                Password.Text = ocrypt.decrypt(cookie_authentication.Values("OMBROPASSWORD"))
                hdnpasswordlength.Value = Password.Text.Length
                chkRememberMe.Checked = True
            End If

        Else
            ' The incoming cookie is expired on the response but is still readable from Request
            ' below. It is gone from the browser unless RememberMe issues a new one after a
            ' successful login.
            CleanCookie()
            If String.IsNullOrEmpty(UserKey.Text) Then
                _ErrorMessage &= "Username is required<br/>"
            End If

            If String.IsNullOrEmpty(Password.Text) Then
                _ErrorMessage &= "Password is required<br/>"
            End If

            Dim cookie_authentication As HttpCookie = Request.Cookies.[Get]("OMBROAUTH")
            ' If the user kept the remembered password (hidden flag "false") and the box holds
            ' asterisks, the real password is decrypted from the cookie before logging in.
            If cookie_authentication IsNot Nothing And chkRememberMe.Checked = True AndAlso (hdnpasswordchange.Value = "false" And Password.Text.Contains("*")) Then
                Password.Text = ocrypt.decrypt(cookie_authentication.Values("OMBROPASSWORD"))
            End If

            If String.IsNullOrEmpty(_ErrorMessage) Then
                ' A Nothing result is reported as the link server not being connected, which is
                ' separate from a non-Success status.
                Dim loginResult As OMLogin = LSPro.Login(UserKey.Text, Password.Text)

                'login success
                If loginResult IsNot Nothing Then
                    If loginResult.Status = LoginStatus.Success Then
                        'Save login credential as cookies
                        RememberMe()
                        Dim s As New StringBuilder
                        s.Append("<html><body><form id=""f"" name=""f"" action=""Default.aspx"" method=""post"">")

                        ' Each public property of the result becomes a hidden field named after
                        ' it. Default.aspx reads AccessToken, UserKey, GroupName, DisplayName and
                        ' Gender by those names, so renaming a property changes what it receives.
                        Dim objType = loginResult.GetType()
                        Dim pInfo As PropertyInfo
                        For Each pInfo In objType.GetProperties
                            s.AppendFormat("<input type=hidden name=""{0}"" value=""{1}"" />", pInfo.Name, HttpUtility.HtmlEncode(pInfo.GetValue(loginResult, Nothing)))
                        Next
                        s.Append("</form>")

                        s.Append("<script>document.getElementById(""f"").submit();</script>")

                        Response.Write(s.ToString())
                        ' Ending the response keeps the page's normal markup from following the
                        ' posting form.
                        Response.End()
                    Else
                        _ErrorMessage = "Invalid Login"

                    End If
                Else
                    _ErrorMessage = "Link server not connected"
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' auto login with query username pwd
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AutoLogin() As Boolean

        Dim username As String = Request("u")
        Dim userPassword As String = Request("p")

        ' Both u and p must be non-empty. Otherwise the text boxes are untouched and False is
        ' returned.
        If Not String.IsNullOrEmpty(username) AndAlso Not String.IsNullOrEmpty(userPassword) Then
            UserKey.Text = username
            Password.Text = userPassword

            Dim loginResult As OMLogin = LSPro.Login(UserKey.Text, Password.Text)

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Clean cookie
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CleanCookie()
        Dim myCookie As System.Web.HttpCookie
        Dim days As Integer = -1

        ' Attempt to exipre the cookie
        myCookie = Request.Cookies.[Get]("OMBROAUTH")

        If myCookie IsNot Nothing Then
            ' An expiry one day in the past makes the browser delete the cookie when it receives
            ' the response.
            myCookie.Expires = DateTime.Now.AddDays(days)
            Response.Cookies.Add(myCookie)
        End If
    End Sub

    ''' <summary>
    ''' save login credential
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RememberMe()
        ' A cookie is issued only when the box is checked and both fields are filled. The password
        ' is stored through Crypt.encrypt, and Page_Load reads it back with decrypt. HttpOnly
        ' hides it from scripts, and Secure follows the current connection.
        If chkRememberMe.Checked AndAlso (Not String.IsNullOrEmpty(UserKey.Text) And Not String.IsNullOrEmpty(Password.Text)) Then
            Dim authentication_cookie = New System.Web.HttpCookie("OMBROAUTH")
            Dim ocrypt As New Crypt
            authentication_cookie.Values.Add("OMBROUSERNAME", UserKey.Text)
            authentication_cookie.Values.Add("OMBROPASSWORD", ocrypt.encrypt(Password.Text))
            authentication_cookie.HttpOnly = True
            authentication_cookie.Secure = Request.IsSecureConnection
            Response.Cookies.Add(authentication_cookie)
        End If
    End Sub


#End Region

End Class
