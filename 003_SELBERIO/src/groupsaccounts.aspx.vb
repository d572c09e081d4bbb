' Serves an admin page that lists, adds, renames, deletes and sorts the groups kept in the XML
' file named by USERSANDGROUPSINFOFILE. Login puts the entered name and password (hashed or
' uppercased) into Session. Page_Load and CheckAdminNamepass then compare them with ADMINNAME and
' ADMINPASSWORD to choose between the login block and the group editor. Each change handler reads
' the whole file into a fresh DataSet, edits the group table and writes the whole file back, then
' reloads through GetDataSet and rebinds through BindGrid. The sort column lives in Session so
' rebinds keep it, and the edited row is tracked by the grid's EditItemIndex across postbacks.
Imports System.Web.UI.WebControls

Public Class groupsaccounts
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents output As System.Web.UI.WebControls.Literal
    Protected WithEvents sendnamepass As System.Web.UI.WebControls.Button
    Protected WithEvents inputadminname As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents inputadminpass As System.Web.UI.HtmlControls.HtmlInputText
    ''' <summary>
    ''' ADMININPUT holds the login form and INPUT holds the group editor; each login check makes one
    ''' of them visible and hides the other.
    ''' </summary>
    Protected WithEvents ADMININPUT As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents NEtFrameworkNotInstalled As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents WRONGCOMBINATION As System.Web.UI.WebControls.Literal
    Protected WithEvents lblinfo As System.Web.UI.WebControls.Label
    Protected WithEvents Table1 As System.Web.UI.WebControls.Table
    Protected WithEvents addnewgroupbutton As System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents grid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents shownUSERSANDGROUPSINFOFILE As System.Web.UI.WebControls.Label
    Protected WithEvents INPUT As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents butselect As System.Web.UI.WebControls.Button
    Protected WithEvents inputname As System.Web.UI.WebControls.TextBox

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Response.Expires = -1
        Response.CacheControl = "No-cache"

        ' When Main.ISADVERSION is set, the page writes only a notice and ends the response, so
        ' nothing below runs.
        If Main.ISADVERSION Then
            Response.Clear()
            Response.Write("This page is only for Standard version (Not Active Directory version)!!!")
            Response.End()
            Exit Sub
        End If

        ' Login state is only checked on first load; postbacks keep panel visibility and grid
        ' contents from view state and rely on each handler to rebind.
        If Not Page.IsPostBack Then
            NEtFrameworkNotInstalled.Visible = False
            shownUSERSANDGROUPSINFOFILE.Text = USERSANDGROUPSINFOFILE

            Dim thereisadmin = Session("SK_ADMIN_PANEL_NAME") <> ""
            ' Both sides are uppercased, so the name and password matches ignore case; an empty
            ' session name makes the whole test false.
            If (thereisadmin And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME)) And (UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD)) Then 'HE IS LOGGED ON
                INPUT.Visible = True
                ADMININPUT.Visible = False


                Dim ds As DataSet = GetDataSet() 'DATASET FORM XMLFILE
                BindGrid(ds)

            Else 'HE WAS NOT LOGGED ONE
                INPUT.Visible = False
                ADMININPUT.Visible = True
            End If

        End If

    End Sub

    Sub CheckAdminNamepass(ByVal source As Object, ByVal e As EventArgs)
        'CHECK ADMIN NAM/PASS SEE WHAT ADMIN GIVE US
        Session("SK_ADMIN_PANEL_NAME") = UCase(inputadminname.Value)
        ' With a format set, the hash helper turns the typed password into a hex digest string;
        ' with no format, the plain text is uppercased instead. ADMINPASSWORD must therefore hold
        ' whichever form matches.
        Session("SK_ADMIN_PANEL_PASSWORD") = If(ADMIN_PASSWORD_FORMAT <> "", System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(inputadminpass.Value, ADMIN_PASSWORD_FORMAT), UCase(inputadminpass.Value))

        Dim thereisadmin = Session("SK_ADMIN_PANEL_NAME") <> ""
        If (thereisadmin And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME)) And (UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD)) Then
            INPUT.Visible = True
            ADMININPUT.Visible = False
            WRONGCOMBINATION.Text = ""
            Dim ds As DataSet = GetDataSet()
            BindGrid(ds)
        Else
            INPUT.Visible = False
            ADMININPUT.Visible = True
            WRONGCOMBINATION.Text = "Wrong name/password conbination!"
        End If
    End Sub

    Private Function GetDataSet() As DataSet
        Dim ds As New DataSet()

        ds.ReadXml(USERSANDGROUPSINFOFILE)
        ' Marks the first group row as deleted without saving. The default view skips deleted
        ' rows, so that group never shows in the grid, while the add and rename duplicate checks,
        ' which read the file afresh, still see it.
        ds.Tables("group").Rows(0).Delete()

        Return ds
    End Function

    ''' <summary>
    ''' Applies the saved sort expression to the table's default view, which the DataGrid displays
    ''' because a bound DataTable supplies its DefaultView.
    ''' </summary>
    Private Sub BindGrid(ByVal ds As DataSet)

        'test sorting
        ds.Tables("group").DefaultView.Sort = Session("SK_GROUPSACCOUNTS_SORT_EXPRESSION")
        '/test sorting

        grid.DataSource = ds.Tables("group")
        ' Page-level DataBind binds the grid along with every other bound control on the page.
        DataBind()

    End Sub

    Sub ResetGroup(ByVal source As Object, ByVal e As EventArgs)
        inputname.Text = ""
    End Sub

    Sub AddNewGroup(ByVal source As Object, ByVal e As EventArgs)
        ' Like each grid handler, this exits silently unless AdminLoggedOn accepts the session, so
        ' no change is written without that check passing.
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""
        ' Doubling quotes never changes whether the text is empty, so only a zero-length name is
        ' rejected; a name made of spaces passes.
        If inputname.Text.Replace("'", "''") = "" Then
            lblinfo.Text = "Empty name!"
            Exit Sub
        End If

        Dim groupname As String = inputname.Text 'new

        ' new groups - add
        Dim dsadd As New DataSet()
        dsadd.ReadXml(USERSANDGROUPSINFOFILE)

        Dim iii As Integer
        ' The duplicate check ignores case and covers every row in the file, including the first
        ' row that the grid hides. For example, adding "sales" when "Sales" exists stops with a
        ' message and writes nothing.
        For iii = 0 To dsadd.Tables("group").Rows.Count - 1
            Dim dr As DataRow = dsadd.Tables("group").Rows(iii)
            If Microsoft.VisualBasic.UCase(dr.Item("name")) = Microsoft.VisualBasic.UCase(groupname) Then
                lblinfo.Text = "Group '" & groupname & "' already exist! "
                Exit Sub
            End If
        Next


        ' The name keeps the casing the admin typed, and the new row is appended at the end of the
        ' table, so it lands last in the rewritten file.
        Dim drnew As DataRow = dsadd.Tables("group").NewRow

        drnew.Item("name") = groupname
        drnew.Item("users") = "|"

        dsadd.Tables("group").Rows.Add(drnew)

        ' The whole DataSet is written back, replacing the file with every table that was read
        ' from it.
        dsadd.WriteXml(USERSANDGROUPSINFOFILE)
        dsadd.Dispose()
        ' /new groups - add



        Dim ds As DataSet = GetDataSet()
        BindGrid(ds)

        lblinfo.Text = "Group '" & groupname & "' was added success! "

        ' Clears the name box only after a successful add; on failure the typed name stays for
        ' correction.
        ResetGroup(Me, Nothing)
    End Sub

    Public Sub gridusers_UpdateCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""
        Dim ds As DataSet

        Dim dsedit As New DataSet()
        dsedit.ReadXml(USERSANDGROUPSINFOFILE)

        Dim iii As Integer

        ' The edit template supplies the new name in txtname and the original name in txtoldname;
        ' the old name is what locates the row to rename.
        Dim groupname As String = CType(e.Item.FindControl("txtname"), TextBox).Text
        Dim oldgroupname As String = CType(e.Item.FindControl("txtoldname"), Literal).Text


        ' A change of case only, such as "sales" to "Sales", counts as no change: edit mode is
        ' closed and nothing is written.
        If UCase(groupname) <> UCase(oldgroupname) Then
            For iii = 0 To dsedit.Tables("group").Rows.Count - 1
                Dim dr As DataRow = dsedit.Tables("group").Rows(iii)
                If Microsoft.VisualBasic.UCase(dr.Item("name")) = Microsoft.VisualBasic.UCase(groupname) Then
                    lblinfo.Text = "Group '" & groupname & "' already exist! "
                    ' On a clash the handler returns before rebinding, so the row stays in edit
                    ' mode with the message shown.
                    Exit Sub
                End If
            Next
        Else
            grid.EditItemIndex = -1
            ds = GetDataSet()
            BindGrid(ds)
            Exit Sub
        End If

        For iii = 0 To dsedit.Tables("group").Rows.Count - 1
            Dim dr As DataRow = dsedit.Tables("group").Rows(iii)
            ' Only the first row whose name matches the old name, ignoring case, is renamed; its
            ' other columns, including users, are left unchanged.
            If Microsoft.VisualBasic.UCase(dr.Item("name")) = Microsoft.VisualBasic.UCase(oldgroupname) Then 'find row

                dr.Item("name") = groupname 'rename group
                Exit For
            End If
        Next

        ' If no row matched, the file is still rewritten with its content as read.
        dsedit.WriteXml(USERSANDGROUPSINFOFILE) 'WRITE INTO XMLFILE
        dsedit.Dispose()

        grid.EditItemIndex = -1
        ds = GetDataSet()
        BindGrid(ds)
    End Sub

    Public Sub gridusers_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""
        Dim ds As DataSet

        Dim dsedit As New DataSet()
        dsedit.ReadXml(USERSANDGROUPSINFOFILE)

        Dim iii As Integer
        For iii = 0 To dsedit.Tables("group").Rows.Count - 1
            Dim dr As DataRow = dsedit.Tables("group").Rows(iii)
            ' Matches the grid's first cell text exactly, including case, and removes only the
            ' first match. Delete marks the row, WriteXml leaves deleted rows out, and the file is
            ' written back even when nothing matched.
            If dr.Item("name") = e.Item.Cells(0).Text Then 'find row and delete
                dsedit.Tables("group").Rows(iii).Delete()
                Exit For
            End If
        Next

        dsedit.WriteXml(USERSANDGROUPSINFOFILE) 'WRITE INTO XMLFILE

        ds = GetDataSet()
        BindGrid(ds)

    End Sub

    Public Sub gridusers_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub

        ' The expression stays in Session, so rebinds from any handler keep the same order until
        ' another header is clicked.
        Session("SK_GROUPSACCOUNTS_SORT_EXPRESSION") = e.SortExpression 'Save in session how has to be sorted

        Dim ds As DataSet = GetDataSet()
        BindGrid(ds)

    End Sub

    Public Sub gridusers_EditCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub

        ' Setting the index before binding is what makes the grid render that row with its edit
        ' template.
        grid.EditItemIndex = e.Item.ItemIndex
        Dim ds As DataSet = GetDataSet()
        BindGrid(ds)

    End Sub

    Public Sub gridusers_CancelCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub

        grid.EditItemIndex = -1
        Dim ds As DataSet = GetDataSet()
        BindGrid(ds)

    End Sub

    Sub SelectBtn_Click(ByVal sender As Object, ByVal e As CommandEventArgs)
        ' The group name is URL-encoded so that names with spaces or symbols reach
        ' viewmembers.aspx intact in the name parameter.
        Response.Redirect("viewmembers.aspx?name=" & Server.UrlEncode(e.CommandArgument))
    End Sub


End Class
