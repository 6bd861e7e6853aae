''' <summary>
''' Ends the session named by sessionkey, then sends the browser to Login.aspx.
''' </summary>
Public Class Logout
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LSPro.Logout(Request("sessionkey"))
        Response.Redirect("Login.aspx")
    End Sub

End Class
