Imports System.IO

Public Class _goto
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
        'Put user code to initialize the page here

        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        Response.Expires = -1
        Response.CacheControl = "No-cache"


        Dim userget As String
        userget = DeleteDangerouseRoots(Request.Form("fullpath"))

        If Len(userget) >= Len(Session("SK_ROOT_NAME")) Then

            Dim tempsession As String = Microsoft.VisualBasic.Right(userget, Len(userget) - Len(Session("SK_ROOT_NAME")))
            tempsession = DisCorrectPath(tempsession)

            If Directory.Exists(Session("SK_ROOT") & tempsession) Then

                Session("SK_DIR") = tempsession

            Else

                Session("SK_ERROR_MESSAGE") = String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FOLDER_NOT_FOUND"), userget)


            End If

        End If

        Response.Redirect("list.aspx")

    End Sub

End Class
