''' <summary>
''' Unpacks a zip archive from the user's current directory into a posted target folder, then sends
''' the browser back to list.aspx with any problem stored in the session error message. Page_Load
''' checks session permissions, resolves and creates the target folder, and lists the archive
''' entries with CDUnZipNET. It rejects any entry that IsInsideFolder places outside the target,
''' checks the quota, and then extracts either every entry or only those allowed by the folder's
''' Unuploaded setting. The zip component keeps state: setting ActionDZ runs an action, which fills
''' ReturnCount, ErrorCode and the zi_ fields for the current UnZIPIndex, so the order of property
''' sets matters.
''' </summary>
Public Class extractzip
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' An empty root means there is no logged-in session, and Redirect ends the response here
        ' so nothing below runs.
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        ' Without these permissions the method exits without any redirect, leaving an empty page.
        If Not Session("SK_CURRENT_FOLDER").CanModify Then Exit Sub
        If Not Session("SK_CURRENT_FOLDER").CanUnzip Then Exit Sub

        Response.Expires = -1
        Response.CacheControl = "No-cache"

        Dim nn, i As Integer
        Dim root As String
        Dim extract_size As Double = 0
        Dim RootSize As Double
        Dim bNeedsError As Boolean = False

        Dim zip1 As New CDUnZipNET()

        'CHECK ROOT
        root = Main.DeleteDangerouseRoots(Request.Form("newfoldername"))
        ' The posted name is expected to begin with the root's display name, and that many
        ' characters are cut off to leave a path relative to SK_ROOT. For example, "Root\sub" with
        ' a 4-character root name leaves "\sub" before DisCorrectPath.
        If Len(root) >= Len(Session("SK_ROOT_NAME")) Then
            root = Right(root, Len(root) - Len(Session("SK_ROOT_NAME")))
            root = Main.DisCorrectPath(root)
            ' An existing file with the target's name blocks creating the folder.
            If System.IO.File.Exists(Session("SK_ROOT") & root) Then
                Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("EXCTRACTZIP", "CANT_CREATE_FOLDER"), Request.Form("newfoldername"))
                Response.Redirect("list.aspx")
            End If
            If Not System.IO.Directory.Exists(Session("SK_ROOT") & root) Then
                Try
                    Main.GoodCreateDirectory(Session("SK_ROOT") & root, 0)
                Catch e1 As Exception
                    Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("EXCTRACTZIP", "CANT_CREATE_FOLDER2"), Request.Form("newfoldername")) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & e1.Message
                    Response.Redirect("list.aspx")
                End Try
            End If
        Else
            Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("EXCTRACTZIP", "WRONG_PATH"), root)
            Response.Redirect("list.aspx")
        End If

        zip1.ZIPFile = Main.DeleteDangerouseRoots(Session("SK_ROOT") & Session("SK_DIR") & Main.SlForDir(Session("SK_DIR")) & Request.Form("zipname"))

        ' Extracting into subdirectories is enabled only when the folder allows setting
        ' attributes.
        If Session("SK_CURRENT_FOLDER").CanSetAttrib Then zip1.UnzipSubOptions += CDUnZipNET.UNZIPSUBOPTION.option_extract_with_subdirs
        zip1.Filespec = "*.*"
        zip1.Destination = Session("SK_ROOT") & root
        zip1.RecurseFlag = True

        zip1.OverwriteFlag = True
        zip1.WaitSeconds = 30
        zip1.QuietFlag = True
        zip1.AllQuiet = True
        zip1.NoDirectoryItemsFlag = False

        ' This listing action fills ReturnCount with the number of entries, which every later loop
        ' uses as its bound.
        zip1.ActionDZ = CDUnZipNET.DUZACTION.action_getDIRList2
        nn = zip1.ReturnCount
        Session("SK_ERROR_MESSAGE") = Main.UnZipErrorMessage(zip1.ErrorCode)
        If Not Session("SK_ERROR_MESSAGE") = "" Then
            Response.Redirect("list.aspx")
        End If

        ' Every entry is checked before anything is written, so a single entry that resolves
        ' outside the target cancels the whole extraction.
        For i = 0 To nn - 1
            zip1.UnZIPIndex = i
            zip1.ActionDZ = CDUnZipNET.DUZACTION.action_getDIRListData2
            If Not IsInsideFolder(Session("SK_ROOT") & root, zip1.zi_FileName) Then
                Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("EXCTRACTZIP", "WRONG_PATH"), zip1.zi_FileName)
                Response.Redirect("list.aspx")
            End If
        Next

        ' A quota of zero means no limit, so the size pass is skipped and RootSize keeps its
        ' default of 0.
        If Not Session("SK_CURRENT_FOLDER").Quota = 0 Then
            Try
                RootSize = Main.GetItemSize(Session("SK_ROOT"))
            Catch e2 As Exception
                Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("COMMON", "CANT_GET_SIZE_OF_ROOT") & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & e2.Message
                Response.Redirect("list.aspx")
            End Try

            For i = 0 To nn - 1
                zip1.UnZIPIndex = i
                zip1.ActionDZ = CDUnZipNET.DUZACTION.action_getDIRListData2
                ' Uncompressed sizes are summed here. For example, entries of 1000 and 2500 give
                ' 3500, so with a RootSize of 10000 the quota must be greater than 13500.
                extract_size += zip1.zi_oSize
                Session("SK_ERROR_MESSAGE") = Main.UnZipErrorMessage(zip1.ErrorCode)
                If Not Session("SK_ERROR_MESSAGE") = "" Then
                    Response.Redirect("list.aspx")
                End If
            Next
        End If
        If Session("SK_CURRENT_FOLDER").Quota = 0 Or (Not Session("SK_CURRENT_FOLDER").Quota = 0 And RootSize + extract_size < Session("SK_CURRENT_FOLDER").Quota) Then
            If Not Session("SK_CURRENT_FOLDER").Unuploaded = "" Then
                zip1.Filespec = ""
                For i = 0 To nn - 1
                    zip1.UnZIPIndex = i
                    zip1.ActionDZ = CDUnZipNET.DUZACTION.action_getDIRListData2
                    If Main.IsUnuploaded(zip1.zi_FileName, Session("SK_CURRENT_FOLDER").Unuploaded) Then
                        bNeedsError = True
                    Else
                        ' Allowed entries are added as a space-separated list of quoted names. If
                        ' every entry is barred, Filespec stays empty and no extraction runs.
                        zip1.Filespec += """" & Main.DeleteDangerouseRoots(zip1.zi_FileName) & """" & " "
                    End If
                Next
                If Not zip1.Filespec = "" Then zip1.ActionDZ = CDUnZipNET.DUZACTION.action_extract
            Else
                For i = 0 To nn - 1
                    zip1.UnZIPIndex = i
                    zip1.ActionDZ = CDUnZipNET.DUZACTION.action_getDIRListData2
                Next
                zip1.Filespec = "*.*"
                zip1.ActionDZ = CDUnZipNET.DUZACTION.action_extract
            End If
            ' This message is set first so that any component error appended next is shown after
            ' it.
            If bNeedsError Then Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("COMMON", "DISABLED_EXT")
            Session("SK_ERROR_MESSAGE") &= Main.UnZipErrorMessage(zip1.ErrorCode)
        Else
            Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("COMMON", "CANT_EXTRACT_QUOTA")
        End If
        zip1 = Nothing
        Response.Redirect("list.aspx")
    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath so ".." segments are collapsed, then compares them
    ''' case-insensitively. The trailing separator stops C:\data\x from matching C:\data\xy. Forward
    ''' slashes in zip names become local separators, and any exception counts as outside. For
    ''' example, with folder C:\data\x, the entry "../y.txt" becomes C:\data\y.txt\, which does not
    ''' start with C:\data\x\, so the result is False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal folder As String, ByVal entryName As String) As Boolean
        Try
            Dim sep As String = System.IO.Path.DirectorySeparatorChar.ToString()
            Dim basePath As String = System.IO.Path.GetFullPath(folder)
            If Not basePath.EndsWith(sep) Then basePath &= sep
            Dim target As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, entryName.Replace("/", sep)))
            ' Adding the separator to the target as well lets an entry that names the folder
            ' itself count as inside.
            If Not target.EndsWith(sep) Then target &= sep
            Return target.ToLower().StartsWith(basePath.ToLower())
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
