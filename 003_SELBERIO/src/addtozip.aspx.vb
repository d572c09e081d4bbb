' Adds the files and folders ticked on the listing form to a zip archive and then returns to
' list.aspx. The archive is either the one named in Session("SK_ZIP_NAME") or a new one created
' first through createnewzip.aspx. When the current folder has a quota, the root's size is read
' once, and each item's size is added to a running total before that item is zipped. The page does
' nothing unless the session has a root and the current folder allows both modifying and zipping.
Imports System.IO

Public Class addtozip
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

    ''' <summary>
    ''' Errors from the zip component and the quota check are collected in
    ''' Session("SK_ERROR_MESSAGE") for list.aspx to show. They do not stop the request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim TotalSize As Double
        Dim i As Integer

        Dim StrItemList As String

        Dim ZipName As String
        Dim DirName As String

        Dim ZipRecurse As Boolean

        Dim StrForZip As String
        Dim RootSize As Double
        'start
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If

        If Not Session("SK_CURRENT_FOLDER").CanModify Then
        Else

            If Not Session("SK_CURRENT_FOLDER").CanZip Then
            Else

                Response.Expires = -1
                Response.CacheControl = "No-cache"
                ZipName = Session("SK_ZIP_NAME")

                Dim zip As New CDZipNET()
                Session("SK_ERROR_MESSAGE") = ""

                ' A quota of 0 means no limit, so the root is only walked when a limit applies. If
                ' that walk fails, the request ends with a redirect to the listing.
                If Session("SK_CURRENT_FOLDER").Quota <> 0 Then
                    Try
                        RootSize = GetItemSize(Session("SK_ROOT"))
                    Catch Ex As Exception
                        Session("SK_ERROR_MESSAGE") &= Session("SK_LANGUAGE").GetText("COMMON", "CANT_GET_SIZE_OF_ROOT") & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & Ex.Message
                        Response.Redirect("list.aspx")
                    End Try
                End If
                If Request.QueryString("createnewzip") <> "" Then
                    ' The executed page reads these flags and the posted zipname. The new archive
                    ' is then placed in the current folder under that cleaned name.
                    Server.Execute("createnewzip.aspx?dontsavefilename=true&dontredirect=true")
                    ' A Redirect there (an error) ends this request too on IIS, but only that page on Mono.
                    If Response.IsRequestBeingRedirected Then Response.End()
                    ZipName = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & DeleteDangerouseRoots(Request.Form("zipname"))
                End If


                'related to DZipNET in help
                zip.ZipSubOptions = zip.ZipSubOptions + CDZipNET.ZIPSUBOPTION.NoEndSlashes
                zip.QuietFlag = True
                zip.AllQuiet = True
                zip.CompressionFactor = ZIPCOMPRESSIONFACTOR
                zip.WaitSeconds = 30
                zip.IncludeSysandHiddenFlag = True
                zip.NoDirectoryNamesFlag = False
                zip.NoDirectoryEntriesFlag = False
                zip.ZipFile = ZipName
                zip.StoreSuffixes = DONT_COMPRESS_SUFFIXES
                zip.DontCompressTheseSuffixesFlag = True

                ' Form fields id0, id1, … are read in order from i = 0 until the first missing
                ' one. Only rows posted as "1" are selected.
                While (Request.Form("id" + CStr(i)) <> "")
                    If Request.Form("id" + CStr(i)) = "1" Then
                        DirName = DeleteDangerouseRoots(Request.Form("i" + CStr(i)))
                        ZipRecurse = False
                        If Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & DirName) Then

                            If Session("SK_CURRENT_FOLDER").Quota <> 0 Then
                                TotalSize += GetItemSize(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & DirName)
                            End If
                            ' For a folder, the zip is given the whole current folder with
                            ' recursion. IncludeFollowing then limits it to DirName\*.*, so
                            ' entries keep paths relative to the current folder.
                            StrItemList = """" & Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & "*.*"""
                            StrForZip = """" + DirName + "\*.*"""

                            ZipRecurse = True
                        Else

                            If Session("SK_CURRENT_FOLDER").Quota <> 0 Then
                                TotalSize += GetItemSize(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & DirName)
                            End If
                            StrItemList = """" & Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & DirName & """"
                        End If

                        ' The total counts every earlier selected item too. For example, with
                        ' quota 1000 and root 700, items of 200 then 150 give 900 < 1000 (added),
                        ' then 1050 (refused, loop stops).
                        If Session("SK_CURRENT_FOLDER").Quota = 0 Or Not Session("SK_CURRENT_FOLDER").Quota = 0 And RootSize + TotalSize < Session("SK_CURRENT_FOLDER").Quota Then


                            ' These filter settings are reset for every item, so a folder's
                            ' include filter does not carry over to a later single file.
                            If ZipRecurse Then
                                zip.IncludeOnlyFollowingFlag = True
                                zip.IncludeFollowing = RTrim(LTrim(StrForZip))
                            Else
                                zip.IncludeOnlyFollowingFlag = False
                                zip.IncludeFollowing = ""
                            End If
                            zip.ItemList = StrItemList
                            zip.RecurseFlag = ZipRecurse
                            zip.ActionDZ = CDZipNET.DZACTION.ACTION_ADD
                            ' ErrorCode is read right after the action is set, so each item is
                            ' added on its own and appends its own message.
                            Session("SK_ERROR_MESSAGE") &= ZipErrorMessage(zip.ErrorCode)
                        Else
                            Session("SK_ERROR_MESSAGE") &= Session("SK_LANGUAGE").GetText("ADDTOZIP", "CANT_ADD_TO_ZIP")
                            Exit While
                        End If
                    End If
                    i += 1
                End While

                zip = Nothing
                Response.Redirect("list.aspx")
            End If

        End If
        'end
    End Sub


End Class
