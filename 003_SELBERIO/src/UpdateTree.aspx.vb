''' <summary>
''' Keeps a client-side folder tree node in step with the folders that actually exist on disk.
''' Page_Load reads a node id and a folder path from the query string and lists the subdirectories
''' under the session root. It then writes JavaScript into the output control that calls the parent
''' frame's Tree helpers: first it removes nodes that no longer exist, then it updates or adds nodes
''' with a flag saying whether each folder has subfolders, and finally it refreshes the node.
''' </summary>
Public Class UpdateTree
    Inherits System.Web.UI.Page

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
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
        '''''''''Session check
        If Session("SK_ROOT") = "" Then
            ' By default, Redirect ends the response, so the code below runs only when a root is
            ' set.
            Response.Redirect("logoff.aspx")
        End If
        ''''''''''add no cashe info
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Dim arr() As String
        Dim Myfolder As String
        ' A non-numeric nodeid throws here, before any script is built.
        Dim nodeid As String = Integer.Parse(Request.QueryString("nodeid"), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Myfolder = DeleteDangerouseRoots(Request.QueryString("folderpath"))
        arr = System.IO.Directory.GetDirectories(Session("SK_ROOT") & Myfolder)
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        output.Text = ""
        sb.Append("<script language=""javascript"">" & vbCrLf)
        sb.Append("lastid=window.parent.Tree.lastid;" & vbCrLf)
        sb.Append("node=window.parent.Tree.tree._aNodes[window.parent.Tree.tree._searchNode(" & nodeid & ")];" & vbCrLf)
        sb.Append("foldersarr=new Array(")
        For i = 0 To arr.Length - 1
            ' Names are quoted and comma-joined with no trailing comma, so folders A and B give
            ' 'A','B'.
            sb.Append("'" & JavaFormat(GetName(arr(i))) & "'" & IIf(i <> arr.Length - 1, ",", ""))
        Next
        sb.Append(");" & vbCrLf)
        sb.Append("window.parent.Tree.RemoveNotExistedNodes(node, foldersarr);" & vbCrLf)
        sb.Append("newfoldersarr=new Array(")
        Dim di As System.IO.DirectoryInfo
        Dim hasfolders As Boolean
        Dim ex As Exception
        For i = 0 To arr.Length - 1
            hasfolders = False
            Try
                di = New System.IO.DirectoryInfo(arr(i))
                ' If a folder can't be listed, the empty Catch leaves hasfolders False.
                If di.GetDirectories.Length <> 0 Then hasfolders = True
            Catch ex
            End Try
            ' This array holds two entries per folder: the name, then its boolean.
            sb.Append("'" & JavaFormat(GetName(arr(i))) & "'," & ASPBooleantoJava(hasfolders) & IIf(i <> arr.Length - 1, ",", ""))
        Next
        sb.Append(");" & vbCrLf)
        sb.Append("window.parent.Tree.lastid=window.parent.Tree.UpdateNodes(node, newfoldersarr);" & vbCrLf)
        ' With no subfolders, the node is also marked childless and emptied.
        If arr.Length = 0 Then
            ' no subfolders deleted
            sb.Append("node.alter({haschild: false});" & vbCrLf)
            sb.Append("window.parent.Tree.tree.emptyChild(node.id);" & vbCrLf)
        End If
        sb.Append("node._refresh();" & vbCrLf)
        sb.Append("</script>" & vbCrLf)
        output.Text = sb.ToString

    End Sub

End Class
