''' <summary>
''' Shows the error, detail, address and stack passed in the query string.
''' </summary>
Public Class _Error
  Inherits System.Web.UI.Page

#Region " Code généré par le Concepteur Web Form "

  'REMARQUE : la déclaration de procédure suivante est requise par le Concepteur Web Form
  'Elle peut être modifiée à l'aide du Concepteur Web Form.  Ne la modifiez pas à l'aide de l'éditeur de code.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub
  Protected WithEvents errorLabel As System.Web.UI.WebControls.Label
  Protected WithEvents urlLabel As System.Web.UI.WebControls.Label
  Protected WithEvents headingLabel As System.Web.UI.WebControls.Label
  Protected WithEvents introLabel As System.Web.UI.WebControls.Label
  Protected WithEvents detailLabel As System.Web.UI.WebControls.Label
  Protected WithEvents stackLabel As System.Web.UI.WebControls.Label

  'REMARQUE : la déclaration d'espace réservé suivante est requise par le Concepteur Web Form.
  'Ne pas supprimer ou déplacer.
  Private designerPlaceholderDeclaration As System.Object

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN : la méthode d'appel requise par le Concepteur Web Form
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    InitializeComponent()
  End Sub

#End Region

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Response.Expires = -1
    Response.CacheControl = "No-cache"
    ' Each query value is HTML-encoded before display because the labels render markup as is. Only
    ' the heading tags are added unencoded.
    errorLabel.Text = "<h2>" + Server.HtmlEncode(Request.QueryString("error")) + "</h2>"
    detailLabel.Text = Server.HtmlEncode(Request.QueryString("detail"))
    urlLabel.Text = Server.HtmlEncode(Request.QueryString("url"))
    stackLabel.Text = Server.HtmlEncode(Request.QueryString("stack"))
  End Sub

  ''' <summary>
  ''' Clearing the error keeps a failure on this page from being passed on to the application's
  ''' error handling.
  ''' </summary>
  Private Sub Page_Error(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Error
    Server.ClearError()
  End Sub
End Class
