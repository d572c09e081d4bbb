''' <summary>
''' The address Upload.aspx posts to. UploadModule has already read the request and written each
''' file to the temp folder under Files(guid). A file goes into the current folder when the
''' folder's rules allow it; otherwise it is deleted and the reason is added to the messages.
''' Then the list is shown.
''' </summary>
Public Class netupload
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        Response.Expires = -1
        Response.CacheControl = "No-cache"

        Dim guid As String = Request.QueryString("guid")
        Dim Folder As Object = Session("SK_CURRENT_FOLDER")
        Dim Text As Object = Session("SK_LANGUAGE")
        Text.SetPage("NETUPLOAD")
        Dim RootSize As Double
        If Folder.Quota <> 0 Then RootSize = GetItemSize(Session("SK_ROOT"))

        If Not Files(guid) Is Nothing Then
            For Each UpFile As JaltaTro.FileUpload.File In Files(guid)
                Dim Name As String = GetName(UpFile.FileName)
                Dim Reason As String = ""
                If Not Folder.CanUpload Then
                    Reason = "CANT_UPLOAD"
                ElseIf IsUnuploaded(Name, Folder.Unuploaded) Then
                    Reason = "CANT_USE_EXT"
                ElseIf Folder.Maxfilesize <> 0 And UpFile.ContentLength > Folder.Maxfilesize Then
                    Reason = "MORE_THAN_MAXFILESIZE"
                ElseIf Folder.Quota <> 0 And RootSize + UpFile.ContentLength >= Folder.Quota Then
                    Reason = "MORE_THAN_QUOTA"
                End If

                If Name = "" Then
                    ' An empty file field comes as a part with an empty name and no data.
                    UpFile.Delete()
                ElseIf Reason = "" Then
                    Dim Path As String = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & Name
                    Try
                        UpFile.SaveAs(Path)
                        RootSize += UpFile.ContentLength
                        Session("SK_LOGS").Add(New Log(DateTime.Now.ToLongTimeString, Session("SK_USER_NAME"), "UPLOAD", Path))
                    Catch ex As Exception
                        Session("SK_ERROR_MESSAGE") &= SmallErrorHTML & String.Format(Text.GetText("CANT_SAVE"), Name) & _
                            Text.GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                        UpFile.Delete()
                    End Try
                Else
                    UpFile.Delete()
                    Session("SK_ERROR_MESSAGE") &= SmallErrorHTML & String.Format(Text.GetText(Reason), Name)
                End If
            Next
        End If
        ' An error that stopped the module reading the request.
        If Not GetError(guid) Is Nothing Then
            Session("SK_ERROR_MESSAGE") &= SmallErrorHTML & Text.GetText("UPLOAD_ERROR") & _
                Text.GetText("COMMON", "ERROR_DESCRIPTION") & GetError(guid).Message
        End If

        Response.Redirect("list.aspx")
    End Sub

End Class
