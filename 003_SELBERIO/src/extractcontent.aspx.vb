''' <summary>
''' Handles a posted form that either extracts the selected members of the session's zip archive
''' into the current directory or deletes selected members from that archive. It then always
''' redirects back to viewzipcontent.aspx. Page_Load checks session permissions and counts the
''' archive members. In extract mode it sums the uncompressed sizes of the selected members and
''' checks them against the folder quota. Form fields "h1", "h2", ... mark members by index plus
''' one. Messages collect in Session("SK_ERROR_MESSAGE") for the target page.
''' </summary>
Public Class extractcontent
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

        ' An empty SK_ROOT sends the user to logoff.aspx before any archive work.
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        ' If the folder lacks modify or unzip rights, the handler returns without extracting,
        ' deleting or redirecting.
        If Not Session("SK_CURRENT_FOLDER").CanModify Then
            Exit Sub
        End If
        If Not Session("SK_CURRENT_FOLDER").CanUnzip Then
            Exit Sub
        End If

        ' An expiry of -1 and No-cache keep the browser from reusing a cached response.
        Response.Expires = -1
        Response.CacheControl = "No-cache"

        Dim ItemSize As Double
        Dim Count As Integer
        Dim DeleteMode As Boolean
        Dim i As Integer
        Dim hsItemCount As Integer
        Dim unzip As CDUnZipNET
        Dim zip As CDZipNET
        Dim RootSize As Double
        Dim FoundUnuploaded As Boolean = False

        ItemSize = 0
        DeleteMode = False

        unzip = New CDUnZipNET
        If Not System.IO.File.Exists(Session("SK_ZIP_CONTENT_PATH") & Session("SK_ZIP_CONTENT_FILE")) Then
            Session("SK_ERROR_MESSAGE") = "File Not found."
            Response.Redirect("viewzipcontent.aspx")
        End If
        unzip.ZIPFile = Session("SK_ZIP_CONTENT_PATH") & Session("SK_ZIP_CONTENT_FILE")
        ' Overwriting is enabled only when the form posts "1". The sub-option is incremented only
        ' if the folder also allows setting attributes.
        If Request.Form("overwrite") = "1" Then
            unzip.OverwriteFlag = True
            If Session("SK_CURRENT_FOLDER").CanSetAttrib Then
                unzip.UnzipSubOptions += 1
            End If
        Else
            unzip.OverwriteFlag = False
        End If
        unzip.Destination = Session("SK_ROOT") & Session("SK_DIR")
        unzip.RecurseFlag = True
        unzip.WaitSeconds = 30

        unzip.QuietFlag = True
        unzip.AllQuiet = True
        unzip.NoDirectoryItemsFlag = False
        ' Counting the members also validates the archive, and any error message aborts back to
        ' the view page.
        unzip.ActionDZ = CDUnZipNET.DUZACTION.UNZIP_COUNTALLZIPMEMBERS
        Count = unzip.ReturnCount
        Session("SK_ERROR_MESSAGE") = Main.UnZipErrorMessage(unzip.ErrorCode)
        If Session("SK_ERROR_MESSAGE") <> "" Then
            Response.Redirect("viewzipcontent.aspx")
        End If
        ' Any non-empty "delete" query value switches to delete mode and opens the same archive
        ' with the zip component.
        If Request.QueryString("delete") <> "" Then
            zip = New CDZipNET
            zip.ZIPFile = Session("SK_ZIP_CONTENT_PATH") & Session("SK_ZIP_CONTENT_FILE")
            DeleteMode = True
        End If

        If Not DeleteMode Then
            ' A quota of 0 skips sizing, and the check below lets the work through without a
            ' limit.
            If Session("SK_CURRENT_FOLDER").Quota <> 0 Then
                Try
                    RootSize = Main.GetItemSize(Session("SK_ROOT"))
                Catch ex As Exception
                    Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("COMMON", "CANT_GET_SIZE_OF_ROOT") & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                    Response.Redirect("viewzipcontent.aspx")
                End Try
                For i = 0 To Count - 1
                    If Request.Form("h" & (i + 1)) = "1" Then
                        unzip.UnZIPIndex = i
                        unzip.ActionDZ = CDUnZipNET.DUZACTION.UNZIP_GETINDEXEDZIPINFO
                        ItemSize = ItemSize + unzip.zi_oSize
                        Session("SK_ERROR_MESSAGE") = Main.UnZipErrorMessage(unzip.ErrorCode)
                        If Session("SK_ERROR_MESSAGE") <> "" Then
                            Response.Redirect("viewzipcontent.aspx")
                        End If
                    End If
                Next
            End If
        End If

        ' Extraction needs the root size plus the selected sizes to be strictly below the quota.
        ' For example, a quota of 1000, a root of 900 and 100 selected fails, because 1000 is not
        ' less than 1000.
        If DeleteMode Or (Session("SK_CURRENT_FOLDER").Quota = 0) Or (Not (Session("SK_CURRENT_FOLDER").Quota = 0) And (RootSize + ItemSize < Session("SK_CURRENT_FOLDER").Quota)) Then
            i = 0
            hsItemCount = 1
            Dim tempCount As Integer = Count
            ' Each delete shifts later members down one index. So i is stepped back to stay on the
            ' same index while hsItemCount still advances, which keeps form field numbers tied to
            ' the original positions.
            While i < Count
                If Request.Form("h" & hsItemCount) = "1" Then
                    unzip.UnZIPIndex = i
                    unzip.ActionDZ = CDUnZipNET.DUZACTION.UNZIP_GETINDEXEDZIPINFO
                    If Not DeleteMode Then
                        ' Members matching the folder's Unuploaded list are skipped and only
                        ' flagged.
                        If Main.IsUnuploaded(unzip.zi_FileName, Session("SK_CURRENT_FOLDER").Unuploaded) Then
                            FoundUnuploaded = True
                        Else
                            ' Embedded quotes are doubled and the name is wrapped in quotes before
                            ' extraction.
                            unzip.Filespec = """" & Main.DeleteDangerouseRoots(unzip.zi_FileName.Replace("""", """""")) & """"
                            unzip.ActionDZ = CDUnZipNET.DUZACTION.UNZIP_EXTRACT
                        End If
                    Else
                        ' tempCount tracks the members left, so the last remaining member is never
                        ' deleted and a message is added instead.
                        If tempCount > 1 Then
                            zip.ItemList = """" & Main.DeleteDangerouseRoots(unzip.zi_FileName.Replace("""", """""")) & """"
                            zip.ActionDZ = CDZipNET.DZACTION.ZIP_DELETE
                            tempCount -= 1
                            i -= 1
                        Else
                            Session("SK_ERROR_MESSAGE") &= Session("SK_LANGUAGE").GetText("EXTRACTCONTENT", "AT_LEAST_ONE_FILE")
                        End If
                    End If
                End If
                hsItemCount += 1
                i += 1
            End While
            ' This message replaces, rather than appends to, whatever was gathered so far.
            If FoundUnuploaded Then
                Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("COMMON", "DISABLED_EXT")
            End If
            If DeleteMode Then
                Session("SK_ERROR_MESSAGE") &= Main.ZipErrorMessage(zip.ErrorCode)
            End If
            Session("SK_ERROR_MESSAGE") &= Main.UnZipErrorMessage(unzip.ErrorCode)
        Else
            Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("COMMON", "CANT_EXTRACT_QUOTA")
        End If
        unzip = Nothing
        zip = Nothing
        ' refresh=True is added only after an extraction, not after a delete.
        Response.Redirect("viewzipcontent.aspx?fromzip=True" & IIf(Not DeleteMode, "&refresh=True", ""))
    End Sub

End Class
