' Searches the user's tree under SK_ROOT for file names matching myRegEx and streams each hit to
' the browser as an afs(folder, name) script call. recurse lists a directory's files, then calls
' itself for each subdirectory, adding each hit to total. myRegEx must be assigned before recurse
' runs. Page_Load turns off output buffering so that results appear while the search continues.
Imports System.Text.RegularExpressions


Public Class findfile
    Inherits System.Web.UI.Page
    Public total As Integer
    Public myRegEx As Regex

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' path is relative to SK_ROOT and is empty for the root. Failures on a file or directory are
    ''' swallowed, so unreadable folders are skipped.
    ''' </summary>
    Public Sub recurse(ByVal path As String)
        Dim xFiles As String()
        Dim name As String
        Try
            xFiles = System.IO.Directory.GetFiles(Session("SK_ROOT") & path)
            For Each name In xFiles
                Try
                    Dim name2 As String = Main.GetName(name)
                    If myRegEx.IsMatch(name2) Then
                        Response.Write("afs('" & Main.JavaFormat(Session("SK_ROOT_NAME") & path & Main.SlForDir(path)) & "','" & Main.JavaFormat(name2) & "');" & vbCrLf)
                        total = total + 1
                    End If
                Catch inner As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

        Dim xDirs As String()

        Try
            xDirs = System.IO.Directory.GetDirectories(Session("SK_ROOT") & path)


            For Each name In xDirs
                Try
                    ' Avoids a leading backslash: the root child docs gives docs, and its child
                    ' sub gives docs\sub.
                    If path = "" Then
                        recurse(path & Main.GetName(name))
                    Else
                        recurse(path & "\" & Main.GetName(name))
                    End If
                Catch inner As Exception

                End Try
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Response.BufferOutput = False
        Session("SK_LANGUAGE").SetPage("FINDFILE")
    End Sub
End Class
