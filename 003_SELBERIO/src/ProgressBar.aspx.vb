Imports SELBERIO.main
Imports JaltaTro.FileUpload
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Refreshes itself every second to show the progress of the upload named by the guid, and closes
''' the window near the end.
''' </summary>
Public Class ProgressBar
    Inherits System.Web.UI.Page
    Protected WithEvents barbody As System.Web.UI.WebControls.Literal
    Const uploadIsReadyKey As String = "UploadIsReady"
    Protected strMeta As String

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
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        ' The guid is URL-encoded for the query string, then HTML-encoded for the attribute value.
        strMeta = "<meta http-equiv=refresh content=""1;URL=ProgressBar.aspx?guid=" & Server.HtmlEncode(Server.UrlEncode(Request.QueryString("guid"))) & """>"
        ' Nothing means no sizes exist for this guid yet, so a placeholder shows and polling goes
        ' on.
        If GetTotalSize(Request.QueryString("guid")) Is Nothing Then
            barbody.Text = "<br>Initializing..."
        Else
            Dim aTotalSize As Integer = GetTotalSize(Request.QueryString("guid"))
            Dim aCurrentSize As Integer = GetCurrentSize(Request.QueryString("guid"))
            ' Assigning the Double to Integer rounds it, e.g. 300 of 1024 bytes gives 29.3, shown
            ' as 29.
            Dim aPercent As Integer = aCurrentSize / aTotalSize * 100
            Dim aSeconds As Double = GetSecondsLeft(Request.QueryString("guid"))
            Dim aMinutes As Double = Int(aSeconds / 60)
            ' E.g. 125 seconds left gives 2 minutes and 5 seconds.
            Dim aSeconds2 As Double = Int(aSeconds Mod 60)
            Dim aBPS As Double = GetBytesPerSecond(Request.QueryString("guid"))
            barbody.Text = "<script language='javascript'>document.write (drawprogressinfo(" & aPercent / 2 & _
                ", '" & aMinutes & "', '" & aSeconds2 & "', '" & FormatNumber(aCurrentSize / 1024, 0) & "', '" & FormatNumber(aTotalSize / 1024, 0) & "' , '" & FormatNumber(aBPS / 1024, 1) & "'));</script>"
            If aPercent >= 99 Then
                ' Emptying strMeta stops the reload, so the close script runs once.
                strMeta = ""
                barbody.Text = "<script language='javascript'>window.close();</script>"
            End If
        End If
    End Sub

End Class
