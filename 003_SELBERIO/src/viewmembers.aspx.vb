' Lets a logged-in admin view and change the members of one group, named by the "name"
' query-string value, in the XML file at USERSANDGROUPSINFOFILE. Each group row keeps its member
' ids as a pipe-delimited string such as "|2|5|". ShowList reads that string to split the user
' table into members, shown in the grid, and non-members, placed in the drop-down. AddNewUser and
' gridusers_DeleteCommand rewrite the string, save the whole DataSet back to the file, then call
' ShowList so both lists match the saved file.
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports dzlib.CDZIPLib

Public Class viewmembers
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblinfo As System.Web.UI.WebControls.Label
    Protected WithEvents Table1 As System.Web.UI.WebControls.Table
    Protected WithEvents addnewuserbutton As System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' Shows the path of the XML file; it is set once, on the first request.
    ''' </summary>
    Protected WithEvents shownUSERSANDGROUPSINFOFILE As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the error text set by CheckAdminNamepass, which clears it again after a correct login.
    ''' </summary>
    Protected WithEvents WRONGCOMBINATION As System.Web.UI.WebControls.Literal
    Protected WithEvents sendnamepass As System.Web.UI.WebControls.Button
    Protected WithEvents output As System.Web.UI.WebControls.Literal
    Protected WithEvents NEtFrameworkNotInstalled As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents INPUT As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ADMININPUT As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents inputadminname As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents inputadminpass As System.Web.UI.HtmlControls.HtmlInputText
    ''' <summary>
    ''' ShowList binds this grid to the user rows left after non-members are removed, so it lists
    ''' the group's current members; gridusers_DeleteCommand reads cell 0 as the id and cell 1 as
    ''' the name.
    ''' </summary>
    Protected WithEvents grid As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' ShowList fills this with users not yet in the group; the selected value is the id that
    ''' AddNewUser appends.
    ''' </summary>
    Protected WithEvents userslst As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Addlabel As System.Web.UI.WebControls.Label
    Protected WithEvents SelectLabel As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        Response.Expires = -1
        ' No caching, so each visit reloads membership from the file instead of showing a stale
        ' copy.
        Response.CacheControl = "No-cache"

        ' When ISADVERSION is set, the response is replaced by a notice and ended, so nothing
        ' below runs.
        If ISADVERSION Then
            Response.Clear()
            Response.Write("This page is only for Standard version (Not Active Directory version)!!!")
            Response.End()
            Exit Sub
        End If

        ' Only the first request builds the view here; on postbacks the event handlers call
        ' ShowList themselves after they change the file.
        If Not Page.IsPostBack Then
            Me.shownUSERSANDGROUPSINFOFILE.Text = USERSANDGROUPSINFOFILE

            'Chack if ASP.NET 1.1 is correctly installed
            NEtFrameworkNotInstalled.Visible = False

            ' The group name comes from the query string, so it is HTML-encoded before it goes
            ' into the label text.
            Addlabel.Text = "Add members to '" & Server.HtmlEncode(Request.QueryString("name")) & "' group: "

            'Check if Name/Passcombination is correct
            If Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD) Then

                ' INPUT holds the editing controls and ADMININPUT the login form; exactly one of
                ' them is shown.
                INPUT.Visible = True
                ADMININPUT.Visible = False

                'Show info
                ShowList()
            Else
                INPUT.Visible = False
                ADMININPUT.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds both lists from the file on every call. For a group whose users string is "|2|",
    ''' with user rows 1, 2 and 3 left after the first row is dropped, ids 1 and 3 go to the
    ''' drop-down and the grid keeps only id 2.
    ''' </summary>
    Sub ShowList()
        Dim SelectString As String = Request.QueryString("name")

        Dim ds As New DataSet
        ds.ReadXml(USERSANDGROUPSINFOFILE)

        userslst.Visible = True
        addnewuserbutton.Visible = True
        SelectLabel.Visible = True

        userslst.Items.Clear()
        Dim NewRow As DataRow
        Dim newitem As ListItem

        Dim users As String = ""
        Dim i As Integer
        ' Names match without regard to case, and the first matching group wins; if no group
        ' matches, users stays empty and every user counts as a non-member.
        For i = 0 To ds.Tables("group").Rows.Count - 1
            NewRow = ds.Tables("group").Rows(i)
            If UCase(NewRow("name")) = UCase(SelectString) Then
                users = NewRow("users")
                Exit For
            End If
        Next i

        i = 0
        ' The first user row is dropped before the split, so it appears in neither the drop-down
        ' nor the grid.
        ds.Tables("user").Rows.RemoveAt(0)
        While i <= ds.Tables("user").Rows.Count - 1
            NewRow = ds.Tables("user").Rows(i)
            ' The id is searched with a pipe on each side so that id 2 does not match inside
            ' "|12|"; this needs the stored string to start and end with a pipe.
            If users.LastIndexOf("|" & NewRow("id") & "|") = -1 Then
                'Add items to sortlist
                newitem = New ListItem
                newitem.Text = NewRow("name")
                newitem.Value = NewRow("id")
                userslst.Items.Add(newitem)

                'Remove After Add
                ds.Tables("user").Rows.RemoveAt(i)
                'Repeat i
                i = i - 1
            End If
            ' After a removal, i was lowered by one, so this step leaves it on the same index,
            ' which now holds the next row; without that, the row after each removed one would be
            ' skipped.
            i = i + 1
        End While

        ' When no one is left to add, the add controls are hidden and the label says the group
        ' already holds all users.
        If userslst.Items.Count = 0 Then
            userslst.Visible = False
            addnewuserbutton.Visible = False
            SelectLabel.Visible = False
            Addlabel.Text = "<BR>&nbsp;Group '" & Server.HtmlEncode(Request.QueryString("name")) & "' includes all available users."
        End If

        grid.DataSource = ds.Tables("user")

        ' The page-level DataBind binds the grid to the table, which now holds only members.
        DataBind()

    End Sub

    ''' <summary>
    ''' Handles the login form: it stores the typed name and password in Session, then checks them
    ''' against ADMINNAME and ADMINPASSWORD with the same case-insensitive test as Page_Load.
    ''' </summary>
    Sub CheckAdminNamepass(ByVal source As System.Object, ByVal e As System.EventArgs)
        'Save Name/Password for 20 minutes
        Session("SK_ADMIN_PANEL_NAME") = UCase(inputadminname.Value)
        ' Both values are stored upper-cased (the password hashed when ADMIN_PASSWORD_FORMAT is set), matching the case-insensitive check below.
        Session("SK_ADMIN_PANEL_PASSWORD") = If(ADMIN_PASSWORD_FORMAT <> "", System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(inputadminpass.Value, ADMIN_PASSWORD_FORMAT), UCase(inputadminpass.Value))

        'Check if Name/Passcombination is correct
        If Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD) Then
            INPUT.Visible = True
            ADMININPUT.Visible = False

            WRONGCOMBINATION.Text = ""

            'Bind Datagrid
            Dim ds As DataSet
            ds = GetDataSet()
            BindGrid(ds)
        Else
            ' On a mismatch, the login form stays visible with the error text.
            INPUT.Visible = False
            ADMININPUT.Visible = True

            WRONGCOMBINATION.Text = "Wrong name/password conbination!"

        End If
    End Sub

    Private Function GetDataSet() As DataSet
        Dim ds As New DataSet

        Return ds
    End Function

    Private Sub BindGrid(ByVal ds As DataSet)
    End Sub

    Sub ResetUser(ByVal source As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Appends the selected id to the group's users string, so "|2|" becomes "|2|5|" for id 5; this
    ''' needs the string to already end with a pipe.
    ''' </summary>
    Sub AddNewUser(ByVal source As System.Object, ByVal e As System.EventArgs)
        ' Nothing is read or written unless AdminLoggedOn(Session) is true; the delete and paging
        ' handlers use the same guard.
        If Not AdminLoggedOn(Session) Then Exit Sub
        Dim SelectString As String = Request.QueryString("name")

        lblinfo.Text = ""

        'Save users to file (users and groups)
        Dim ds As New DataSet
        ds.ReadXml(USERSANDGROUPSINFOFILE)

        Dim i As Integer
        Dim NewRow As DataRow

        ' If no group matches, no row changes and the file is written back unchanged.
        For i = 0 To ds.Tables("group").Rows.Count - 1
            NewRow = ds.Tables("group").Rows(i)
            If UCase(NewRow("name")) = UCase(SelectString) Then
                With NewRow
                    .Item("users") = .Item("users") & userslst.SelectedItem.Value & "|"
                End With
                Exit For
            End If
        Next i

        ' The whole DataSet is written back, replacing the file with every table that was read.
        ds.WriteXml(USERSANDGROUPSINFOFILE)
        ds.Dispose()

        lblinfo.Text = "User '" & userslst.SelectedItem.Text & "' was added to group success! "

        ShowList()
    End Sub

    ''' <summary>
    ''' Removes a member by replacing "|id|" with a single "|", so removing id 2 from "|2|5|" gives
    ''' "|5|" and keeps the delimiters around the other ids.
    ''' </summary>
    Sub gridusers_DeleteCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        Dim SelectString As String = Request.QueryString("name")

        lblinfo.Text = ""

        'Save users to file (users and groups)
        Dim ds As New DataSet
        ds.ReadXml(USERSANDGROUPSINFOFILE)

        Dim i As Integer
        Dim NewRow As DataRow

        For i = 0 To ds.Tables("group").Rows.Count - 1
            NewRow = ds.Tables("group").Rows(i)
            If UCase(NewRow("name")) = UCase(SelectString) Then
                NewRow("users") = Replace(NewRow("users"), "|" & e.Item.Cells(0).Text & "|", "|")
                Exit For
            End If
        Next i

        ds.WriteXml(USERSANDGROUPSINFOFILE)
        ds.Dispose()

        lblinfo.Text = "User '" & e.Item.Cells(1).Text & "' was removed success! "

        ' The grid has fewer rows after a removal, so paging goes back to the first page to keep
        ' the index within range.
        grid.CurrentPageIndex = 0

        ShowList()

    End Sub

    ''' <summary>
    ''' The new page shows only after the grid is bound again, so ShowList reloads the file and
    ''' rebinds it.
    ''' </summary>
    Sub gridusers_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        grid.CurrentPageIndex = e.NewPageIndex
        ShowList()
    End Sub
End Class
