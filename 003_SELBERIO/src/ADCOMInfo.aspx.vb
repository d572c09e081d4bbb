''' <summary>
''' Runs one Active Directory lookup through a late-bound COM object, chosen by the "command" query
''' string, and leaves the outcome in two session keys instead of writing a response body. Both keys
''' are cleared first. Afterwards a caller finds either a value in SK_AD_COM_RETVAL or a message in
''' SK_AD_COM_RETERROR. If the command matches no case, both keys stay empty.
''' </summary>
Public Class ADCOMInfo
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Buffering and the no-cache settings make every request run the lookup again rather than
        ' reuse a cached page.
        Response.Buffer = True
        Response.Expires = -1
        Response.CacheControl = "No-cache"

        ' Clearing both keys first keeps results from an earlier request in this session from
        ' being mistaken for this one's.
        Session("SK_AD_COM_RETERROR") = ""
        Session("SK_AD_COM_RETVAL") = ""

        ' Declared without a type, so calls such as ADGetInfo are resolved at run time.
        Dim objCOM

        Try
            objCOM = Server.CreateObject("HTTPCommanderADSI.MainClass")
        Catch ex As Exception
            Session("SK_AD_COM_RETERROR") = "Can't create HTTPCommanderADSI COM object. Error: " & ex.Message
            Exit Sub
        End Try

        Dim sDomain, sUser As String

        sDomain = Request.QueryString("domain")
        sUser = Request.QueryString("user")

        ' Upper-casing makes the command match case-insensitively, so "getHomeDir" selects
        ' GETHOMEDIR.
        Select Case Request.QueryString("command").ToUpper

            Case "GETGROUPSOFTHEUSER"
                Try
                    ' For the per-user lookups, whatever ADGetInfo returns is stored, even
                    ' Nothing.
                    Session("SK_AD_COM_RETVAL") = objCOM.ADGetInfo(garmeTix.ADSIOperationType.GET_GROUPS_OF_THE_USER, sDomain, sUser)
                Catch ex As Exception
                    Session("SK_AD_COM_RETERROR") = "Can't get group membership of user " & sUser & " using HTTPCommanderADSI COM. Error: " & ex.Message
                End Try

            Case "GETHOMEDIR"
                Try
                    Session("SK_AD_COM_RETVAL") = objCOM.ADGetInfo(garmeTix.ADSIOperationType.GET_HOME_DIR, sDomain, sUser)
                Catch ex As Exception
                    Session("SK_AD_COM_RETERROR") = "Can't get home dir of user " & sUser & " using HTTPCommanderADSI COM. Error: " & ex.Message
                End Try

            Case "GETMEMBERSOFTHEDOMAIN"
                Try
                    ' Domain-wide lookups pass only the domain, and a Nothing result is reported
                    ' as an error.
                    Dim tmp = objCOM.ADGetInfo(garmeTix.ADSIOperationType.GET_MEMBERS_OF_THE_DOMAIN, sDomain)
                    If Not tmp Is Nothing Then
                        Session("SK_AD_COM_RETVAL") = tmp
                    Else
                        Session("SK_AD_COM_RETERROR") = "Can't get users of the domain using HTTPCommanderADSI COM."
                    End If
                Catch ex As Exception
                    Session("SK_AD_COM_RETERROR") = "Can't get users of the domain using HTTPCommanderADSI COM. Error: " & ex.Message
                End Try

            Case "GETGROUPSOFTHEDOMAIN"
                Try
                    Dim tmp = objCOM.ADGetInfo(garmeTix.ADSIOperationType.GET_GROUPS_OF_THE_DOMAIN, sDomain)
                    If Not tmp Is Nothing Then
                        Session("SK_AD_COM_RETVAL") = tmp
                    Else
                        Session("SK_AD_COM_RETERROR") = "Can't get groups of the domain using HTTPCommanderADSI COM."
                    End If
                Catch ex As Exception
                    Session("SK_AD_COM_RETERROR") = "Can't get groups of the domain using HTTPCommanderADSI COM. Error: " & ex.Message
                End Try
        End Select

        ' Drops this page's reference to the COM object once the lookup is done.
        objCOM = Nothing
    End Sub

End Class
