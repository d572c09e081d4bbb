Imports System.IO
Imports garmeTix

Public Class Ftpdownload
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
        'Put user code to initialize the page here

        If Session("SK_ROOT") = "" Then
            ' Redirect ends the response here, so nothing below runs without a root folder.
            Response.Redirect("logoff.aspx")
        End If

        Response.Expires = -1
        Response.CacheControl = "No-cache"

        ' With FTP transfers off, the page stops here and never redirects to the file list.
        If USE_FTP_UPLOAD_DOWNLOAD = False Then Exit Sub

        Session("SK_ERROR_MESSAGE") = ""
        Dim strError As String
        Dim ind As Integer = 0
        Dim filename As String

        Dim rnd As New Random
        ' Random.Next excludes its upper bound, so the value lies in 1 to Integer.MaxValue - 1.
        ' The same number goes to the transfer and to the list page.
        Dim rndl As Integer = rnd.Next(1, Integer.MaxValue)
        Dim fromdir As String = FTPROOT & "/SELBERIO"
        Dim todir As String = TEMPDIR & Session("SK_TEMP_IND")

        Try
            ' A failed clear is ignored, so the transfer and copies still run into whatever the
            ' folder holds.
            ClearFolder(todir)
        Catch ex As Exception
        End Try

        FTPUploadDownload(False, fromdir, Session("SK_TEMP_IND"), rndl, todir, strError)
        Session("SK_ERROR_MESSAGE") &= strError
        ' Fields are read as id0, id1 and so on, and the first missing or empty one ends the loop.
        ' Only "1" marks a ticked entry.
        While Request.Form("id" & ind) <> ""
            If Request.Form("id" & ind) = "1" Then
                filename = DeleteDangerouseRoots(Request.Form("i" & ind))

                'Download directory
                If Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & filename) Then
                    Try
                        CopyFolder(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & filename, todir & "\" & filename, False)
                    Catch ex As Exception
                        Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("COMMON", "ERROR_WHILE_COPYING"), filename) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                    End Try
                Else
                    'If not directory, download file
                    If File.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & filename) Then
                        Try
                            ' File.Copy does not overwrite, so a name already in the folder is
                            ' reported as a copy error.
                            File.Copy(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & filename, todir & "\" & filename)
                        Catch ex As Exception
                            Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("COMMON", "ERROR_WHILE_COPYING"), filename) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                        End Try
                    End If
                End If
            End If
            ind = ind + 1
        End While
        Response.Redirect("list.aspx?RNDIND=" & rndl)
    End Sub

End Class
