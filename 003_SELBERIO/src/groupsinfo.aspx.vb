' Shows an admin-only report of the users and groups in the signed-in user's domain. On first
' request Page_Load rejects non–Active Directory builds, then checks the name and password already
' held in session. On postback CheckAdminNamepass stores the typed credentials in session and runs
' the same check. Both switch between the INPUT and ADMININPUT panels and call ShowInfo on a
' match. ShowInfo gets members and then groups, either through Server.Execute of ADCOMInfo.aspx or
' directly through ADGetInfo, and appends each list to output.
Imports System.DirectoryServices
Public Class groupsinfo
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Stores the typed credentials in session, where Page_Load also reads them, so a successful
    ''' login carries over to later requests.
    ''' </summary>
    Sub CheckAdminNamepass(ByVal source As Object, ByVal e As EventArgs)
        Session("SK_ADMIN_PANEL_NAME") = UCase(inputadminname.Value)
        ' When a password format is set, the typed password is hashed with it before comparison
        ' against ADMINPASSWORD; otherwise it is only upper-cased.
        If ADMIN_PASSWORD_FORMAT <> "" Then
            Session("SK_ADMIN_PANEL_PASSWORD") = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(inputadminpass.Value, _
                    ADMIN_PASSWORD_FORMAT)
        Else
            Session("SK_ADMIN_PANEL_PASSWORD") = UCase(inputadminpass.Value)
        End If

        ' Both sides are upper-cased, so name and password match without regard to case; an empty
        ' name never passes.
        If Session("SK_ADMIN_PANEL_NAME") <> "" And _
            UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And _
            UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD) Then
            INPUT.Visible = True
            ADMININPUT.Visible = False
            WRONGCOMBINATION.Text = ""
            ShowInfo()
        Else
            INPUT.Visible = False
            ADMININPUT.Visible = True
            WRONGCOMBINATION.Text = "Wrong name/password conbination!"
            ' This hint is added only when hashing is in use, pointing to the page that makes a
            ' new hash.
            If ADMIN_PASSWORD_FORMAT <> "" Then
                WRONGCOMBINATION.Text &= "<br>You are using " & ADMIN_PASSWORD_FORMAT & " method to encode password. May be configuration of application was changed and you need to change hash code for password again. Run <a href=""HashPassword.aspx"">/HashPassword.aspx</a> page."
            End If
        End If
    End Sub

    Private Sub Page_Load(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.Expires = -1    'mark page as expired (so it will not be cached)
        Response.CacheControl = "No-cache"     'HTTP 1.1  
        ' On postback the login handler does the check, so this block runs only on the first
        ' request.
        If Not Page.IsPostBack Then
            NEtFrameworkNotInstalled.Visible = False
            If Not ISADVERSION Then
                Response.Clear()
                Response.Write("This page is only for Active Directory version!!!")
                Response.End()
                Exit Sub
            End If

            ' Same test as in CheckAdminNamepass, applied to credentials already stored in
            ' session.
            If Session("SK_ADMIN_PANEL_NAME") <> "" And _
                UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And _
                UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD) Then
                INPUT.Visible = True
                ADMININPUT.Visible = False
                ShowInfo()
            Else
                INPUT.Visible = False
                ADMININPUT.Visible = True
            End If
        End If
    End Sub

    Private Sub ShowInfo()
        Dim nameuser As String = User.Identity.Name
        ' For a name like "CORP\jsmith" this gives "CORP"; a name with no backslash is used whole.
        Dim domainname As String = nameuser.Split("\")(0)

        Dim one As String
        Dim outadsi As Object()
        Dim outadsi2 As Object()
        Dim ret As String

        output.Text = "<br><font color=""#ffcc00""><b>Domain name:</b></font> " & domainname & "<BR>"

        'show users of the domain
        If String.Compare(GET_AD_INFO_TYPE, "GARMETIX_COM", True) = 0 Then
            'execute com component ADCOMInfo.aspx 
            Server.Execute("ADCOMInfo.aspx?command=GETMEMBERSOFTHEDOMAIN&domain=" + Server.UrlEncode(domainname))

            'get results
            ret = CType(Session("SK_AD_COM_RETERROR"), String)
            ' The executed page hands back its results through session keys; the value array is
            ' read only when no error text was set.
            If ret = "" Then outadsi = CType(Session("SK_AD_COM_RETVAL"), Object())
        Else
            ' The operation type selects the query; ret is then checked for error text.
            outadsi = garmeTix.Module1.ADGetInfo(garmeTix.Module1.ADSIOperationType.GET_MEMBERS_OF_THE_DOMAIN, domainname, , ret)
        End If
        If ret <> "" Then
            output.Text += "Cant' get users of the domain. Error: " & ret & "<BR>"
        Else
            output.Text += "<BR><font color=""#ffcc00""><b>Users of the domain:</b></font><BR>"
            For Each one In outadsi
                output.Text += one & "<BR>"
            Next
            output.Text += "<HR>"
        End If

        ' Cleared so that the groups lookup is judged only by its own error text.
        ret = ""

        'show groups of the domain
        If String.Compare(GET_AD_INFO_TYPE, "GARMETIX_COM", True) = 0 Then
            'execute com component ADCOMInfo.aspx 
            Server.Execute("ADCOMInfo.aspx?command=GETGROUPSOFTHEDOMAIN&domain=" + Server.UrlEncode(domainname))

            'get results
            ret = CType(Session("SK_AD_COM_RETERROR"), String)
            ' Reads the same session keys as the users lookup, now filled by the groups command.
            If ret = "" Then outadsi2 = CType(Session("SK_AD_COM_RETVAL"), Object())
        Else
            outadsi2 = garmeTix.Module1.ADGetInfo(garmeTix.Module1.ADSIOperationType.GET_GROUPS_OF_THE_DOMAIN, domainname, , ret)
        End If
        If ret <> "" Then
            output.Text += "Cant' get groups of the domain. Error: " & ret & "<BR>"
        Else
            output.Text += "<font color=""#ffcc00""><b>Groups of the domain:</b></font><BR>"
            For Each one In outadsi2
                output.Text += one & "<BR>"
            Next
            output.Text += "<HR>"
        End If
    End Sub

End Class
