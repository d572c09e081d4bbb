' Renames one file or folder inside the session's current directory, using the posted form fields
' "targetname" (source) and "newname" (target). Both names go through DeleteDangerouseRoots and
' are joined to the session root and directory. The page refuses the request when the target
' already exists. Otherwise it moves whichever of a file or folder matches the source, checking
' the folder's Unuploaded list and read-only rules for files only. Outcomes are reported through
' the localized SK_ERROR_MESSAGE session value before redirecting to list.aspx.
Imports SELBERIO.main
Imports System.IO
Public Class rename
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
        ' Put user code to initialize the page here
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        ' When the current folder forbids changes, the page stops here without redirecting, so the
        ' client gets an empty response and no message.
        If Not Session("SK_CURRENT_FOLDER").CanModify Then
            Exit Sub
        End If
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Dim aName As String
        Dim aTarget As String
        aName = DeleteDangerouseRoots(Request.Form("targetname"))
        aTarget = DeleteDangerouseRoots(Request.Form("newname"))
        ' The collision test covers files and folders alike, so a file can't take a folder's name
        ' or the reverse; Response.Redirect ends the request here, so no move is attempted.
        If (System.IO.File.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aTarget)) Or (System.IO.Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aTarget)) Then
            Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_ALREADY_EXISTS"), aTarget)
            Response.Redirect("list.aspx")
        End If
        If System.IO.File.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aName) Then
            ' Only file renames test the new name against the folder's Unuploaded list; folder
            ' renames skip this.
            If Not IsUnuploaded(aTarget, Session("SK_CURRENT_FOLDER").Unuploaded) Then
                Dim aFile2 As FileInfo
                Try
                    aFile2 = New FileInfo(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aName)
                    ' A bitwise And with vbReadOnly picks out the read-only flag; such a file is
                    ' moved only if the folder also allows setting attributes.
                    If aFile2.Attributes And vbReadOnly Then
                        If Session("SK_CURRENT_FOLDER").CanSetAttrib Then
                            System.IO.File.Move(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aName, Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aTarget)
                        Else
                            ' Uses &= and so appends to any earlier message, while the other
                            ' branches replace it.
                            Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("RENAME", "CANT_RENAME_READONLY"), aName)
                        End If
                    Else
                        System.IO.File.Move(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aName, Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aTarget)
                    End If
                Catch ex As Exception
                    ' Any failure from FileInfo or File.Move lands here, with the exception text
                    ' appended after the localized prefix.
                    Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("RENAME", "DONT_HAVE_PERMISSIONS"), aName) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
                End Try
            Else
                Session("SK_ERROR_MESSAGE") = Session("SK_LANGUAGE").GetText("RENAME", "CANT_USE_EXT")
            End If
        ElseIf System.IO.Directory.Exists(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aName) Then
            Try
                System.IO.Directory.Move(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aName, Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & aTarget)
            Catch ex As Exception
                Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("RENAME", "DONT_HAVE_PERMISSIONS"), aName) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & ex.Message
            End Try
        Else
            Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_NOT_FOUND"), aName)
        End If
        ' Success and every error branch reach this redirect, apart from the early exits above.
        Response.Redirect("list.aspx")
    End Sub

End Class
