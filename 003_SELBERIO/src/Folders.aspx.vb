Public Class Folders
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
        ' Without a root in the session the user is sent to log off.
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        ' This selects the text section used for this page's labels.
        Session("SK_LANGUAGE").SetPage("FOLDERS")
    End Sub
End Class
