Imports System.Web.UI
Imports dzlib.CDZIPLib


Public Class sort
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

        Response.Expires = -1
        Response.CacheControl = "No-cache"

        ' The direction flips to down only when the same column is chosen again while sorting up.
        ' Any other choice starts at up. Both comparisons ignore case.
        If String.Compare(Session("SK_SORT_METHOD"), "up", True) = 0 And String.Compare(Session("SK_SORT_BY_NAME"), Request.QueryString("sorttype"), True) = 0 Then
            Session("SK_SORT_METHOD") = "down"
        Else
            Session("SK_SORT_METHOD") = "up"
        End If
        ' The chosen column is stored so the next click can be compared with it.
        Session("SK_SORT_BY_NAME") = Request.QueryString("sorttype")
        Response.Redirect("list.aspx")
    End Sub

End Class
