''' <summary>
''' Page that only ends the current session.
''' </summary>
Public Class endtrial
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
    ''' Caching is disabled so a revisit reaches the server and abandons the session again.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        If Not (Session Is Nothing) Then
            Session.Abandon()
        End If
    End Sub

End Class
