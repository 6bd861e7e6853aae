Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Encrypts the password that the remember-me cookie keeps. The cipher is the framework's data protection,
''' whose key the system keeps for the user that runs the site, so no key is written here and the text
''' still decrypts after a restart. The encrypted text is URL-token base64, safe in a cookie.
''' </summary>
Public Class Crypt
    Public Function encrypt(ByVal text As String) As String
        Return HttpServerUtility.UrlTokenEncode(ProtectedData.Protect(Encoding.UTF8.GetBytes(text), Nothing, DataProtectionScope.CurrentUser))
    End Function

    Public Function decrypt(ByVal text As String) As String
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(HttpServerUtility.UrlTokenDecode(text), Nothing, DataProtectionScope.CurrentUser))
    End Function
End Class
