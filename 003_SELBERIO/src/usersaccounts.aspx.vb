Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Web.Mail
Imports System.IO

Public Class usersaccounts
    Inherits Page

    Protected WithEvents output As Literal

    Protected WithEvents sendnamepass As Button
    Protected WithEvents inputadminname As HtmlInputText
    Protected WithEvents inputadminpass As HtmlInputText
    Protected WithEvents ADMININPUT As HtmlGenericControl

    Protected WithEvents NEtFrameworkNotInstalled As HtmlGenericControl
    Protected WithEvents WRONGCOMBINATION As Literal

    Protected WithEvents lblinfo As Label
    Protected WithEvents Table1 As Table

    Protected WithEvents addnewuserbutton As Button
    Protected WithEvents Panel1 As Panel
    Protected WithEvents grid As DataGrid
    Protected WithEvents shownUSERSANDGROUPSINFOFILE As Label

    Protected WithEvents INPUT As HtmlGenericControl
    Protected WithEvents inputname As TextBox
    Protected WithEvents inputpassword As TextBox

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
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
        Response.Expires = -1 'Mozila
        Response.CacheControl = "No-cache"  ' Netscape


        If ISADVERSION Then
            Response.Clear()
            Response.Write("This page is only for Standard version (Not Active Directory version)!!!")
            Response.End()
            Return
        End If
        If Page.IsPostBack = False Then
            NEtFrameworkNotInstalled.Visible = False
            shownUSERSANDGROUPSINFOFILE.Text = USERSANDGROUPSINFOFILE
            Dim result

            result = Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = Ucase(ADMINNAME)
            result = result And UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = Ucase(ADMINPASSWORD)

            If (result) Then
                INPUT.Visible = True
                ADMININPUT.Visible = False
                ' bind data to DataGrid
                Dim ds As DataSet
                ds = GetDataSet()
                BindGrid(ds)

            Else
                INPUT.Visible = False
                ADMININPUT.Visible = True
            End If

        End If

    End Sub

    Public Sub CheckAdminNamepass(ByVal source As Object, ByVal e As System.EventArgs)

        Session("SK_ADMIN_PANEL_NAME") = UCase(inputadminname.Value)
        Session("SK_ADMIN_PANEL_PASSWORD") = If(ADMIN_PASSWORD_FORMAT <> "", System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(inputadminpass.Value, ADMIN_PASSWORD_FORMAT), UCase(inputadminpass.Value))

        Dim result
        result = Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = Ucase(ADMINNAME)
        result = result And UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = Ucase(ADMINPASSWORD)

        If (result) Then
            INPUT.Visible = True
            ADMININPUT.Visible = False
            WRONGCOMBINATION.Text = ""
            ' bind data to DataGrid
            Dim ds As DataSet
            ds = GetDataSet()
            BindGrid(ds)
        Else
            INPUT.Visible = False
            ADMININPUT.Visible = True
            WRONGCOMBINATION.Text = "Wrong name/password conbination!"
        End If
    End Sub

    Private Function GetDataSet() As DataSet
        Dim ds As New DataSet
        ds.ReadXml(USERSANDGROUPSINFOFILE)
        ' remove main first row, admin
        ds.Tables("user").Rows(0).Delete()
        Return ds
    End Function

    Private Sub BindGrid(ByVal ds As DataSet)
        ' apply save option for DataGrid command
        ds.Tables("user").DefaultView.Sort = Session("SK_USERSACCOUNTS_SORT_EXPRESSION")
        grid.DataSource = ds.Tables("user")

        DataBind()
    End Sub

    Public Sub ResetUser(ByVal source As Object, ByVal e As EventArgs)

        inputname.Text = ""
        inputpassword.Text = ""

    End Sub


    Public Sub AddNewUser(ByVal source As Object, ByVal e As EventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""
        Dim i As Integer
        Dim kk As Integer = 1

        If inputname.Text.Replace("'", "''") = "" Then
            lblinfo.Text = "Empty name!"
            Return
        End If

        ' name and password are stored as typed
        '---------------------------------
        Dim qname As String = inputname.Text
        Dim qpassword As String = inputpassword.Text

        'use XML to load correct data(quoted/unquoted) from file
        Dim ds As New DataSet
        ds.ReadXml(USERSANDGROUPSINFOFILE)
        If (ISPERSONAL) Then
            If ds.Tables("user").Rows.Count > 5 Then
                lblinfo.Text = "Personal version don't allow to add more than 5 users!"
                Exit Sub
            End If
        End If

        'check if user already exist
        '------------------------------
        Dim curr As DataRow

        For i = 1 To ds.Tables("user").Rows.Count - 1
            'safe comparing with not case safe names
            curr = ds.Tables("user").Rows(i)
            If (Ucase(curr("name")) = Ucase(qname)) Then
                lblinfo.Text = "User '" + qname + "' already exist! "
                Return
            End If
            If (CInt(curr("id")) > kk) Then
                kk = curr("id")
            End If
        Next i

        Dim newRow As DataRow = ds.Tables("user").NewRow

        newRow("id") = kk + 1
        newRow("name") = qname
        newRow("password") = qpassword

        ds.Tables("user").Rows.Add(newRow)
        ds.WriteXml(USERSANDGROUPSINFOFILE)
        ds.Dispose()

        Dim updatedExist As DataSet
        ' update file
        ' ---------------------
        updatedExist = GetDataSet()
        BindGrid(updatedExist)

        lblinfo.Text = "User '" + qname + "' was added success! "

        ResetUser(Me, Nothing)


    End Sub

    Public Sub gridusers_UpdateCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""

        ' editing information in XML file
        ' -------------------------------
        Dim ds As New DataSet
        ds.ReadXml(USERSANDGROUPSINFOFILE)

        Dim i As Integer

        Dim qname As String = CType(e.Item.FindControl("txtname"), TextBox).Text

        ' check if new name is unique
        ' multiple usernames allowed, but no case safe
        '---------------------------------------------
        Dim curr As DataRow

        For i = 0 To ds.Tables("user").Rows.Count - 1
            'safe comparing with not case safe names
            curr = ds.Tables("user").Rows(i)
            If (Ucase(curr("name")) = Ucase(qname)) And (curr("id") <> e.Item.Cells(0).Text) Then
                lblinfo.Text = "User '" + qname + "' already exist! "
                Return
            End If
        Next i

        For i = 0 To ds.Tables("user").Rows.Count - 1
            curr = ds.Tables("user").Rows(i)
            If curr("id") = e.Item.Cells(0).Text Then

                ' Update in dataset, but not uploaded to file
                ' ------------------
                curr("name") = qname
                curr("password") = CType(e.Item.FindControl("txtpassword"), TextBox).Text
                Exit For
            End If
        Next

        ' write the dataset to disc (update file)
        ' used in case of admin change
        ' ------------------------------

        ds.WriteXml(USERSANDGROUPSINFOFILE)
        ds.Dispose()

        grid.EditItemIndex = -1

        ' regenerate command
        ' bind DataGrid from file dataset
        Dim updatedExist As DataSet
        updatedExist = GetDataSet()
        BindGrid(updatedExist)

    End Sub

    Public Sub gridusers_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""

        ' delete from XML file
        ' -------------------------------
        Dim ds As New DataSet
        ds.ReadXml(USERSANDGROUPSINFOFILE)

        Dim i As Integer
        Dim k As Integer

        Dim cur As DataRow
        Dim curg As DataRow
        For i = 0 To ds.Tables("user").Rows.Count - 1
            'check each group if has the searched user id
            'and remove the user id from its users list

            cur = ds.Tables("user").Rows(i)

            If cur("id") = e.Item.Cells(0).Text Then

                For k = 0 To ds.Tables("group").Rows.Count - 1
                    curg = ds.Tables("group").Rows(k)

                    ' if user id is in users list
                    If curg("users").IndexOf("|" & cur("id") & "|") <> -1 Then
                        curg("users") = Replace(curg("users"), "|" & cur("id") & "|", "|")
                    End If

                Next k

                ds.Tables("user").Rows(i).Delete()
                Exit For
            End If
        Next

        ds.WriteXml(USERSANDGROUPSINFOFILE)

        ' regenerate command
        grid.CurrentPageIndex = 0

        ' bind DataGrid from file dataset
        Dim updatedExist As DataSet
        updatedExist = GetDataSet()
        BindGrid(updatedExist)

    End Sub

    Public Sub gridusers_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        ' if apply different sort option, save this sort option 
        ' save the expression, ("name DESC","surname, name", etc.)
        Session("SK_USERSACCOUNTS_SORT_EXPRESSION") = e.SortExpression
        Dim ds As DataSet

        ds = GetDataSet()
        BindGrid(ds)

    End Sub

    Public Sub gridusers_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub

        grid.CurrentPageIndex = e.NewPageIndex
        Dim ds As DataSet
        ds = GetDataSet()
        BindGrid(ds)

    End Sub

    Public Sub gridusers_EditCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        grid.EditItemIndex = e.Item.ItemIndex
        ' bind data to DataGrid
        Dim ds As DataSet
        ds = GetDataSet()
        BindGrid(ds)

    End Sub

    Public Sub gridusers_CancelCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        grid.EditItemIndex = -1
        ' bind data to DataGrid
        Dim ds As DataSet
        ds = GetDataSet()
        BindGrid(ds)

    End Sub

End Class
