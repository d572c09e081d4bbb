Imports System.IO

''' <summary>
''' Shows the text of the current folder's file named by "file" for editing; the form posts it to
''' savefile.aspx, which writes it back in the encoding found here.
''' </summary>
Public Class Editfile
    Inherits System.Web.UI.Page

    Protected FileName As String
    Protected FileText As String
    Protected Message As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        Response.Expires = -1
        Response.CacheControl = "No-cache"

        FileName = DeleteDangerouseRoots(Request.QueryString("file"))
        Dim FullName As String = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & FileName
        If File.Exists(FullName) Then
            Dim Bytes() As Byte = File.ReadAllBytes(FullName)
            Session("SK_EDIT_FILE_ENCODING") = GetEncodingForTextFile(Bytes)
            ' A byte-order mark stays in the text as its character, so saving writes it back.
            FileText = Session("SK_EDIT_FILE_ENCODING").GetString(Bytes)
        End If

        ' Shown once, like on the list.
        Message = Session("SK_ERROR_MESSAGE")
        Session("SK_ERROR_MESSAGE") = ""
    End Sub

End Class
