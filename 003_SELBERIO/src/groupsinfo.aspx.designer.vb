Option Strict On
Option Explicit On

Partial Public Class groupsinfo

    '''<summary>
    '''WRONGCOMBINATION control.
    '''</summary>
    Protected WithEvents WRONGCOMBINATION As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''sendnamepass control.
    '''</summary>
    Protected WithEvents sendnamepass As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ADMININPUT control.
    '''</summary>
    Protected WithEvents ADMININPUT As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''INPUT control.
    '''</summary>
    Protected WithEvents INPUT As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''inputadminname control.
    '''</summary>
    Protected WithEvents inputadminname As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''inputadminpass control.
    '''</summary>
    Protected WithEvents inputadminpass As Global.System.Web.UI.HtmlControls.HtmlInputText

    '''<summary>
    '''output control.
    '''</summary>
    Protected WithEvents output As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''NEtFrameworkNotInstalled control.
    '''</summary>
    Protected WithEvents NEtFrameworkNotInstalled As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
