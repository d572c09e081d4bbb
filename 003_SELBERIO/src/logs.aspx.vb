' Shows a password-protected viewer for daily XML log files. CheckAdminNamepass saves the typed
' name and password in session, and Page_Load repeats the same check on each request to show
' either the login panel ADMININPUT or the content panel INPUT. Picking a calendar date loads that
' day's file into a DataSet and binds its first table to the grid. Sorting reloads the file rather
' than keeping data between postbacks.
Imports System
Imports System.Data
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Security

Public Class logs
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents cal As System.Web.UI.WebControls.Calendar
    Protected WithEvents grid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblinfo As System.Web.UI.WebControls.Label
    Protected WithEvents sendnamepass As System.Web.UI.WebControls.Button
    Protected WithEvents WRONGCOMBINATION As System.Web.UI.WebControls.Literal
    Protected WithEvents inputadminname As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents inputadminpass As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents ADMININPUT As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents INPUT As System.Web.UI.HtmlControls.HtmlGenericControl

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

    Sub CheckAdminNamepass(ByVal source As Object, ByVal e As System.EventArgs)
        ' Credentials go into session so that Page_Load keeps the user logged in on later
        ' requests. Uppercasing makes the name match case-insensitive.
        Session("SK_ADMIN_PANEL_NAME") = UCase(inputadminname.Value)
        If ADMIN_PASSWORD_FORMAT <> "" Then
            ' ADMINPASSWORD must hold a hash made with this same algorithm. When no format is set,
            ' the plain password is uppercased instead.
            Session("SK_ADMIN_PANEL_PASSWORD") = FormsAuthentication.HashPasswordForStoringInConfigFile(inputadminpass.Value, ADMIN_PASSWORD_FORMAT)
        Else
            Session("SK_ADMIN_PANEL_PASSWORD") = UCase(inputadminpass.Value)
        End If
        ' An empty name never passes. The password match ignores case, for hashes too.
        If Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD) Then
            INPUT.Visible = True
            ADMININPUT.visible = False
            WRONGCOMBINATION.Text = ""
        Else
            INPUT.Visible = False
            ADMININPUT.visible = True
            WRONGCOMBINATION.Text = "Wrong name/password conbination!"
            If ADMIN_PASSWORD_FORMAT <> "" Then
                WRONGCOMBINATION.Text = WRONGCOMBINATION.Text & "<br>You are using " & ADMIN_PASSWORD_FORMAT & " method to encode password. May be configuration of application was changed and you need to change hash code for password again. Run <a href=""HashPassword.aspx"">/HashPassword.aspx</a> page."
            End If
        End If
    End Sub

    Private Function GetDataSet() As DataSet

        lblinfo.Text = ""

        ' Month and day are not zero-padded, so month 3 and day 5 give "HCLog3_5_" followed by the
        ' four-digit year and ".xml".
        Dim strFilePath As String = LOGPATH & "\HCLog" & cal.SelectedDate.Month & "_" & cal.SelectedDate.Day & "_" & cal.SelectedDate.Year & ".xml"

        ' A missing file returns Nothing and sets the message in lblinfo. Callers check for
        ' Nothing before binding.
        If Not System.IO.File.Exists(strFilePath) Then 'file not exists
            lblinfo.Text = "Logs for selected date " & cal.SelectedDate.ToShortDateString & " are not exists!"
            Return Nothing
        End If

        Dim ds As DataSet = New DataSet
        lblinfo.Text = "Logs from " & LOGPATH & "\HCLog" & cal.SelectedDate.Month & "_" & cal.SelectedDate.Day & "_" & cal.SelectedDate.Year & ".xml file"
        ' ReadXml infers tables from the file, and only Tables(0) is used later.
        ds.ReadXml(strFilePath)

        Return ds

    End Function

    Private Sub BindGrid(ByVal ds As DataSet)

        grid.DataSource = ds.Tables(0)
        ' Binds the whole page. A bound DataTable goes through its DefaultView, which is how the
        ' sort set in gridusers_SortCommand reaches the grid.
        Me.DataBind()

    End Sub

    Sub gridusers_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs)

        Dim ds As DataSet = GetDataSet()
        If ds Is Nothing Then Return
        ' No direction is kept, so each click on a column sorts it ascending again.
        ds.Tables(0).DefaultView.Sort = e.SortExpression
        If Not ds Is Nothing Then BindGrid(ds)

    End Sub

    Public Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Response.Expires = -1
        Response.CacheControl = "No-cache"

        If Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD) Then
            INPUT.Visible = True
            ADMININPUT.visible = False
        Else
            INPUT.Visible = False
            ADMININPUT.visible = True
        End If

    End Sub

    Sub cal_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cal.SelectionChanged

        Dim ds As DataSet = GetDataSet()
        If Not ds Is Nothing Then
            grid.Visible = True
            BindGrid(ds)
        Else
            grid.Visible = False
        End If

    End Sub

End Class
