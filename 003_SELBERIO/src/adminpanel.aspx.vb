''' <summary>
''' Shows the admin login form or the admin input panel, depending on whether the name and password
''' kept in the session match the configured admin account. CheckAdminNamepass stores the posted
''' credentials, hashing the password when a hash format is configured. Page_Load repeats the same
''' check on every request, so a successful login lasts for the session.
''' </summary>
Public Class adminpanel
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

    Public Sub CheckAdminNamepass(ByVal source As Object, ByVal e As EventArgs)
        ' The name is stored uppercased, and both checks compare it case-insensitively with
        ' ADMINNAME.
        Session("SK_ADMIN_PANEL_NAME") = UCase(inputadminname.Value)

        If ADMIN_PASSWORD_FORMAT <> "" Then
            ' When a format is set, only the hash is kept in the session. ADMINPASSWORD is then
            ' expected to hold that hash.
            Session("SK_ADMIN_PANEL_PASSWORD") = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(inputadminpass.Value, ADMIN_PASSWORD_FORMAT)
        Else
            Session("SK_ADMIN_PANEL_PASSWORD") = inputadminpass.Value
        End If

        If Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And AdminPasswordMatches(Session("SK_ADMIN_PANEL_PASSWORD")) Then
            INPUT.Visible = True
            ADMININPUT.Visible = False
            WRONGCOMBINATION.Text = ""
        Else
            INPUT.Visible = False
            ADMININPUT.Visible = True
            WRONGCOMBINATION.Text = "Wrong name/password conbination!"

            If ADMIN_PASSWORD_FORMAT <> "" Then
                WRONGCOMBINATION.Text &= "<br>You are using " + ADMIN_PASSWORD_FORMAT + " method to encode password. May be configuration of application was changed and you need to change hash code for password again. Run <a href=""HashPassword.aspx"">/HashPassword.aspx</a> page."
            End If
        End If
    End Sub


    Private Function AdminPasswordMatches(ByVal Password As Object) As Boolean
        If ADMIN_PASSWORD_FORMAT <> "" Then
            ' Hash strings are compared without regard to letter case. A plain password must match
            ' exactly, case included.
            Return UCase(Password) = UCase(ADMINPASSWORD)
        End If
        Return String.Equals(CStr(Password), ADMINPASSWORD)
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        NEtFrameworkNotInstalled.Visible = False

        ' In this edition, the users-and-groups cell is hidden regardless of login.
        If ISADVERSION Then

            usersandgroupscell.Visible = False

        End If

        ' An empty session name never passes, so a new session always sees the login form.
        If (Session("SK_ADMIN_PANEL_NAME") <> "") And (UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME)) And AdminPasswordMatches(Session("SK_ADMIN_PANEL_PASSWORD")) Then

            INPUT.Visible = True
            ADMININPUT.Visible = False

        Else
            INPUT.Visible = False
            ADMININPUT.Visible = True
        End If
    End Sub


End Class
