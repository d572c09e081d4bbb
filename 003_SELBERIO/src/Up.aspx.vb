Public Class Up
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'This call is required by the Web Form Designer.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then Response.Redirect("logoff.aspx")

        'Put user code to initialize the page here
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Session("SK_LANGUAGE").SetPage("UP")


    End Sub

    ''' <summary>
    ''' Writes the header script. Personal adds ", 2", trial adds ", 1", and other editions add
    ''' nothing. ISPERSONAL is tested first, so it wins if both are set. The width is 800 when the
    ''' folder tree is shown, 520 otherwise.
    ''' </summary>
    Protected Sub TopPart()
        Dim Skin As String

        If ISPERSONAL = True Then
            Skin = ", 2"
        Else
            If ISTRIAL = True Then
                Skin = ", 1"
            Else
                Skin = ""
            End If
        End If
        If Session("SK_SHOW_FOLDERS_TREE") Then
            Response.Write("drawupwin('&nbsp\;' , 800,0,'#EEEAD6'" & Skin & ");")
        Else
            Response.Write("drawupwin('&nbsp\;' , 520,0,'#EEEAD6'" & Skin & ");")
        End If
    End Sub

End Class
