' Builds the session's cut buffer from the items the user ticked in a posted form, then hands
' control to list.aspx. Page_Load reads numbered form fields, cleans each name with
' DeleteDangerouseRoots, and uses IsInsideRoot to confirm the resulting full path stays under
' SK_ROOT. Each accepted file or folder's full path is added to SK_ITEMS_IN_BUFFER, and each
' rejection appends a localized message to SK_ERROR_MESSAGE. SK_LAST_TASK is set to "Cut" so the
' next page can tell what the buffer holds.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.IO
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory

Partial Public Class cut
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    'Cut for FormButtons
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no root in the session the user is sent to log off; Response.Redirect ends the
        ' response here by default.
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        ' When the current folder disallows modification, the page stops before clearing the
        ' buffer or the error message.
        If Not Session("SK_CURRENT_FOLDER").CanModify Then
            Exit Sub
        End If
        ' Expiring at once and disabling caching makes every cut request run this code again.
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Session("SK_ERROR_MESSAGE") = ""
        ' Clearing first means each cut replaces the previous buffer rather than adding to it.
        Session("SK_ITEMS_IN_BUFFER").Clear()
        Dim I As Integer = 0
        ' Rows are numbered from zero and the loop stops at the first empty or missing "id" field.
        ' For example, with id0=1, id1=0 and no id2, only i0 is handled.
        Do Until Request.Form("id" & I) = ""
            If Request.Form("id" & I) = "1" Then
                Dim TmpStr As String = DeleteDangerouseRoots(Request.Form("i" & I))
                ' A path outside the root gets the same "not found" message as a missing item.
                If Not IsInsideRoot(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr) Then
                    Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_NOT_FOUND"), TmpStr)
                ElseIf IO.File.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr) Then
                    Try
                        Dim MyFileInfo As New IO.FileInfo(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr)
                        ' A nonzero result of the And converts to True, so this tests only the
                        ' read-only bit.
                        If MyFileInfo.Attributes And IO.FileAttributes.ReadOnly Then
                            ' A read-only item is buffered only if the folder also allows
                            ' attribute changes.
                            If Session("SK_CURRENT_FOLDER").CanSetAttrib Then
                                Session("SK_ITEMS_IN_BUFFER").Add(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr)
                            Else
                                Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("CUT", "CANT_CUT_READONLY_FILE"), TmpStr)
                            End If
                        Else
                            Session("SK_ITEMS_IN_BUFFER").Add(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr)
                        End If
                    Catch Excp As Exception
                        ' The exception text is appended after the localized description so the
                        ' cause stays visible.
                        Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("CUT", "DONT_HAVE_PERMISSIONS_CUT_FILE"), TmpStr) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & Excp.Message 'ASP.NEt error
                    End Try
                ElseIf IO.Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr) Then
                    Try
                        Dim MyDirInfo As New IO.DirectoryInfo(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr)
                        If MyDirInfo.Attributes And IO.FileAttributes.ReadOnly Then
                            If Session("SK_CURRENT_FOLDER").CanSetAttrib Then
                                Session("SK_ITEMS_IN_BUFFER").Add(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr)
                            Else
                                Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("CUT", "CANT_CUT_READONLY_FOLDER"), TmpStr)
                            End If
                        Else
                            Session("SK_ITEMS_IN_BUFFER").Add(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & TmpStr)
                        End If
                    Catch Excp As Exception
                        Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("CUT", "DONT_HAVE_PERMISSIONS_CUT_FOLDER"), TmpStr) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & Excp.Message
                    End Try
                Else
                    Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_NOT_FOUND"), TmpStr)
                End If
            End If
            I += 1
        Loop
        ' list.aspx receives the task name together with the filled buffer and any messages.
        Session("SK_LAST_TASK") = "Cut"
        Response.Redirect("list.aspx")
    End Sub

    ''' <summary>
    ''' Both paths are made absolute and stripped of trailing separators before comparing, ignoring
    ''' case. For example, with root C:\data, C:\data\x passes because the character after the
    ''' prefix is a separator. C:\data2\x fails because that character is "2". A path shorter than
    ''' the root also fails.
    ''' </summary>
    Private Function IsInsideRoot(ByVal FullName As String) As Boolean
        Try
            Dim RootPath As String = IO.Path.GetFullPath(CStr(Session("SK_ROOT"))).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            Dim ItemPath As String = IO.Path.GetFullPath(FullName).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
            If ItemPath.Length = RootPath.Length Then
                Return String.Compare(ItemPath, RootPath, True) = 0
            End If
            If ItemPath.Length < RootPath.Length Then
                Return False
            End If
            Return String.Compare(ItemPath, 0, RootPath, 0, RootPath.Length, True) = 0 AndAlso ItemPath.Chars(RootPath.Length) = IO.Path.DirectorySeparatorChar
        Catch
            ' Any exception from GetFullPath, such as for a malformed path, counts as outside the
            ' root.
            Return False
        End Try
    End Function

End Class
