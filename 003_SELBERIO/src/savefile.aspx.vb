' Saves text posted from the file editor back over an existing file in the user's current folder,
' then redirects to Editfile.aspx with a status message in Session("SK_ERROR_MESSAGE"). The target
' path is built from the session root, the session directory and the sanitised posted file name.
' When the folder has a quota, the new content must fit before the file is written.
Imports System.IO
Imports System.Web.UI
Imports System.DirectoryServices
Imports System.Text
Imports System.Web.Mail
Imports dzlib.CDZIPLib


Public Class Savefile
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then Response.Redirect("logoff.aspx")
        ' Without modify rights the page stops here, so nothing is written and no redirect is
        ' sent.
        If Not Session("SK_CURRENT_FOLDER").CanModify Then Exit Sub

        Response.Expires = -1
        Response.CacheControl = "No-cache"

        Dim fPath As String = DeleteDangerouseRoots(Request.Form("file"))
        Dim fileName As String = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & fPath
        Dim text As String = Request.Form("textfield")

        If File.Exists(fileName) = False Then
            Session("SK_ERROR_MESSAGE") = "<img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & _
            String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_NOT_FOUND"), Server.HtmlEncode(fPath))
        Else
            Dim usedsize As Double

            If Session("SK_CURRENT_FOLDER").Quota <> 0 Then
                Try
                    Dim fi As New FileInfo(fileName)
                    ' Used space excludes the file being replaced, because its old contents are
                    ' about to be overwritten.
                    usedsize = GetItemSize(Session("SK_ROOT")) - fi.Length
                Catch ex As Exception
                    Session("SK_ERROR_MESSAGE") = "<img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & _
                    Session("SK_LANGUAGE").GetText("COMMON", "CANT_GET_SIZE_OF_ROOT") & _
                    Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                    Response.Redirect("Editfile.aspx?file=" & Server.UrlEncode(fPath))
                End Try
            End If

            ' A quota of zero means no limit. Otherwise the save needs usedsize plus the text's
            ' character count to stay strictly below the quota. For example, with quota 1000, root
            ' size 900 and file size 100, usedsize is 800: 150 characters give 950 and are saved,
            ' while 200 characters give exactly 1000 and are rejected.
            If Session("SK_CURRENT_FOLDER").Quota = 0 Or Not Session("SK_CURRENT_FOLDER").Quota = 0 And usedsize + text.Length < Session("SK_CURRENT_FOLDER").Quota Then

                Dim stream As FileStream
                Try
                    stream = New FileStream(fileName, FileMode.Open, FileAccess.Write)

                    Dim utfbytes() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
                    ' The posted text is re-encoded from UTF-8 into the encoding stored in
                    ' Session("SK_EDIT_FILE_ENCODING").
                    Dim bytes() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, CType(Session("SK_EDIT_FILE_ENCODING"), System.Text.Encoding), utfbytes)
                    stream.Write(bytes, 0, bytes.Length)
                    ' FileMode.Open does not truncate the file, so this drops leftover old bytes.
                    ' Writing 300 bytes over a 500-byte file would otherwise leave the last 200
                    ' old bytes.
                    stream.SetLength(bytes.Length)

                    Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("SAVEFILE", "SAVED")
                Catch ex As Exception
                    Session("SK_ERROR_MESSAGE") = "<img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & _
                     String.Format(Session("SK_LANGUAGE").GetText("SAVEFILE", "DONT_HAVE_PERMISSIONS"), Server.HtmlEncode(fPath)) & _
                    Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                Finally
                    If Not stream Is Nothing Then
                        stream.Close()
                    End If
                End Try
            Else
                Session("SK_ERROR_MESSAGE") = "<img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & _
                    Session("SK_LANGUAGE").GetText("SAVEFILE", "MORE_THAN_QUOTA")
            End If
        End If

        ' Every branch that gets this far, including the error branches, returns to the editor.
        Response.Redirect("Editfile.aspx?file=" & Server.UrlEncode(fPath))
    End Sub


End Class
