Option Strict On
Option Explicit On


Partial Public Class adminpanel

    '''<summary>
    '''NEtFrameworkNotInstalled control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NEtFrameworkNotInstalled As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''inputadminname control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents inputadminname As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''inputadminpass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents inputadminpass As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''ADMININPUT control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ADMININPUT As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''INPUT control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents INPUT As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''WRONGCOMBINATION control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents WRONGCOMBINATION As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''sendnamepass control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents sendnamepass As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''usersandgroupscell control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents usersandgroupscell As Global.System.Web.UI.HtmlControls.HtmlTableRow
End Class
