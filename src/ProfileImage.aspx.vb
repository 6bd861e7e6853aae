Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Web

Public Class ProfileImage
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Serves the image that Default.aspx requests. It streams the stored photo when token, key and
    ''' photo are all present, and otherwise a gender-based GIF.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim img As Image = Nothing
        Dim format As ImageFormat = ImageFormat.Jpeg
        Dim hasPhoto As Boolean
        Dim contentType As String = "image/jpeg"

        ' Without both AccessToken and userkey, no photo lookup is made and the default image is
        ' used.
        If Not String.IsNullOrEmpty(Request("AccessToken")) AndAlso Not String.IsNullOrEmpty(Request("userkey")) Then
            Dim photoData = GetUserPhoto(Request("AccessToken"), Request("userkey"))

            If photoData IsNot Nothing Then
                img = Image.FromStream(New MemoryStream(photoData))
                hasPhoto = True
            End If
        End If


        If Not hasPhoto Then
            Dim userInfo = GetUser(Request("AccessToken"), Request("userkey"))
            Dim imageFileName = "male_big.gif"

            ' Only Female selects the female image. Any other gender, or no user at all, gives
            ' male_big.gif.
            If userInfo IsNot Nothing AndAlso userInfo.Gender = Gender.Female Then imageFileName = "female_big.gif"

            format = ImageFormat.Gif
            contentType = "image/gif"

            ' MapPath(".") gives this page's folder, so the file is looked up in images/ beneath
            ' it.
            img = Image.FromFile(Path.Combine(Server.MapPath("."), String.Format("images/{0}", imageFileName)))
        End If

        ' Finally disposes the image even if saving to the output stream throws.
        Try
            img.Save(Response.OutputStream, format)
            Response.ContentType = contentType
        Finally
            img.Dispose()
        End Try
    End Sub

    Private Function GetUser(ByVal accessToken As String, ByVal userkey As String) As User
        ' Keys are per user, so userkey 42 gives "OMUser_42". The lambda hands the LSPro call to
        ' the cache manager rather than calling it directly.
        Dim key = String.Format("OMUser_{0}", userkey)

        Dim cacheManager As ICacheManager = New MemoryCacheManager()

        Return cacheManager.Get(key, Function() LSPro.GetUser(accessToken, userkey))
    End Function

    Private Function GetUserPhoto(ByVal accessToken As String, ByVal userkey As String) As Byte()
        ' The different prefix keeps photo entries apart from user entries for the same userkey.
        Dim key = String.Format("OMUserPhoto_{0}", userkey)

        Dim cacheManager As ICacheManager = New MemoryCacheManager()

        Return cacheManager.Get(key, Function() LSPro.GetUserPhoto(accessToken, userkey))
    End Function

    ''' <summary>
    ''' Overwrites FilePath with the raw bytes, and a Nothing array returns without creating a file.
    ''' </summary>
    Public Sub ConvertBytesToImageFile(ByVal ImageData As Byte(), ByVal FilePath As String)
        If ImageData Is Nothing Then
            Return
        End If
        Try
            Using fls As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                Using bwr As New BinaryWriter(fls)
                    bwr.Write(ImageData)
                    bwr.Flush()
                    fls.Dispose()
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
