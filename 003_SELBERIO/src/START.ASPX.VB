Imports System
Imports System.IO
Imports System.Web
Imports System.Xml
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic

Imports System.Collections
Public Class StartPage
    Inherits System.Web.UI.Page

    Protected WithEvents lbl1 As System.Web.UI.WebControls.Label
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents topButton As System.Web.UI.WebControls.ImageButton
    Protected WithEvents design As System.Web.UI.WebControls.DropDownList
    Protected WithEvents StandartLoginTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents NEtFrameworkNotInstalled As System.Web.UI.HtmlControls.HtmlGenericControl

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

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

    Public Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        NEtFrameworkNotInstalled.Visible = False
        Response.Expires = -1
        Response.CacheControl = "No-cache"

        lbl1.Visible = False
        If (ISADVERSION AndAlso (User.Identity.Name = "")) Then
            lbl1.Text = "<img width=""16"" height=""16"" src=""images/errorsmall.gif""> You need to Turn ON Windows authentication at IIS manager. See <a target=""_blank"" href=""windowsauth.htm"">screenshot</a>"
            lbl1.Visible = True
            Exit Sub
        End If
        If Not Page.IsPostBack Then
            If APP_Start Then
                If USE_FTP_UPLOAD_DOWNLOAD Then
                    If FTP_SERVER_LOCAL_NAME = "" Then
                        FTP_SERVER_LOCAL_NAME = User.Identity.Name.Split("\")(0)
                    End If
                    If FTP_SERVER_GLOBAL_NAME = "" Then FTP_SERVER_GLOBAL_NAME = "ftp://" & FTP_SERVER_LOCAL_NAME
                    FTPROOT = "IIS://" & FTP_SERVER_LOCAL_NAME & "/MSFTPSVC/" & FTP_SITE_INDEX & "/Root"
                    If FTP_FOLDER_NAME <> "" Then FTPROOT &= "/" & FTP_FOLDER_NAME
                End If
                ENGLISHLocalizer = New Localizer(CURPATH & "\languages\English.xml")
                If USE_FTP_UPLOAD_DOWNLOAD Then
                    Try
                        garmeTix.FTPOperation(garmeTix.ADSIOperationType.DELETE_ENTRY, "", FTPROOT & "/SELBERIO", "", "", True, True)
                        garmeTix.FTPOperation(garmeTix.ADSIOperationType.ADD_VIRTUAL_DIR, "", FTPROOT, "SELBERIO", "", True, True)
                    Catch ex As Exception

                    End Try
                End If
                APP_Start = False
            End If
        End If
        Dim UserValue As String = Request.QueryString("User") & Request.Form("User")
        Dim Password As String = Request.QueryString("Password") & Request.Form("Password")
        Dim ShowFolders As Boolean = IIf(Request.QueryString("ShowFolders") <> "", True, False)
        Dim Path As String = Request.QueryString("path") & Request.Form("path")
        Dim IndGoto As String = Request.QueryString("goto") & Request.Form("goto")
        If ISADVERSION Then
            StandartLoginTable.Visible = False
            If ShowFolders Then
                LogInUser(Request.QueryString("User"), "", User.Identity.Name.Split("\")(0), ShowFolders, Path, IndGoto)
            Else
                LogInUser(User.Identity.Name.Split("\")(1), "", User.Identity.Name.Split("\")(0), ShowFolders, Path, IndGoto)
            End If
        Else
            If (UserValue <> "") Or (IndGoto <> "") Then
                LogInUser(UserValue, Password, "", ShowFolders, Path, IndGoto)
            End If
        End If
    End Sub
    Public Sub topButton_Click(ByVal s As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        LogInUser(txtUsername.Text, txtPassword.Text)
    End Sub
    Private Sub LogInUser(Optional ByVal UserName As String = "", Optional ByVal UserPassword As String = "", Optional ByVal Domain As String = "", Optional ByVal ShowFolders As Boolean = False, Optional ByRef Path As String = "", Optional ByRef IndGoto As String = "")
        Dim i As Integer, j As Integer
        Session("SK_ROOT") = ""
        Dim DirectAccess As DirectAccessType
        Dim DirectIndex As Integer
        Dim AccessDataSet As DataSet
        Dim Message As String
        Dim IsShortcutPath As Boolean
        Dim HaveGroups As Boolean
        '=============================================
        Dim IsOwnFolder As Boolean 'the user's own folder (%USERNAME%, %HOME%), listed first
        Dim Folders() As folder
        Dim originalPath As String
        SyncLock Sessions
            For ii As Integer = 0 To Sessions.Count - 1
                If String.Compare(Sessions(ii).SessionID, MyBase.Session.SessionID, True) = 0 Then
                    Sessions(ii).User = UserName
                End If
            Next
        End SyncLock
        If (MAX_SESSIONS_COUNT_FOR_SINGLE_USERNAME <> 0) Then
            Dim SessionCount As Integer = 0
            SyncLock Sessions
                For ii As Integer = 0 To Sessions.Count - 1
                    If String.Compare(Sessions(ii).User, UserName, True) = 0 Then
                        If String.Compare(Sessions(ii).SessionID, MyBase.Session.SessionID, True) <> 0 Then
                            SessionCount += 1
                        End If
                    End If
                Next
            End SyncLock
            If SessionCount >= MAX_SESSIONS_COUNT_FOR_SINGLE_USERNAME Then
                lbl1.Text = "User " & UserName & " already has " & SessionCount & " open sessions. Please wait up to " & Session.Timeout & " minutes before server will close sessions automaticaly. "
                lbl1.Text &= "In future always click LogOff button to close your session."
                lbl1.Visible = True
                Exit Sub
            End If
        End If
        IsOwnFolder = False
        DirectAccess = DirectAccessType.DonUseDirectAccess

        DirectIndex = -1

        IsShortcutPath = False
        AccessDataSet = New DataSet
        HaveGroups = False
        If IndGoto <> "" Then
            DirectAccess = DirectAccessType.ByIndex
            DirectIndex = IndGoto
        Else
            Dim GroupsString As String = ";" & UserName & ";"
            Message = "<img width=""16"" height=""16"" src=""images/errorsmall.gif""> Folders for user '" & UserName & "' or groups:"
            AccessDataSet.ReadXml(FOLDERSINFOFILE)
            If ISADVERSION Then
                For Each dsRow As DataRow In AccessDataSet.Tables(0).Rows
                    Select Case UCase(dsRow("type"))
                        Case "GROUP", "GROUPSUNION"
                            HaveGroups = True
                            Exit For
                    End Select
                Next
                If HaveGroups Then
                    Dim Groups() As Object
                    Dim mesg As String = ""
                    'First we got user groups
                    If String.Compare(GET_AD_INFO_TYPE, "GARMETIX_COM", True) = 0 Then
                        MyBase.Server.Execute("ADCOMInfo.aspx?command=GETGROUPSOFTHEUSER&domain=" & MyBase.Server.UrlEncode(Domain) & "&user=" & MyBase.Server.UrlEncode(UserName))
                        mesg = Session("SK_AD_COM_RETERROR")
                        If mesg = "" Then
                            Groups = Session("SK_AD_COM_RETVAL")
                        End If
                    Else
                        Groups = garmeTix.ADGetInfo(garmeTix.ADSIOperationType.GET_GROUPS_OF_THE_USER, Domain, UserName, mesg)
                    End If
                    If mesg <> "" Then
                        lbl1.Text = "Can't get group names of the logged on user. Returned error's description: " & mesg & " See Troubleshooting section in readme.htm how to fix it!<BR>"
                        lbl1.Text &= " Or contact with developer to got help."
                        lbl1.Visible = True
                        Exit Sub
                    End If
                    For Each group As Object In Groups
                        Dim GroupName As String = group
                        GroupsString &= GroupName & ";"
                        Message &= " '" & GroupName & "',"
                    Next
                End If
            Else
                Dim UsersAndGroupsDS As New DataSet
                UsersAndGroupsDS.ReadXml(USERSANDGROUPSINFOFILE)
                Dim FoundUserID As String = "" 'Found User's id
                For Each UserRow As DataRow In UsersAndGroupsDS.Tables("user").Rows
                    If UCase(UserRow("name")) = UCase(UserName) Then
                        If ShowFolders Then
                            FoundUserID = UserRow("id")
                            Exit For
                        Else
                            If UCase(UserRow("password")) = UCase(UserPassword) Then
                                FoundUserID = UserRow("id")
                                Exit For
                            End If
                        End If
                    End If
                Next
                If FoundUserID = "" Then
                    lbl1.Text = "<img width=""16"" height=""16"" src=""images/errorsmall.gif""> Logon Failed: Combination with name: " & UserName & " and password not found in database."
                    lbl1.Visible = True
                    Exit Sub
                End If
                For Each UserGroupRow As DataRow In UsersAndGroupsDS.Tables("group").Rows
                    If UserGroupRow("users").IndexOf("|" & FoundUserID & "|") <> -1 Then
                        GroupsString &= UserGroupRow("name") & ";"
                        Message &= " '" & UserGroupRow("name") & "',"
                    End If
                Next
                UsersAndGroupsDS.Dispose()
            End If
            If Message.EndsWith(",") Then
                Message = Left(Message, Message.Length - 1)
            End If
            Message &= " not found in database. Run <a href=""usermanager.aspx"">usermanager.aspx</a>"

            originalPath = Path

            Session("SK_LOGS") = New ArrayList
            Session("SK_FOLDERS") = Folders
            GroupsString = UCase(GroupsString)
            If ISPERSONAL AndAlso AccessDataSet.Tables(0).Rows.Count > 5 Then
                lbl1.Text = "You have paths defined for more than 5 users. Personal version don't allow this!"
                lbl1.Visible = True
                Exit Sub
            End If
            For Each AccessDataSetRow As DataRow In AccessDataSet.Tables(0).Rows
                Dim AccessName As String = UCase(AccessDataSetRow("name"))
                Dim AccessType As String = UCase(AccessDataSetRow("type"))

                Dim i1 As Integer = AccessName.IndexOf("\")
                Dim ShowThisGroup As Boolean = True
                If i1 <> -1 Then
                    If String.Compare(AccessName.Substring(0, i1), Domain, True) = 0 Then
                        AccessName = AccessName.Substring(i1 + 1, AccessName.Length - i1 - 1)
                    Else
                        ShowThisGroup = False
                    End If
                End If
                If ShowThisGroup And ((GroupsString.IndexOf(";" & AccessName & ";") <> -1) Or (AccessType = "GROUPSUNION")) Then
                    Dim AccessFolderLocation As String() = Split(AccessDataSetRow("folderlocation"), "|")
                    Dim AccessFolderName As String() = Split(AccessDataSetRow("foldername"), "|")
                    Dim AccessDescription As String() = Split(AccessDataSetRow("description"), "|")
                    Dim AccessQuota As String() = Split(AccessDataSetRow("quota"), "|")
                    Dim AccessModify As String() = Split(AccessDataSetRow("modify"), "|")
                    Dim AccessUpload As String() = Split(AccessDataSetRow("upload"), "|")
                    Dim AccessZip As String() = Split(AccessDataSetRow("zip"), "|")
                    Dim AccessUnzip As String() = Split(AccessDataSetRow("unzip"), "|")
                    Dim AccessSetAttrib As String() = Split(AccessDataSetRow("setattrib"), "|")
                    Dim AccessMaxfilesize As String() = Split(AccessDataSetRow("maxfilesize"), "|")
                    Dim AccessUnuploaded As String() = Split(AccessDataSetRow("unuploaded"), "|")
                    Dim Access_Properties As String() = Split(AccessDataSetRow("properties"), "|")

                    For i = 0 To UBound(AccessFolderLocation)
                        Dim NewFolder As New folder
                        If (originalPath <> "") AndAlso (originalPath.ToUpper.StartsWith(AccessFolderLocation(i).ToUpper)) Then
                            DirectAccess = DirectAccessType.ByLocation
                            DirectIndex = i
                        End If
                        If (originalPath <> "") AndAlso (originalPath.ToUpper.StartsWith(AccessFolderName(i).ToUpper)) Then
                            DirectAccess = DirectAccessType.ByName
                            DirectIndex = i
                        End If
                        If (AccessFolderLocation(i).ToUpper.LastIndexOf("%GROUPS_UNION_") <> -1) Then 'we have list of groups from which will be taken union group
                            For j = 1 To 20
                                If (AccessFolderLocation(i).ToUpper.LastIndexOf("%GROUPS_UNION_" & j & "%") <> -1) Then
                                    If Configuration.ConfigurationSettings.AppSettings("GROUPS_UNION_" & j) <> "" Then
                                        Dim GROUPS_UNION() As String = Split(Configuration.ConfigurationSettings.AppSettings("GROUPS_UNION_" & j).ToUpper, "|")
                                        'Here we selection union of group folders by user's group memembership
                                        'all found group are added to one folder.
                                        Dim WasSelected As Boolean = False
                                        For ij As Integer = 0 To UBound(GROUPS_UNION)
                                            If (GroupsString.IndexOf(";" & GROUPS_UNION(ij) & ";") <> -1) Then
                                                AccessFolderLocation(i) = AccessFolderLocation(i).ToUpper.Replace("%GROUPS_UNION_" & j & "%", GROUPS_UNION(ij))
                                                AccessFolderName(i) = AccessFolderName(i).Replace("%GROUPS_UNION_" & j & "%", GROUPS_UNION(ij))
                                                WasSelected = True
                                            End If
                                        Next
                                    Else
                                        lbl1.Text = "<img width=""16"" height=""16"" src=""images/errorsmall.gif"">""%GROUPS_UNION_" & j & "%"" exists in path '" & AccessFolderLocation(i) & "' but there is no this element in web.config file.<BR> "
                                        lbl1.Visible = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                        If AccessFolderLocation(i).ToUpper.LastIndexOf("%USERNAME%") <> -1 Then IsOwnFolder = True
                        If (String.Compare(AccessFolderLocation(i).ToUpper, "%HOME%", True) = 0) AndAlso (ISADVERSION) Then
                            'we must get home directory for the specified user from the active directory
                            Dim NewHomePath As String
                            Dim mesg As String = ""
                            If String.Compare(GET_AD_INFO_TYPE, "GARMETIX_COM", True) = 0 Then
                                MyBase.Server.Execute("ADCOMInfo.aspx?command=GETHOMEDIR&domain=" & MyBase.Server.UrlEncode(Domain) & "&user=" & MyBase.Server.UrlEncode(UserName))
                                mesg = Session("SK_AD_COM_RETERROR")
                                If mesg = "" Then
                                    NewHomePath = Session("SK_AD_COM_RETVAL")
                                End If
                            Else
                                NewHomePath = garmeTix.ADGetInfo(garmeTix.ADSIOperationType.GET_HOME_DIR, Domain, UserName, mesg)
                            End If
                            AccessFolderLocation(i) = NewHomePath
                            IsOwnFolder = True
                        End If
                        AccessFolderLocation(i) = AccessFolderLocation(i).ToUpper.Replace("%USERNAME%", UserName)
                        If AccessFolderLocation(i).Trim <> "" Then
                            NewFolder.Location = DeleteDangerouseRoots(CorrectPath(AccessFolderLocation(i)))
                            NewFolder.folderName = CorrectPath(Replace(AccessFolderName(i), "%USERNAME%", UserName))
                            NewFolder.Description = AccessDescription(i)
                            If ISADVERSION Then
                                NewFolder.Quota = 0 'For the advanced version we do not support quota
                            Else
                                NewFolder.Quota = StrSizetoDouble(AccessQuota(i))
                            End If
                            NewFolder.CanModify = StrToBln(AccessModify(i))
                            NewFolder.CanUpload = StrToBln(AccessUpload(i))
                            NewFolder.CanZip = StrToBln(AccessZip(i))
                            NewFolder.CanUnzip = StrToBln(AccessUnzip(i))
                            NewFolder.CanSetAttrib = StrToBln(AccessSetAttrib(i))
                            NewFolder.Maxfilesize = StrSizetoDouble(AccessMaxfilesize(i))
                            NewFolder.Unuploaded = AccessUnuploaded(i)
                            If Access_Properties(i) <> "" Then
                                Dim PropertyAccessArray As String() = Access_Properties(i).Split("*")
                                For ti As Integer = 0 To PropertyAccessArray.Length - 1
                                    NewFolder.Properties.Add(GetPropertyAccess(PropertyAccessArray(ti)))
                                Next
                            End If
                            If AUTO_CREATE_ROOT_FOLDERS Then
                                Try
                                    If Not Directory.Exists(NewFolder.Location) Then
                                        AddPath(NewFolder.Location)
                                    End If
                                Catch ex As Exception

                                End Try
                            End If

                            Addfolder(NewFolder, IsOwnFolder)
                            IsOwnFolder = False
                        End If
                    Next
                End If
            Next
            AccessDataSet.Dispose()
            If ShowFolders Then
                SubShowFolders()
                Exit Sub
            End If
            '=============================================================================
        End If
        If (Session("SK_FOLDERS") Is Nothing) Then
            lbl1.Text = Message
            lbl1.Visible = True
            Exit Sub
        End If
        If DirectAccess = DirectAccessType.DonUseDirectAccess Then
            Session("SK_CURRENT_FOLDER") = Session("SK_FOLDERS")(0)

        Else
            Session("SK_CURRENT_FOLDER") = Session("SK_FOLDERS")(DirectIndex)

        End If
        Session("SK_ROOT") = Session("SK_CURRENT_FOLDER").Location


        If Not Directory.Exists(Session("SK_ROOT")) Then

            lbl1.Text = "<img width=""16"" height=""16"" src=""images/errorsmall.gif""> Folder '" & Session("SK_ROOT") & "' not exists.<BR>"
            If ISADVERSION Then lbl1.Text &= "<br>Comment: If you try to get access to files located on another PC (using UNC paths like \\servername\folder) then you need to set BASIC authentication for SELBERIO application (check ""Basic"" and uncheck ""Windows integrated"" and ""Anonymous"" authentication).<BR>Also read this article <a href=""http://support.microsoft.com/default.aspx?scid=kb;EN-US;207671"">http://support.microsoft.com/default.aspx?scid=kb;EN-US;207671</a>"
            lbl1.Visible = True
            Exit Sub
        End If
        If DirectAccess = DirectAccessType.DonUseDirectAccess Then
            Session("SK_DIR") = ""
        Else
            If DirectAccess = DirectAccessType.ByName Then
                Session("SK_DIR") = DisCorrectPath(DeleteDangerouseRoots(CutRoot(originalPath, Session("SK_CURRENT_FOLDER").folderName)))
            Else
                If DirectAccess = DirectAccessType.ByLocation Then
                    Session("SK_DIR") = DisCorrectPath(DeleteDangerouseRoots(CutRoot(originalPath, Session("SK_ROOT"))))
                Else
                    If (DirectAccess = DirectAccessType.ByIndex) Then
                        Session("SK_DIR") = ""
                    End If
                End If
            End If
        End If
        If (((DirectAccess = DirectAccessType.ByName) Or (DirectAccess = DirectAccessType.ByLocation)) AndAlso (File.Exists(Session("SK_ROOT") & Session("SK_DIR")))) Then
            Session("SK_DIR") = DisCorrectPath(GetDir(Session("SK_DIR")))
            IsShortcutPath = True
        End If
        If (DirectAccess <> DirectAccessType.ByIndex) Then
            Session("SK_USER_NAME") = UserName
            Session("SK_USER_IP") = MyBase.Request.ServerVariables("REMOTE_ADDR")
            Session("SK_SORT_BY_NAME") = ""
            Session("SK_SORT_METHOD") = ""
            Session("SK_CHARSET") = "utf-8"
            Session("SK_TEMP_IND") = GenerateUserTempInd()
            Session("SK_TEMP_DIR_PATH") = TEMPDIR & Session("SK_TEMP_IND")
            GoodCreateDirectory(Session("SK_TEMP_DIR_PATH"), 0)
            If (String.Compare(SAVE_SETTINGS_BY, "name", True) = 0) Then
                Session("SK_SETTINGS") = ReadSettings(Session("SK_USER_NAME"))
            Else
                Session("SK_SETTINGS") = ReadSettings(Session("SK_USER_IP"))
            End If
            Session("SK_LANGUAGE") = New Localizer(SetLanguage())
            Session("SK_THEME") = SetTheme()
            Session("SK_WINDOW_SETTINGS") = SetWindowSettings()
            Session("SK_VIEW_TYPES") = ViewStr()
            Session("SK_ITEMS_IN_BUFFER") = New ArrayList
            Session("SK_LAST_TASK") = ""
            Session("SK_SHOW_FOLDERS_TREE") = GetShowTree()
            Session("SK_LOGS").Add(New Log(Date.Now.ToLongTimeString, Session("SK_USER_NAME"), "LOGIN", ""))
        End If
        Session("SK_COLUMNS") = SetColumns(Session)
        Session("SK_ROOT_NAME") = Session("SK_CURRENT_FOLDER").folderName
        Session("SK_VIRTUAL_PATH") = AnalysDownloadType(Session("SK_ROOT"), DOWNLOAD_TYPE, REPLACELOCALPATHS, WITHVIRTUALPATHS, REPLACE_BACKSLASH_WITH_SLASH, Session("SK_DIRECT_DOWNLOAD"))
        Session("SK_REPLACE_BACKSLASH") = REPLACE_BACKSLASH_WITH_SLASH
        Session("SK_ZIP_NAME") = ""
        Session("SK_ERROR_MESSAGE") = ""
        Session("SK_ZIP_CONTENT_PATH") = ""
        Session("SK_ZIP_CONTENT_FILE") = ""
        Session("SK_UPLOADED_FILES") = ""

        Session("SK_LOGS").Add(New Log(Date.Now.ToLongTimeString, Session("SK_USER_NAME"), "OPEN", Session("SK_ROOT")))
        If IsShortcutPath Then
            Response.Redirect("getfile.aspx?file=" & DeleteDangerouseRoots(GetName(originalPath)))
        Else
            Response.Redirect("main.aspx")
        End If
    End Sub
    Private Function GetShowTree() As Boolean
        Dim se As String = GetSettingsValue(Session("SK_SETTINGS"), "SHOW_FOLDERS_TREE")
        If se = "yes" Then Return True
        se = GetSettingsValue(Session("SK_SETTINGS"), "SHOW_FOLDERS_TREE")
        If se = "no" Then Return False
        Return SHOW_FOLDERS_TREE
    End Function
    Private Function CutRoot(ByRef FullPath As String, ByRef RootPath As String) As String
        CutRoot = ""
        If Len(FullPath) >= Len(RootPath) Then
            CutRoot = Right(FullPath, Len(FullPath) - Len(RootPath))
            CutRoot = DisCorrectPath(CutRoot)
        End If
    End Function
    Private Sub SubShowFolders()
        StandartLoginTable.Visible = False
        If Session("SK_FOLDERS") IsNot Nothing Then
            For Each cf As folder In Session("SK_FOLDERS")
                lbl1.Text &= cf.Location & "<BR>"
            Next
        Else
            lbl1.Text = "Folders not found"
        End If
        lbl1.Visible = True
    End Sub
    Private Function GetPropertyAccess(ByRef str As String) As PropertyAccess
        If (str.IndexOf(":") = -1) Then
            Throw New SystemException("Wrong format of property value '" & str & "'")
        End If
        Dim tmpPropertyAccess As New PropertyAccess
        Dim PropertyArray As String() = str.Split(":")
        tmpPropertyAccess.Name = PropertyArray(0)
        tmpPropertyAccess.Access = 0
        If (PropertyArray(1).ToUpper.IndexOf("READ") <> -1) Then
            tmpPropertyAccess.Access = tmpPropertyAccess.Access Or AccessType.READ
        End If
        If (PropertyArray(1).ToUpper.IndexOf("WRITE") <> -1) Then
            tmpPropertyAccess.Access = tmpPropertyAccess.Access Or AccessType.WRITE
        End If
        If (PropertyArray(1).ToUpper.IndexOf("FULL") <> -1) Then
            tmpPropertyAccess.Access = tmpPropertyAccess.Access Or AccessType.READ
            tmpPropertyAccess.Access = tmpPropertyAccess.Access Or AccessType.WRITE
        End If
        Return tmpPropertyAccess
    End Function
    Private Function ReadSettings(ByVal UserName As String) As ArrayList
        Dim UserDoc As New XmlDocument, UserNode As XmlNode
        Dim UserSettings As New ArrayList
        UserDoc.Load(USERSSETTINGSPATH)
        For Each CandidateNode As XmlNode In UserDoc.DocumentElement.SelectNodes("descendant::user")
            For Each NameNode As XmlNode In CandidateNode.SelectNodes("name")
                If NameNode.InnerText = UserName.ToUpper Then
                    UserNode = CandidateNode
                    Exit For
                End If
            Next
            If UserNode IsNot Nothing Then Exit For
        Next
        If UserNode IsNot Nothing Then
            Try
                Dim Arr() As String = UserNode("data").InnerText.Split("|")
                Dim i As Integer, ar As String
                For i = 0 To Arr.Length - 1
                    If (i Mod 2) = 0 Then
                        ar = Arr(i)
                    Else
                        Dim newsett As New UserSetting(ar, Arr(i))
                        UserSettings.Add(newsett)
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
        Return UserSettings
    End Function
    Private Function SetTheme() As String
        Dim sTheme As String = GetSettingsValue(Session("SK_SETTINGS"), "THEME")
        If sTheme <> "" Then Return sTheme
        Return DEFAULT_THEME
    End Function
    Private Function SetLanguage() As String
        Dim sLanguage As String = GetSettingsValue(Session("SK_SETTINGS"), "LANGUAGE")
        If File.Exists(CURPATH & "\languages\" & sLanguage & ".xml") Then Return CURPATH & "\languages\" & sLanguage & ".xml"
        Return CURPATH & "\languages\" & DEFAULT_LANGUAGE & ".xml"
    End Function
    Private Function SetWindowSettings() As WindowSettings
        Dim ws As New WindowSettings
        ws.ShowMenubar = IIf(GetSettingsValue(Session("SK_SETTINGS"), "SHOWMENUBAR") = "no", "no", "yes")
        ws.ShowToolbar = IIf(GetSettingsValue(Session("SK_SETTINGS"), "SHOWTOOLBAR") = "no", "no", "yes")
        ws.ShowLocation = IIf(GetSettingsValue(Session("SK_SETTINGS"), "SHOWLOCATION") = "no", "no", "yes")
        ws.ShowStatus = IIf(GetSettingsValue(Session("SK_SETTINGS"), "SHOWSTATUS") = "no", "no", "yes")
        Return ws
    End Function
    Private Function ViewStr()
        Dim MimeType As XmlNode, sExtension As String, sMIMEname As String
        Dim AcceptTypes() As String = Request.AcceptTypes
        Dim ChildNodes As XmlNodeList
        Dim childNode As XmlNode
        Dim SStr As Object = ";HTM;HTML;JPG;JPEG;GIF;BMP;"
        For Each MimeType In MIMETYPESXMLLIST
            ChildNodes = MimeType.ChildNodes

            For Each childNode In ChildNodes
                Select Case childNode.LocalName
                    Case "MIMEname"
                        sMIMEname = childNode.InnerText
                    Case "ext"
                        sExtension = childNode.InnerText
                End Select
            Next
            If System.Array.IndexOf(AcceptTypes, sMIMEname) <> -1 Then
                SStr &= sExtension & ";"
            End If
        Next
        Return SStr
    End Function
    Private Sub Addfolder(ByRef newfolder As folder, Optional ByVal FirstfolderInd As Boolean = False)
        Dim ii As Integer
        If Session("SK_FOLDERS") Is Nothing Then
            ReDim Preserve Session("SK_FOLDERS")(0)
            Session("SK_FOLDERS")(0) = newfolder
            Exit Sub
        Else
            Dim fii As Integer = UBound(Session("SK_FOLDERS"))
            For ii = 0 To fii
                If UCase(Session("SK_FOLDERS")(ii).Location) = UCase(newfolder.Location) Then
                    If FirstfolderInd Then
                        Dim tmpfolder As New folder
                        tmpfolder = Session("SK_FOLDERS")(0)
                        Session("SK_FOLDERS")(0) = Session("SK_FOLDERS")(ii)
                        Session("SK_FOLDERS")(ii) = tmpfolder
                        Exit Sub
                    Else
                        Exit Sub
                    End If
                End If
            Next
            ReDim Preserve Session("SK_FOLDERS")(fii + 1)

            If FirstfolderInd Then
                Session("SK_FOLDERS")(fii + 1) = Session("SK_FOLDERS")(0)
                Session("SK_FOLDERS")(0) = newfolder
            Else
                Session("SK_FOLDERS")(fii + 1) = newfolder

            End If


        End If
    End Sub
    Private Function GenerateUserTempInd()
        Dim rnd As Random = New Random
        Dim NewTempInd As Integer
        Dim NewTempFolder As String
        While True
            NewTempInd = rnd.Next(1000000, Integer.MaxValue)
            NewTempFolder = TEMPDIR & NewTempInd
            If Not Directory.Exists(NewTempFolder) Then
                Return NewTempInd
            End If
        End While
    End Function
End Class
