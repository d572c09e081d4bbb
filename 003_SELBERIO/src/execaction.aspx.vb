Public Class ExecActions
    Inherits System.Web.UI.Page

#Region " Code généré par le Concepteur Web Form "

    'REMARQUE : la déclaration de procédure suivante est requise par le Concepteur Web Form
    'Elle peut être modifiée à l'aide du Concepteur Web Form.  Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'REMARQUE : la déclaration d'espace réservé suivante est requise par le Concepteur Web Form.
    'Ne pas supprimer ou déplacer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN : la méthode d'appel requise par le Concepteur Web Form
        'Ne la modifiez pas à l'aide de l'éditeur de code.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Handles small settings actions named by the action query value. Unknown or missing actions
    ''' do nothing.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim action As String = Request.QueryString("action")
        Dim objSettings As ArrayList
        Dim strValue As String
        Dim strType As String

        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If

        Response.Expires = -1
        Response.CacheControl = "No-cache"

        Select Case action
            Case "scrollmenu"
                strValue = Request.QueryString("value")

                objSettings = Session("SK_SETTINGS")
                strType = "SCROLLMENU"
                ' The value is passed on exactly as received, even when the parameter is missing.
                SaveSettingsValue(objSettings, strType, strValue)
                ' The list is stored back into session after the save call.
                Session("SK_SETTINGS") = objSettings

        End Select

    End Sub

End Class
