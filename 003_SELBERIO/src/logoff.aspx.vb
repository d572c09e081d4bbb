Imports System
Imports JaltaTro
Imports garmeTix

Public Class logoff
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

        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Try
            ' Errors are ignored so that logoff always finishes, even when the temp path is
            ' missing or empty.
            ClearFolder(Session("SK_TEMP_DIR_PATH"))
        Catch ex As Exception
        End Try

        'ftp upload
        If USE_FTP_UPLOAD_DOWNLOAD AndAlso Request.QueryString("dontclose") = "" Then
            'delete folder function
            Try
                ' Skipped when dontclose is given, which keeps this session's folder under
                ' FTPROOT/SELBERIO.
                FTPOperation(ADSIOperationType.DELETE_ENTRY, "", FTPROOT & "/SELBERIO/" & Session("SK_TEMP_IND"), "", "", True, True)
            Catch ex As Exception
            End Try

        End If

        'display Logoff message if needed
        Dim strLogoffMessage As String
        Try
            ' This must run before Abandon, because the text comes from the session's language
            ' object. The fallback covers a session with no language object.
            strLogoffMessage = Session("SK_LANGUAGE").GetText("LOGOFF", "SESSION_HAS_ENDED")
        Catch ex As Exception
            strLogoffMessage = "Your session has ended. If you would like to work with files again click <a href=""Default.aspx"" target=""_parent"">here</a>"
        End Try

        'abandon session
        If Not Session Is Nothing Then
            Session.Abandon()
        End If

        ' The message travels URL-encoded in the query string because the session is already gone.
        Response.Redirect("logofflast.aspx?LogoffMessage=" & Server.UrlEncode(strLogoffMessage))

    End Sub

End Class
