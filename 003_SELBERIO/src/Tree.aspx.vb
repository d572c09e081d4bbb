' Writes a JavaScript block into the output literal that draws a folder tree on the client. It
' emits a DrawRoot call for each session folder other than the current one, and flags folders
' whose location no longer exists. It then adds a root node for Session("SK_ROOT") and one child
' node per subdirectory, marking each child as expandable if it has subdirectories of its own.
' Finally it opens the root, draws the tree and sets lastid.
Imports System.IO
Imports System.IO.Directory

Public Class Tree
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents output As System.Web.UI.WebControls.Literal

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
        Session("SK_LANGUAGE").SetPage("TREE")

        Dim strDirs() As String, i As Integer
        Dim DI As System.IO.DirectoryInfo, canHasChild As Boolean
        strDirs = GetDirectories(Session("SK_ROOT"))

        output.Text = "<script language=""javascript"">" & vbCrLf
        If Session("SK_FOLDERS").length <> 0 Then
            For i = 0 To Session("SK_FOLDERS").length - 1
                ' IsNot compares references, so only the exact object held as the current folder
                ' is skipped.
                If Session("SK_FOLDERS")(i) IsNot Session("SK_CURRENT_FOLDER") Then
                    If (Directory.Exists(Session("SK_FOLDERS")(i).Location)) Then
                        output.Text = output.Text & "DrawRoot('" & JavaFormat(Session("SK_FOLDERS")(i).folderName) _
                            & "', " & i & ");" & vbCrLf
                    Else
                        ' A folder missing on disk gets a third argument, true, alongside its name
                        ' and its index i in SK_FOLDERS.
                        output.Text = output.Text & "DrawRoot('" & JavaFormat(Session("SK_FOLDERS")(i).folderName) _
                        & "', " & i & ", true);" & vbCrLf
                    End If
                End If
            Next
        End If

        ' The root node has id '0' and parent -1. Its haschild flag is true when the root has any
        ' subdirectory.
        output.Text = output.Text & "tree.add(new dNode({id: '0',caption: '" & _
    JavaFormat(Session("SK_ROOT_NAME")) & "',folderpath:'', haschild:" & ASPBooleantoJava(strDirs.Length <> 0) & "})," & _
    "-1);" & vbCrLf

        For i = 0 To strDirs.Length - 1
            canHasChild = False
            ' Any error while listing a subdirectory's children is swallowed and leaves
            ' canHasChild False, so that node is drawn as having no children.
            Try
                DI = New DirectoryInfo(strDirs(i))
                If DI.GetDirectories.Length <> 0 Then
                    canHasChild = True
                End If
            Catch
            End Try

            ' Child ids start at 1, so directory i gets id i + 1 under parent 0.
            output.Text = output.Text & "tree.add(new dNode({id: '" & i + 1 & "',caption: '" & JavaFormat(GetName(strDirs(i))) & "', haschild: " & ASPBooleantoJava(canHasChild) & _
                "}),0);" & vbCrLf

        Next
        output.Text = output.Text & "tree._aNodes[tree._searchNode(0)].open();" & vbCrLf
        output.Text = output.Text & "tree.draw();" & vbCrLf
        ' After the loop, i equals strDirs.Length, so lastid is Length + 1. With 3 subdirectories,
        ' ids 1 to 3 are used and lastid is 4; with none, lastid is 1.
        output.Text = output.Text & "lastid=" & i + 1 & ";" & vbCrLf
        output.Text = output.Text & "</script>" & vbCrLf

    End Sub

End Class
