Public Class copy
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


        'start
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If

        If Not Session("SK_CURRENT_FOLDER").CanModify Then
        Else

            Response.Expires = -1
            Response.CacheControl = "No-cache"
            Dim i As Integer


            ' Replaces earlier marks, even when nothing is selected.
            Session("SK_ITEMS_IN_BUFFER").Clear()
            While (Request.Form("id" + CStr(i)) <> "")
                If Request.Form("id" + CStr(i)) = "1" Then
                    Dim ITEMNAME As String = DeleteDangerouseRoots(Request.Form("i" + CStr(i)))
                    ' Full paths are stored, so the marks stay valid after the user changes
                    ' folder.
                    Session("SK_ITEMS_IN_BUFFER").Add(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & ITEMNAME)


                End If

                i += 1
            End While


            ' Records that the buffer holds items marked for copying.
            Session("SK_LAST_TASK") = "Copy"
            Response.Redirect("list.aspx")


        End If
        'end
    End Sub

End Class
