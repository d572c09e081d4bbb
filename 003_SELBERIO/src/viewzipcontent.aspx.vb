Option Explicit On

Public Class viewzipcontent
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
        ' Without a root in session the user is sent to log off, and the redirect ends this
        ' request.
        If Session("SK_ROOT") = "" Then Response.Redirect("logoff.aspx")

        ' The session values are late-bound, so these calls are resolved at run time. If the
        ' folder cannot be unzipped, the headers and page language are not set.
        If Not Session("SK_CURRENT_FOLDER").CanUnzip() Then
            Exit Sub
        End If

        Response.Expires = -1
        Response.CacheControl = "No-cache"

        Session("SK_LANGUAGE").SetPage("VIEWZIPCONTENT")
        ' From the list: the named archive in the current folder is the one shown here and the one
        ' extractcontent.aspx works on.
        If Request.QueryString("file") <> "" Then
            Session("SK_ZIP_CONTENT_PATH") = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR"))
            Session("SK_ZIP_CONTENT_FILE") = DeleteDangerouseRoots(Request.QueryString("file"))
        End If
    End Sub

End Class
