' Lets a logged-on administrator assign folder definitions, each with its own rights and limits,
' to a user or group name, and keeps them as one row per name in the XML file FOLDERSINFOFILE.
' AddPath collects folders one at a time into an array held in the session. AddNewUser then joins
' each field across those folders with '|' and appends the result as a new row. The grid handlers
' edit, delete, sort and page the stored rows, and each of them rereads the file through
' GetDataSet and BindGrid. The admin name and password test in CheckAdminNamepass and Page_Load
' decides whether the input panel or the login panel is shown. ISADVERSION switches between names
' typed in or fetched by Getlist_Click and names read from USERSANDGROUPSINFOFILE, and it also
' hides the quota inputs.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Xml
Imports garmeTix.Module1
Public Class usermanager
    Inherits System.Web.UI.Page
    Protected WithEvents lblinfo As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Folders collected for the name being set up. VB's inclusive upper bound gives indexes 0 to
    ''' 100. AddPath reloads the array from the session and saves it back there, because page fields
    ''' do not survive between postbacks.
    ''' </summary>
    Dim foldersCols(100) As folderInfo
    ''' <summary>
    ''' Number of filled entries in foldersCols, which is also the index where AddPath writes the
    ''' next folder.
    ''' </summary>
    Dim foldersCount As Integer
    ''' <summary>
    ''' One folder definition as entered in the form. Every member is a string, and AddNewUser
    ''' writes each one to the file column of the same meaning.
    ''' </summary>
    Private Structure folderInfo
        Dim Description As String
        Dim Location As String
        Dim Name As String
        Dim Quota As String
        Dim CanModify As String
        Dim CanUpload As String
        Dim CanZip As String
        Dim CanUnzip As String
        Dim CanSetAttrib As String
        Dim MaxFileSize As String
        Dim UnUploaded As String
        Dim Properties As String
    End Structure
    Protected WithEvents Table1 As System.Web.UI.WebControls.Table
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents sendnamepass As System.Web.UI.WebControls.Button
    Protected WithEvents inputadminname As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents inputadminpass As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents ADMININPUT As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents UsernameCell As System.Web.UI.WebControls.TableCell
    Protected WithEvents inputName As System.Web.UI.WebControls.TextBox
    Protected WithEvents NameList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Getlist As System.Web.UI.WebControls.Button
    Protected WithEvents inputType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ShowHomePath As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents inputHomeDirectory As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblDetectedHomeDirectory As System.Web.UI.WebControls.Label
    Protected WithEvents inputLocation As System.Web.UI.WebControls.TextBox
    Protected WithEvents inputfolderName As System.Web.UI.WebControls.TextBox
    Protected WithEvents inputDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents TablerowQuota As System.Web.UI.WebControls.TableRow
    Protected WithEvents inputQuota As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputQuotaInteger As System.Web.UI.WebControls.TextBox
    Protected WithEvents inputRead As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputModify As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputUpload As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputZip As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputSetattrib As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputUnzip As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputMaxfilesize As System.Web.UI.WebControls.DropDownList
    Protected WithEvents inputMaxfilesizeInteger As System.Web.UI.WebControls.TextBox
    Protected WithEvents inputUnuploaded As System.Web.UI.WebControls.TextBox
    Protected WithEvents lstProperties As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblProperties As System.Web.UI.WebControls.Label
    Protected WithEvents btnAddProperty As System.Web.UI.WebControls.Button
    Protected WithEvents chkPropertyCanRead As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPropertyCanWrite As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkPropertyCanChange As System.Web.UI.WebControls.CheckBox
    Protected WithEvents shownFOLDERSINFOFILE As System.Web.UI.WebControls.Label
    Protected WithEvents Table2 As System.Web.UI.WebControls.Table
    Protected WithEvents Button3 As System.Web.UI.WebControls.Button
    Protected WithEvents PathsTable As System.Web.UI.WebControls.Literal
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button
    Protected WithEvents addnewuserbutton As System.Web.UI.WebControls.Button
    Protected WithEvents NEtFrameworkNotInstalled As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ShowPaths As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents InputUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnShowPaths As System.Web.UI.WebControls.Button
    Protected WithEvents lblShowPaths As System.Web.UI.WebControls.Label
    Protected WithEvents grid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents INPUT As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents WRONGCOMBINATION As System.Web.UI.WebControls.Literal


    Private designerPlaceholderDeclaration As Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    ''' <summary>
    ''' Reads the whole folders file and marks its first row deleted, so the table's default view,
    ''' which the grid shows, leaves that row out. The file itself is not rewritten here.
    ''' </summary>
    Private Function GetDataSet() As DataSet
        Dim ds As New DataSet
        ds.ReadXml(FOLDERSINFOFILE)
        ds.Tables(0).Rows(0).Delete()
        Return ds
    End Function

#Region "DataGrid related code"

    ''' <summary>
    ''' Applies the sort expression saved by gridusers_SortCommand, so paging, editing and every
    ''' other rebind keep the chosen order. Me.DataBind binds the whole page, not only the grid.
    ''' </summary>
    Private Sub BindGrid(ByVal ds As DataSet)
        ds.Tables(0).DefaultView.Sort = Session("SK_USERMANAGER_SORT_EXPRESSION")
        grid.DataSource = ds.Tables(0)
        Me.DataBind()
    End Sub
#End Region
    ''' <summary>
    ''' Validates the folder form, appends one folderInfo to the session list and redraws the HTML
    ''' summary of every folder collected so far. Nothing is written to the file here; AddNewUser
    ''' does that.
    ''' </summary>
    Sub AddPath(ByVal source As Object, ByVal e As EventArgs)
        Dim path As folderInfo
        Dim i As Integer
        Dim outputLocation As String
        Dim outputName As String
        Dim outputDescription As String
        Dim outputQuota As String
        Dim outputCanModify As String
        Dim outputCanUpload As String
        Dim outputCanZip As String
        Dim outputCanUnzip As String
        Dim outputCanSetAttrib As String
        Dim outputMaxFileSize As String
        Dim outputUnUploaded As String
        Dim outputProperties As String
        lblinfo.Text = ""
        ' Location may be blank only when the home-directory box is ticked, while the folder name
        ' is always required. Doubling quotes keeps an empty string empty, so both tests amount to
        ' emptiness checks.
        If ((Not inputHomeDirectory.Checked And (Me.inputLocation.Text.Replace("'", "''") = "")) Or (Me.inputfolderName.Text.Replace("'", "''") = "")) Then
            lblinfo.Text = "Fields 'Folder location' and 'Folder name' are required!"
            Exit Sub
        End If

        ' The number box is checked only while it is visible, which
        ' inputquota_SelectedIndexChanged ties to a unit other than "NO". IsNumeric alone would
        ' accept "1.5" or "1,5", so a separator test follows to require a whole number.
        If inputQuotaInteger.Visible = True Then
            If IsNumeric(inputQuotaInteger.Text) = False Then
                lblinfo.Text = "In the field 'Disk quota' must be numeric value!"
                Exit Sub
            Else
                If ((inputQuotaInteger.Text.IndexOf(".") <> -1) Or (inputQuotaInteger.Text.IndexOf(",") <> -1)) Then
                    lblinfo.Text = "In the field 'Disk quota' must be integer value!"
                    Exit Sub
                End If
            End If
        End If

        ' Same whole-number rule as the quota, applied to the maximum upload size.
        If inputMaxfilesizeInteger.Visible = True Then
            If IsNumeric(inputMaxfilesizeInteger.Text) = False Then
                lblinfo.Text = "In the field 'Max size of uploading file' must be numeric value!"
                Exit Sub
            Else
                If ((inputMaxfilesizeInteger.Text.IndexOf(".") <> -1) Or (inputMaxfilesizeInteger.Text.IndexOf(",") <> -1)) Then
                    lblinfo.Text = "In the field 'Max size of uploading file' must be integer value!"
                    Exit Sub
                End If
            End If
        End If

        ' A ticked home-directory box stores the literal token %HOME% instead of a path. The path
        ' shown by inputHomeDirectory_CheckedChanged is only displayed, never stored.
        If inputHomeDirectory.Checked Then
            path.Location = "%HOME%"
        Else
            path.Location = Me.inputLocation.Text
        End If
        path.Name = Me.inputfolderName.Text
        path.Description = Me.inputDescription.Text
        ' For any entry other than the first, the typed number is joined with the selected unit
        ' value, so text "500" and value v give "500" followed by v. For the first entry, its
        ' value is stored on its own.
        If inputQuota.SelectedIndex <> 0 Then
            path.Quota = Me.inputQuotaInteger.Text + inputQuota.SelectedItem.Value
        Else
            path.Quota = Me.inputQuota.SelectedItem.Value
        End If

        path.CanModify = Me.inputModify.SelectedItem.Value
        path.CanUpload = Me.inputUpload.SelectedItem.Value
        path.CanZip = Me.inputZip.SelectedItem.Value
        path.CanUnzip = Me.inputUnzip.SelectedItem.Value
        path.CanSetAttrib = Me.inputSetattrib.SelectedItem.Value
        If inputMaxfilesize.SelectedIndex <> 0 Then
            path.MaxFileSize = Me.inputMaxfilesizeInteger.Text + inputMaxfilesize.SelectedItem.Value
        Else
            path.MaxFileSize = Me.inputMaxfilesize.SelectedItem.Value
        End If

        path.UnUploaded = Me.inputUnuploaded.Text
        ' The label holds entries built by btnAddProperty_Click, each ending in "*". Only the
        ' final "*" is dropped, so "A:READ+WRITE+*B:READ+*" is stored as "A:READ+WRITE+*B:READ+".
        path.Properties = Me.lblProperties.Text
        If path.Properties.EndsWith("*") Then
            path.Properties = path.Properties.Remove(path.Properties.Length - 1, 1)
        End If
        ' A missing session count converts to 0, and the stored array is loaded only when a count
        ' exists, so the first folder goes into this request's fresh array.
        foldersCount = Session("SK_USERMANAGER_FOLDERS_COUNT")
        If Not Session("SK_USERMANAGER_FOLDERS_COUNT") Is Nothing Then
            foldersCols = Session("SK_USERMANAGER_FOLDERS_COLS")
        End If
        ' Writes at the current count, then increments and saves both, so the next AddPath appends
        ' after this entry.
        foldersCols(foldersCount) = path
        foldersCount = foldersCount + 1
        Session("SK_USERMANAGER_FOLDERS_COUNT") = foldersCount
        Session("SK_USERMANAGER_FOLDERS_COLS") = foldersCols
        ' The summary is rebuilt from scratch on every add, numbering folders from 1.
        PathsTable.Text = ""
        For i = 0 To (foldersCount - 1)
            outputLocation = foldersCols(i).Location
            outputName = foldersCols(i).Name
            outputDescription = foldersCols(i).Description
            ' Quota is read and shown only when ISADVERSION is off, matching the quota row that
            ' Page_Load hides in that mode.
            If Not ISADVERSION Then outputQuota = foldersCols(i).Quota
            outputCanModify = foldersCols(i).CanModify
            outputCanUpload = foldersCols(i).CanUpload
            outputCanZip = foldersCols(i).CanZip
            outputCanUnzip = foldersCols(i).CanUnzip
            outputCanSetAttrib = foldersCols(i).CanSetAttrib
            outputMaxFileSize = foldersCols(i).MaxFileSize
            outputUnUploaded = foldersCols(i).UnUploaded
            outputProperties = foldersCols(i).Properties
            PathsTable.Text += "<font color=""#ffcc00"">Folder #" & CStr(i + 1) & "</font><BR><TABLE width=""700"" border=""0"">"
            PathsTable.Text += "<TR><TD width=""100"">Folder location:</TD><TD>" & outputLocation & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Folder name:</TD><TD>" & outputName & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Description:</TD><TD>" & outputDescription & "</TD></TR>"
            If Not ISADVERSION Then
                PathsTable.Text += "<TR><TD width=""100"">Disk quota:</TD><TD>" & outputQuota & "</TD></TR>"
            End If
            PathsTable.Text += "<TR><TD width=""100"">Can modify:</TD><TD>" & outputCanModify & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Can upload:</TD><TD>" & outputCanUpload & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Can zip:</TD><TD>" & outputCanZip & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Can unzip:</TD><TD>" & outputCanUnzip & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Can set attributes:</TD><TD>" & outputCanSetAttrib & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Max size of uploading file:</TD><TD>" & outputMaxFileSize & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Prohibit extensions:</TD><TD>" & outputUnUploaded & "</TD></TR>"
            PathsTable.Text += "<TR><TD width=""100"">Properties:</TD><TD>" & outputProperties & "</TD></TR>"
            PathsTable.Text += "</TABLE>"
        Next
        ' Clears the pending properties and ticks both rights boxes again, ready for the next
        ' folder.
        lblProperties.Text = ""
        chkPropertyCanRead.Checked = True
        chkPropertyCanWrite.Checked = True
    End Sub

    ''' <summary>
    ''' Discards the session folder list and clears the name and summaries, so the next AddPath
    ''' starts a new list. With ISADVERSION on, it brings back the free-text name box that
    ''' Getlist_Click may have swapped for the drop-down.
    ''' </summary>
    Sub ResetUser(ByVal source As Object, ByVal e As EventArgs)
        Session("SK_USERMANAGER_FOLDERS_COUNT") = Nothing
        Session("SK_USERMANAGER_FOLDERS_COLS") = Nothing
        NameList.SelectedIndex = 0
        inputName.Text = ""
        PathsTable.Text = ""
        lblProperties.Text = ""
        chkPropertyCanRead.Checked = True
        chkPropertyCanWrite.Checked = True
        If ISADVERSION Then
            NameList.Visible = False
            inputName.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Turns the folders collected in the session into one row of the folders file for the chosen
    ''' name, then reloads the grid and resets the form. Every exit before WriteXml leaves the file
    ''' untouched.
    ''' </summary>
    Sub AddNewUser(ByVal source As Object, ByVal e As EventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""
        ' Only the visible name control is tested: the drop-down fails on its placeholder at index
        ' 0, and the text box fails when empty.
        If ((NameList.Visible And NameList.SelectedIndex = 0) Or (inputName.Visible And Me.inputName.Text.Replace("'", "''") = "")) Then
            lblinfo.Text = "Empty " + Me.inputType.SelectedItem.Value + " name!"
            Exit Sub
        End If
        Dim importingLocation As String
        Dim importingName As String
        Dim importingDescription As String
        Dim importingQuota As String
        Dim importingCanModify As String
        Dim importingCanUpload As String
        Dim importingCanZip As String
        Dim importingCanUnzip As String
        Dim importingCanSetAttrib As String
        Dim importingMaxFileSize As String
        Dim importingUnuploaded As String
        Dim importingProperties As String

        Dim foldersDs As DataSet
        Dim row As DataRow
        Dim checkrow As DataRow
        Dim objName As String
        Dim i As Integer

        If (NameList.Visible = True) Then
            objName = Me.NameList.SelectedItem.Value
        Else
            objName = Me.inputName.Text
        End If
        ' Only AddPath sets the count, and always to 1 or more, so a missing count means no folder
        ' was added.
        If Session("SK_USERMANAGER_FOLDERS_COUNT") Is Nothing Then
            lblinfo.Text = "You must add at least one folder!"
            Exit Sub
        End If
        foldersDs = New DataSet
        ' The file is read directly rather than through GetDataSet, so its first row counts toward
        ' the row limit and takes part in the duplicate-name check.
        foldersDs.ReadXml(FOLDERSINFOFILE)
        If ISPERSONAL AndAlso foldersDs.Tables(0).Rows.Count > 5 Then
            lblinfo.Text = "Personal version don't allow to add more than 5 paths!"
            Exit Sub
        End If
        For i = 0 To (foldersDs.Tables(0).Rows.Count - 1)
            checkrow = foldersDs.Tables(0).Rows(i)
            ' Names are compared ignoring case, so "Sales" and "SALES" count as the same name.
            If String.Compare(checkrow.Item("name"), objName, True) = 0 Then
                lblinfo.Text = "Folders for user or group """ & objName & """ already seted! "
                Exit Sub
            End If
        Next
        ' Each field is joined across folders in the same order, so the i-th segment of every
        ' column belongs to the i-th folder. For example, folders at C:\a and the home token give
        ' folderlocation "C:\a|%HOME%". The strings start as Nothing, which &= treats as empty.
        For i = 0 To (Session("SK_USERMANAGER_FOLDERS_COUNT") - 1)
            importingLocation &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Location & "|"
            importingName &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Name & "|"
            importingDescription &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Description & "|"
            importingQuota &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Quota & "|"
            importingCanModify &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).CanModify & "|"
            importingCanUpload &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Canupload & "|"
            importingCanZip &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Canzip & "|"
            importingCanUnzip &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Canunzip & "|"
            importingCanSetAttrib &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).CanSetAttrib & "|"
            importingMaxFileSize &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Maxfilesize & "|"
            importingUnuploaded &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Unuploaded & "|"
            importingProperties &= Session("SK_USERMANAGER_FOLDERS_COLS")(i).Properties & "|"
        Next
        ' The loop ran at least once, so each string ends with one extra "|". Removing it leaves
        ' n-1 separators for n folders.
        If (importingLocation.EndsWith("|")) Then
            importingLocation = importingLocation.Remove(importingLocation.Length - 1, 1)
        End If
        If (importingName.EndsWith("|")) Then
            importingName = importingName.Remove(importingName.Length - 1, 1)
        End If
        If (importingDescription.EndsWith("|")) Then
            importingDescription = importingDescription.Remove(importingDescription.Length - 1, 1)
        End If
        If (importingQuota.EndsWith("|")) Then
            importingQuota = importingQuota.Remove(importingQuota.Length - 1, 1)
        End If
        If (importingCanModify.EndsWith("|")) Then
            importingCanModify = importingCanModify.Remove(importingCanModify.Length - 1, 1)
        End If
        If (importingCanUpload.EndsWith("|")) Then
            importingCanUpload = importingCanUpload.Remove(importingCanUpload.Length - 1, 1)
        End If
        If (importingCanZip.EndsWith("|")) Then
            importingCanZip = importingCanZip.Remove(importingCanZip.Length - 1, 1)
        End If
        If (importingCanUnzip.EndsWith("|")) Then
            importingCanUnzip = importingCanUnzip.Remove(importingCanUnzip.Length - 1, 1)
        End If
        If (importingCanSetAttrib.EndsWith("|")) Then
            importingCanSetAttrib = importingCanSetAttrib.Remove(importingCanSetAttrib.Length - 1, 1)
        End If
        If (importingMaxFileSize.EndsWith("|")) Then
            importingMaxFileSize = importingMaxFileSize.Remove(importingMaxFileSize.Length - 1, 1)
        End If
        If (importingUnuploaded.EndsWith("|")) Then
            importingUnuploaded = importingUnuploaded.Remove(importingUnuploaded.Length - 1, 1)
        End If
        If (importingProperties.EndsWith("|")) Then
            importingProperties = importingProperties.Remove(importingProperties.Length - 1, 1)
        End If
        ' The new row takes the schema of the table read from the file, so every column named
        ' below must exist in it.
        row = foldersDs.Tables(0).NewRow()
        row.Item("name") = objName
        row.Item("type") = inputType.SelectedItem.Value
        row.Item("folderlocation") = importingLocation
        row.Item("foldername") = importingName
        row.Item("description") = importingDescription
        row.Item("quota") = importingQuota
        row.Item("modify") = importingCanModify
        row.Item("upload") = importingCanUpload
        row.Item("zip") = importingCanZip
        row.Item("unzip") = importingCanUnzip
        row.Item("setattrib") = importingCanSetAttrib
        row.Item("maxfilesize") = importingMaxFileSize
        row.Item("unuploaded") = importingUnuploaded
        row.Item("properties") = importingProperties

        foldersDs.Tables(0).Rows.Add(row)
        ' The whole dataset is written back, replacing the file's contents.
        foldersDs.WriteXml(FOLDERSINFOFILE)
        foldersDs.Dispose()

        Dim ds As DataSet
        ' Rebinding through GetDataSet shows the file as just saved. ResetUser then clears the
        ' session list so the next add starts fresh.
        ds = GetDataSet()
        BindGrid(ds)
        lblinfo.Text = "Folders for " + Me.inputType.SelectedItem.Value + " """ & row.Item("name") & """ was added success! "
        ResetUser(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Stores the entered name upper-cased, and the password either hashed with
    ''' ADMIN_PASSWORD_FORMAT or upper-cased. It then compares both to ADMINNAME and ADMINPASSWORD
    ''' ignoring case. The session values let Page_Load repeat the same test on later first loads.
    ''' </summary>
    Sub CheckAdminNamepass(ByVal source As Object, ByVal e As EventArgs)
        Session("SK_ADMIN_PANEL_NAME") = UCase(Me.inputadminname.Value)
        If ADMIN_PASSWORD_FORMAT <> "" Then
            Session("SK_ADMIN_PANEL_PASSWORD") = FormsAuthentication.HashPasswordForStoringInConfigFile(Me.inputadminpass.Value, ADMIN_PASSWORD_FORMAT)
        Else
            Session("SK_ADMIN_PANEL_PASSWORD") = UCase(Me.inputadminpass.Value)
        End If

        If (Session("SK_ADMIN_PANEL_NAME") <> "") And (UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME)) And (UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD)) Then
            Me.INPUT.Visible = True
            Me.ADMININPUT.Visible = False
            WRONGCOMBINATION.Text = ""
        Else
            Me.INPUT.Visible = False
            Me.ADMININPUT.Visible = True
            WRONGCOMBINATION.Text = "Wrong name/password conbination!"
            If ADMIN_PASSWORD_FORMAT <> "" Then
                ' Shown only when a hash format is set, pointing to HashPassword.aspx to produce a
                ' new hash for the configured password.
                WRONGCOMBINATION.Text += "<br>You are using " & ADMIN_PASSWORD_FORMAT & " method to encode password. May be configuration of application was changed and you need to change hash code for password again. Run <a href=""HashPassword.aspx"">/HashPassword.aspx</a> page."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the edit-row text boxes into each file row whose name equals the first cell of the
    ''' edited grid item. Matching by name rather than by index avoids the offset caused by
    ''' GetDataSet hiding the file's first row. Values are stored as typed, so the '|' separated
    ''' layout written by AddNewUser survives only if the admin keeps it.
    ''' </summary>
    Public Sub gridusers_UpdateCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        Dim editds As DataSet
        Dim i As Integer
        Dim Drv As DataRow

        Dim infofds As New DataSet
        infofds.ReadXml(FOLDERSINFOFILE)

        For i = 0 To infofds.Tables(0).Rows.Count - 1
            Drv = infofds.Tables(0).Rows(i)
            ' The loop has no Exit For, so every row with this name is updated.
            If Drv.Item("name") = e.Item.Cells(0).Text Then
                Drv.Item("folderlocation") = CType(e.Item.FindControl("txtpath"), TextBox).Text
                Drv.Item("foldername") = CType(e.Item.FindControl("txtpathnames"), TextBox).Text
                Drv.Item("description") = CType(e.Item.FindControl("txtdescription"), TextBox).Text
                ' With ISADVERSION on, the stored quota is kept as it was.
                If Not ISADVERSION Then Drv.Item("quota") = CType(e.Item.FindControl("txtquota"), TextBox).Text
                Drv.Item("modify") = CType(e.Item.FindControl("txtModify"), TextBox).Text
                Drv.Item("upload") = CType(e.Item.FindControl("txtupload"), TextBox).Text
                Drv.Item("zip") = CType(e.Item.FindControl("txtzip"), TextBox).Text
                Drv.Item("unzip") = CType(e.Item.FindControl("txtunzip"), TextBox).Text
                Drv.Item("setattrib") = CType(e.Item.FindControl("txtsetattrib"), TextBox).Text
                Drv.Item("maxfilesize") = CType(e.Item.FindControl("txtmaxfilesize"), TextBox).Text
                Drv.Item("unuploaded") = CType(e.Item.FindControl("txtunuploaded"), TextBox).Text
                Drv.Item("properties") = CType(e.Item.FindControl("txtproperties"), TextBox).Text
            End If
        Next
        infofds.WriteXml(FOLDERSINFOFILE)
        infofds.Dispose()
        ' Leaving edit mode before rebinding shows the row read-only again.
        grid.EditItemIndex = -1

        editds = GetDataSet()
        BindGrid(editds)
    End Sub

    ''' <summary>
    ''' Removes the first file row whose name equals the grid item's first cell. Delete only marks
    ''' the row, and WriteXml leaves deleted rows out of the file.
    ''' </summary>
    Public Sub gridusers_DeleteCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        lblinfo.Text = ""
        Dim editds As DataSet
        Dim i As Integer
        Dim Drv As DataRow

        Dim infofds As New DataSet
        infofds.ReadXml(FOLDERSINFOFILE)

        For i = 0 To infofds.Tables(0).Rows.Count - 1
            Drv = infofds.Tables(0).Rows(i)
            If Drv.Item("name") = e.Item.Cells(0).Text Then
                infofds.Tables(0).Rows(i).Delete()
                Exit For
            End If
        Next
        infofds.WriteXml(FOLDERSINFOFILE)
        infofds.Dispose()

        ' Returning to page 0 keeps the grid from pointing past its last page after the row count
        ' drops.
        grid.CurrentPageIndex = 0


        editds = GetDataSet()
        BindGrid(editds)

    End Sub

    ''' <summary>
    ''' Stores the expression in the session rather than on the grid, so every later BindGrid
    ''' applies it.
    ''' </summary>
    Public Sub gridusers_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub

        ' Rebind the dataset with the new sort expression
        Session("SK_USERMANAGER_SORT_EXPRESSION") = e.SortExpression
        Dim sortds As DataSet
        sortds = GetDataSet()
        BindGrid(sortds)
    End Sub

    ''' <summary>
    ''' Only the page index changes here, and the data is reread from the file on every page move.
    ''' </summary>
    Public Sub gridusers_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        grid.CurrentPageIndex = e.NewPageIndex

        'Apply the same sort that existed on the Column.SortExpression when paging

        Dim griddata As DataSet
        griddata = GetDataSet()
        BindGrid(griddata)

    End Sub

    ''' <summary>
    ''' The edit index is the item's position within the current page, as the DataGrid reports it.
    ''' </summary>
    Public Sub gridusers_EditCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        Dim editds As DataSet
        grid.EditItemIndex = e.Item.ItemIndex
        editds = GetDataSet()
        BindGrid(editds)
    End Sub

    ''' <summary>
    ''' Discards the edits by rebinding from the file without saving anything.
    ''' </summary>
    Public Sub gridusers_CancelCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs)
        If Not AdminLoggedOn(Session) Then Exit Sub
        Dim canceleditds As DataSet
        grid.EditItemIndex = -1
        canceleditds = GetDataSet()
        BindGrid(canceleditds)
    End Sub
    ''' <summary>
    ''' Disables caching, then acts on the first request only. It clears any leftover folder list,
    ''' sets up the name controls for the ISADVERSION mode, fills the property list, and shows the
    ''' grid only if the session admin credentials still match.
    ''' </summary>
    Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim infods As DataSet
        Dim lstProperty As ListItem

        Response.Expires = -1
        Response.CacheControl = "No-cache"
        If Not Page.IsPostBack Then
            Dim xml As XmlDocument
            Dim parentNode As XmlNode
            Dim selectNodes As XmlNodeList
            Dim parentElement As XmlNode
            Session("SK_USERMANAGER_FOLDERS_COUNT") = Nothing
            Session("SK_USERMANAGER_FOLDERS_COLS") = Nothing
            NEtFrameworkNotInstalled.Visible = False
            If ISADVERSION Then
                TablerowQuota.Visible = False
                grid.Columns(5).Visible = False
                Getlist.Visible = True
                inputName.Visible = True
            Else
                NameList.Visible = True
                ' Called directly so NameList is filled from USERSANDGROUPSINFOFILE for the
                ' initially selected type.
                inputtype_SelectedIndexChanged(Me, Nothing)
                ShowHomePath.Visible = False
            End If

            shownFOLDERSINFOFILE.Text = FOLDERSINFOFILE

            xml = New XmlDocument
            ' Each custom_properties/property element under the root adds its first child's text
            ' as a choice. Load throws if the file is missing under CURPATH\Data.
            xml.Load(CURPATH & "\Data\properties.xml")
            parentElement = xml.DocumentElement
            selectNodes = parentElement.SelectNodes("custom_properties/property")
            For Each parentNode In selectNodes
                lstProperties.Items.Add(parentNode.ChildNodes(0).InnerText)
            Next

            ' Same test as CheckAdminNamepass, run on the session values it stored.
            If (Session("SK_ADMIN_PANEL_NAME") <> "") And (UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME)) And (UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD)) Then
                Me.INPUT.Visible = True
                Me.ADMININPUT.Visible = False

                infods = GetDataSet()
                BindGrid(infods)

            Else
                Me.INPUT.Visible = False
                Me.ADMININPUT.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Any unit other than "NO" shows the number box, which AddPath then validates and joins with
    ''' the unit.
    ''' </summary>
    Public Sub inputquota_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles inputQuota.SelectedIndexChanged
        If inputQuota.SelectedItem.Value <> "NO" Then
            inputQuotaInteger.Visible = True
        Else
            inputQuotaInteger.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the quota list, applied to the maximum upload size.
    ''' </summary>
    Public Sub inputmaxfilesize_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles inputMaxfilesize.SelectedIndexChanged
        If inputMaxfilesize.SelectedItem.Value <> "NO" Then
            inputMaxfilesizeInteger.Visible = True
        Else
            inputMaxfilesizeInteger.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' Switches the name input between a drop-down and a text box for the selected type. Index 2 is
    ''' the free-text "Groups Union" case in both modes. Otherwise, with ISADVERSION on, names are
    ''' typed or fetched by Getlist_Click; with it off, NameList is filled from the table in
    ''' USERSANDGROUPSINFOFILE named by the selected value.
    ''' </summary>
    Public Sub inputtype_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles inputType.SelectedIndexChanged
        Dim ds As DataSet
        Dim row As DataRow
        If ISADVERSION Then
            If inputType.SelectedIndex <> 2 Then
                UsernameCell.Text = Me.inputType.SelectedItem.Value + " name:"
                Getlist.Text = "Get list of " + Me.inputType.SelectedItem.Value + "s"
                NameList.Visible = False
                inputName.Visible = True
                Getlist.Visible = True
            Else
                UsernameCell.Text = "Any name for<BR>Groups Union:"
                NameList.Visible = False
                inputName.Visible = True
                Getlist.Visible = False
            End If
        Else
            If inputType.SelectedIndex <> 2 Then
                inputName.Visible = False
                NameList.Visible = True
                UsernameCell.Text = Me.inputType.SelectedItem.Value + " name:"

                ds = New DataSet
                ds.ReadXml(USERSANDGROUPSINFOFILE)
                ds.Tables("user").Rows(0).Delete()
                ds.Tables("group").Rows(0).Delete()
                NameList.Items.Clear()
                ' Index 0 is a placeholder, which AddNewUser and inputHomeDirectory_CheckedChanged
                ' treat as no selection.
                NameList.Items.Add("----Select " + Me.inputType.SelectedItem.Value + "----")
                NameList.Items(0).Selected = True
                For Each row In ds.Tables(Me.inputType.SelectedItem.Value).Rows
                    NameList.Items.Add(row.Item("name"))
                Next
                ds.Dispose()
            Else
                UsernameCell.Text = "Any name for<BR>Groups Union:"
                NameList.Visible = False
                inputName.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills NameList with the domain's groups when the type is "Group", and with its members for
    ''' any other type. Depending on GET_AD_INFO_TYPE, it either runs ADCOMInfo.aspx and reads
    ''' results back from the SK_AD_COM_RETERROR and SK_AD_COM_RETVAL session keys, or calls
    ''' ADGetInfo.
    ''' </summary>
    Public Sub Getlist_Click(ByVal source As Object, ByVal e As EventArgs) Handles Getlist.Click
        Dim domain As String
        Dim cmd As ADSIOperationType
        Dim value As String
        Dim errortext As String
        Dim RetVal() As Object
        ' The domain is the part of the logged-on identity before the first backslash, so
        ' "DOMAIN\name" gives "DOMAIN". A name without a backslash is used whole.
        domain = User.Identity.Name.Split("\"c)(0)

        If Me.inputType.SelectedItem.Value = "Group" Then
            ' The setting is compared ignoring case.
            If String.Compare(GET_AD_INFO_TYPE, "GARMETIX_COM", True) = 0 Then
                Server.Execute("ADCOMInfo.aspx?command=GETGROUPSOFTHEDOMAIN" & "&domain=" & Server.UrlEncode(domain))
                errortext = Session("SK_AD_COM_RETERROR")
                If errortext = "" Then
                    RetVal = Session("SK_AD_COM_RETVAL")
                End If
            Else
                cmd = ADSIOperationType.GET_GROUPS_OF_THE_DOMAIN
                value = ""
                RetVal = ADGetInfo(cmd, domain, value, errortext)
            End If
        Else
            If String.Compare(GET_AD_INFO_TYPE, "GARMETIX_COM", True) = 0 Then
                Server.Execute("ADCOMInfo.aspx?command=GETMEMBERSOFTHEDOMAIN" & "&domain=" & Server.UrlEncode(domain))
                errortext = Session("SK_AD_COM_RETERROR")
                If errortext = "" Then
                    RetVal = Session("SK_AD_COM_RETVAL")
                End If
            Else
                cmd = ADSIOperationType.GET_MEMBERS_OF_THE_DOMAIN
                value = ""
                RetVal = ADGetInfo(cmd, domain, value, errortext)
            End If
        End If

        ' errortext may still be Nothing here, and VB compares Nothing equal to "", so a missing
        ' error counts as success.
        If errortext <> "" Then
            lblinfo.Text = "Can't get group names of the logged on user. Returned error's description: " & errortext & " See Troubleshooting section in readme.htm how to fix it!<BR>"
            lblinfo.Text += " Or contact with developer to got help."
            Exit Sub
        Else
            ' The list is replaced, with the placeholder at index 0, and shown in place of the
            ' text box.
            NameList.Items.Clear()
            NameList.Items.Add("----Select " + Me.inputType.SelectedItem.Value + "----")
            NameList.Items(0).Selected = True

            For Each RetVal1 As String In RetVal
                NameList.Items.Add(RetVal1)
            Next
            inputName.Visible = False
            NameList.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Unticking re-enables the location box. Ticking disables it and, when a name is chosen, looks
    ''' up that name's home path in the same two ways as Getlist_Click, only to display it. AddPath
    ''' still stores %HOME%.
    ''' </summary>
    Private Sub inputHomeDirectory_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles inputHomeDirectory.CheckedChanged
        Dim domain, homePath, errortext As String
        If Not inputHomeDirectory.Checked Then
            inputLocation.Enabled = True
            lblDetectedHomeDirectory.Text = ""
        Else
            inputLocation.Enabled = False
            ' Same emptiness test as AddNewUser, negated, and the type must also be the second
            ' list entry.
            If Not ((NameList.Visible And NameList.SelectedIndex = 0) Or (inputName.Visible And Me.inputName.Text.Replace("'", "''") = "")) And Me.inputType.SelectedIndex = 1 Then
                Dim value As String
                domain = User.Identity.Name.Split("\"c)(0)
                If NameList.Visible Then
                    value = Me.NameList.SelectedItem.Value
                Else
                    value = Me.inputName.Text
                End If
                If String.Compare(GET_AD_INFO_TYPE, "GARMETIX_COM", True) = 0 Then
                    Server.Execute("ADCOMInfo.aspx?command=GETHOMEDIR" & "&domain=" & Server.UrlEncode(domain) & "&user=" & Server.UrlEncode(value))
                    errortext = Session("SK_AD_COM_RETERROR")
                    homePath = Session("SK_AD_COM_RETVAL")
                Else
                    homePath = ADGetInfo(ADSIOperationType.GET_HOME_DIR, domain, value, errortext)
                End If
                ' An empty result is reported together with whatever error text the lookup
                ' returned.
                If homePath <> "" Then
                    lblDetectedHomeDirectory.Text = "Detected Home Path for " & value & " user is '" & homePath & "'"
                Else
                    lblDetectedHomeDirectory.Text = "Home Path for " & value & " user is empty! Error: " & errortext
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Appends one "name:RIGHTS*" entry to the label: read only gives "Prop:READ+*", and no boxes
    ''' ticked gives "Prop:*". The label keeps growing until AddPath stores it with the folder.
    ''' </summary>
    Private Sub btnAddProperty_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddProperty.Click
        Dim property_rights As String = ""

        If chkPropertyCanRead.Checked Then property_rights &= "READ+"
        If chkPropertyCanWrite.Checked Then property_rights &= "WRITE+"

        lblProperties.Text &= Me.lstProperties.SelectedItem.Value & ":" & property_rights & "*"
    End Sub
End Class
