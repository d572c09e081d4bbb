' Lets a signed-in user choose a theme and language, show or hide browser-window bars, the
' used-space display and the folder tree, and pick which file-list columns appear and how wide
' they are. Page_Load fills the theme list from MYTHEMES and the language list from the .xml files
' in the languages folder, but only on the first request. btnsave_Click compares each posted value
' with what GetSettingsValue returns for the settings in Session("SK_SETTINGS"), and calls
' SaveSettingsValue only when the value differs. It then persists the settings, keyed by user name
' or by IP, and rebuilds Session("SK_COLUMNS").
Imports System.IO
Imports System.IO.Directory


Public Class Themes
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lstTheme As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstLanguage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnsave As System.Web.UI.WebControls.Button
    Protected WithEvents lblinfo As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'This call is required by the Web Form Designer.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Reads two posted fields for each column: FormValue plus "c" for the checkbox and FormValue
    ''' plus "w" for the width. They are stored as PropName_checked ("1" when the checkbox field is
    ''' non-empty, "0" otherwise) and PropName_width. For example, FormValue "DM" reads DMc and DMw
    ''' into SystemDM_checked and SystemDM_width. Each value is written only when it differs from
    ''' the stored one.
    ''' </summary>
    Private Sub SetColumnProps(ByRef FormValue As String, ByRef PropName As String)
        Dim mystr As String
        mystr = Request.Form(FormValue & "c")
        If mystr <> "" Then
            If GetSettingsValue(Session("SK_SETTINGS"), PropName & "_checked") <> "1" Then
                SaveSettingsValue(Session("SK_SETTINGS"), PropName & "_checked", "1")
            End If
        Else
            If GetSettingsValue(Session("SK_SETTINGS"), PropName & "_checked") <> "0" Then
                SaveSettingsValue(Session("SK_SETTINGS"), PropName & "_checked", "0")
            End If
        End If
        mystr = Request.Form(FormValue & "w")
        If GetSettingsValue(Session("SK_SETTINGS"), PropName & "_width") <> mystr Then
            SaveSettingsValue(Session("SK_SETTINGS"), PropName & "_width", mystr)
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a root in the session, the user is sent to logoff.aspx. Response.Redirect ends
        ' the response, so nothing below it runs.
        If Session("SK_ROOT") = "" Then Response.Redirect("logoff.aspx")

        'Put user code to initialize the page here
        Response.Expires = -1
        ' Together with Expires = -1, this makes the browser request the page again instead of
        ' showing a cached copy with old selections.
        Response.CacheControl = "No-cache"

        ' GetText calls below resolve their text against the THEMES page of the language object.
        Session("SK_LANGUAGE").SetPage("THEMES")
        ' Lists are filled only on the first request, so on postback the user's selections survive
        ' for btnsave_Click to read.
        If Page.IsPostBack = False Then

            btnsave.Text = "     " & Session("SK_LANGUAGE").GetText("SAVE") & "     "

            lstTheme.Items.Clear()
            Dim myTheme As Theme
            Dim myitem As System.Web.UI.WebControls.ListItem

            ' Each item's value is the theme folder, which btnsave_Click saves as THEME. The
            ' folder equal to Session("SK_THEME") is preselected.
            For Each myTheme In MYTHEMES
                myitem = New System.Web.UI.WebControls.ListItem
                myitem.Text = myTheme.Name
                myitem.Value = myTheme.Folder
                If myTheme.Folder = Session("SK_THEME") Then
                    myitem.Selected = True
                End If
                lstTheme.Items.Add(myitem)
            Next

            lstLanguage.Items.Clear()
            Dim strfile As String
            Dim strName As String
            Dim pureName As String

            For Each strfile In Directory.GetFiles(CURPATH & "\languages")
                If strfile.EndsWith(".xml") Then
                    strName = GetName(strfile)
                    ' Drops the last four characters, the ".xml" extension, from the name GetName
                    ' returns, so "English.xml" is listed as "English".
                    pureName = strName.Substring(0, strName.Length - 4)

                    myitem = New System.Web.UI.WebControls.ListItem
                    myitem.Text = pureName
                    myitem.Value = pureName
                    ' The comparison ignores case, so the session's current language is
                    ' preselected whatever the file name's case.
                    If String.Compare(pureName, Session("SK_LANGUAGE").Language, True) = 0 Then
                        myitem.Selected = True
                    End If
                    lstLanguage.Items.Add(myitem)
                End If

            Next

        End If

    End Sub


    Public Sub btnsave_Click(ByVal source As Object, ByVal e As EventArgs) Handles btnsave.Click
        Dim ShowMenuBar, ShowToolBar, ShowLocation, ShowStatus As String
        ' THEME is written only when the chosen theme differs from both the active session theme
        ' and the stored value. Session("SK_THEME") itself is not changed here, so the new theme
        ' applies later, as lblinfo tells the user.
        If lstTheme.SelectedItem.Value <> Session("SK_THEME") Then
            If GetSettingsValue(Session("SK_SETTINGS"), "THEME") <> lstTheme.SelectedItem.Value Then
                SaveSettingsValue(Session("SK_SETTINGS"), "THEME", lstTheme.SelectedItem.Value)
            End If
        End If

        If Not String.Compare(lstLanguage.SelectedItem.Value, Session("SK_LANGUAGE").Language.toupper(), True) = 0 Then
            If GetSettingsValue(Session("SK_SETTINGS"), "LANGUAGE") <> lstLanguage.SelectedItem.Value Then
                SaveSettingsValue(Session("SK_SETTINGS"), "LANGUAGE", lstLanguage.SelectedItem.Value)
            End If
        End If

        ' The checkboxes cx1 to cx4 are inverted. A posted "1" stores "no", and any other or
        ' missing value stores "yes".
        ShowMenuBar = IIf(Request.Form("cx1") = "1", "no", "yes")

        If GetSettingsValue(Session("SK_SETTINGS"), "SHOWMENUBAR") <> ShowMenuBar Then
            SaveSettingsValue(Session("SK_SETTINGS"), "SHOWMENUBAR", ShowMenuBar)
        End If


        ShowToolBar = IIf(Request.Form("cx2") = "1", "no", "yes")

        If GetSettingsValue(Session("SK_SETTINGS"), "SHOWTOOLBAR") <> ShowToolBar Then
            SaveSettingsValue(Session("SK_SETTINGS"), "SHOWTOOLBAR", ShowToolBar)
        End If

        ShowLocation = IIf(Request.Form("cx3") = "1", "no", "yes")

        If GetSettingsValue(Session("SK_SETTINGS"), "SHOWLOCATION") <> ShowLocation Then
            SaveSettingsValue(Session("SK_SETTINGS"), "SHOWLOCATION", ShowLocation)
        End If

        ShowStatus = IIf(Request.Form("cx4") = "1", "no", "yes")

        If GetSettingsValue(Session("SK_SETTINGS"), "SHOWSTATUS") <> ShowStatus Then
            SaveSettingsValue(Session("SK_SETTINGS"), "SHOWSTATUS", ShowStatus)
        End If


        ' The used-space option is handled only when ISADVERSION is false. Unlike cx1 to cx4, this
        ' checkbox maps directly, with "1" stored as "yes".
        If Not ISADVERSION Then
            Dim ShowSpace As String
            'space can be shown or not
            ShowSpace = IIf(Request.Form("showused") = "1", "yes", "no")

            If GetSettingsValue(Session("SK_SETTINGS"), "SHOW_USED_SPACE") <> ShowSpace Then
                SaveSettingsValue(Session("SK_SETTINGS"), "SHOW_USED_SPACE", ShowSpace)
            End If

        End If

        Dim ShowTree As String
        ShowTree = IIf(Request.Form("showtree") = "1", "yes", "no")

        If GetSettingsValue(Session("SK_SETTINGS"), "SHOW_FOLDERS_TREE") <> ShowTree Then
            SaveSettingsValue(Session("SK_SETTINGS"), "SHOW_FOLDERS_TREE", ShowTree)
        End If

        '--------------------------------------------------------------------------------

        '       COLUMNS SELECTED in these THEME

        '--------------------------------------------------------------------------------
        ' SIZE / DM  / DC  / DA  / CP /
        '--------------------------------------------------------------------------------


        SetColumnProps("size", "SystemSize")
        SetColumnProps("DM", "SystemDM")
        SetColumnProps("DC", "SystemDC")
        SetColumnProps("DA", "SystemDA")

        ' The CP column is written only when the current folder can read properties; otherwise its
        ' stored settings are left as they were.
        If Session("SK_CURRENT_FOLDER").CanReadProperties Then
            SetColumnProps("CP", "SystemCP")
        End If

        ' pc numbers the posted fields p1, p2 and so on, and advances only for properties other
        ' than CUSTOM. For properties A, CUSTOM, B, the code reads p1 for A and p2 for B.
        Dim pc As Integer
        pc = 1
        Dim myp As PropertyAccess

        For Each myp In Session("SK_CURRENT_FOLDER").Properties
            If String.Compare(myp.Name, "CUSTOM", True) <> 0 Then
                Call SetColumnProps("p" & pc, myp.Name)
                pc = pc + 1
            End If
        Next

        ' Settings are persisted under the user name when SAVE_SETTINGS_BY is "name" in any case,
        ' and under the user's IP otherwise.
        If String.Compare(SAVE_SETTINGS_BY, "name", True) = 0 Then
            SaveSettings(Session("SK_SETTINGS"), Session("SK_USER_NAME"))
        Else
            SaveSettings(Session("SK_SETTINGS"), Session("SK_USER_IP"))
        End If

        ' The column layout is rebuilt from the session after the column settings were saved, so
        ' it reflects them.
        Session("SK_COLUMNS") = SetColumns(Session)

        lblinfo.Text = "<BR>" & Session("SK_LANGUAGE").GetText("EFFECT_AFTER_NEXT")

    End Sub


End Class
