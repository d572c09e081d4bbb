Public Class Upload
    Inherits System.Web.UI.Page
    Protected FTP_ADDRESS As String
    Protected FTPMode As Boolean
    Protected ClassicMode As Boolean
    Protected Flash8Mode As Boolean
    Protected RNDIND As Integer

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        ' add no cashe info
        Response.Expires = -1
        Response.CacheControl = "No-cache"

        Session("SK_LANGUAGE").SetPage("UPLOAD")

        ' GET MODE
        FTPMode = IIf(Request.QueryString("ftpmode") = "yes", True, False)
        Flash8Mode = IIf(Request.QueryString("flash8mode") = "yes", True, False)
        ' Both flags may be set together; ClassicMode is true only when neither is.
        If FTPMode = False And Flash8Mode = False Then ClassicMode = True Else ClassicMode = False

        ' SUBMIT UPLOADS TO FTP SERVER
        If Request.QueryString("ftpmode") = "yes" And USE_FTP_UPLOAD_DOWNLOAD Then
            ' Reached only when USE_FTP_UPLOAD_DOWNLOAD is on; otherwise FTP_ADDRESS stays Nothing
            ' and RNDIND 0 even with FTPMode true.
            Dim remotedir As String
            Dim rand As Random
            Dim errortext As String

            remotedir = FTPROOT & "/SELBERIO"
            rand = New Random()
            ' Ranges from 1 to Integer.MaxValue - 1 and names this transfer's subfolder in
            ' FTP_ADDRESS.
            RNDIND = rand.Next(1, Integer.MaxValue)
            ' CLEAR FOLDER
            Try
                ' Errors are ignored so a missing or locked temp folder does not block the
                ' transfer.
                ClearFolder(TEMPDIR & Session("SK_TEMP_IND"))
            Catch ex As Exception
            End Try

            ' UPLOAD
            garmeTix.Module1.FTPUploadDownload(True, _
                            remotedir, _
                            Session("SK_TEMP_IND"), _
                            RNDIND, _
                            TEMPDIR & Session("SK_TEMP_IND"), _
                            errortext)
            ' Appends, so messages from earlier requests stay in the session.
            Session("SK_ERROR_MESSAGE") = Session("SK_ERROR_MESSAGE") & errortext
            FTP_ADDRESS = HTTPCorrectPath(FTP_SERVER_GLOBAL_NAME)
            If FTP_FOLDER_NAME <> "" Then
                FTP_ADDRESS = FTP_ADDRESS & FTP_FOLDER_NAME & "/"
            End If
            ' With FTP_FOLDER_NAME "pub", temp index 7 and RNDIND 123, the address ends in
            ' "pub/SELBERIO/7/123".
            FTP_ADDRESS = FTP_ADDRESS & ("SELBERIO/" & Session("SK_TEMP_IND") & "/" & RNDIND)
        End If

    End Sub

End Class
