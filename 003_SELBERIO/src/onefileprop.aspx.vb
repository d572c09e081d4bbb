''' <summary>
''' Shows, and can change, the properties of one file or folder under the session's root directory.
''' Page_Load joins the requested relative name to SK_ROOT and fills the protected fields from a
''' FileInfo or DirectoryInfo. For files it also derives a display type from the extension. When the
''' form posts back with already=1 and the current folder allows both attribute setting and
''' modifying, it sets or clears the ReadOnly and Hidden bits, and for folders with Sub=1 it passes
''' the same choices to Main.SetAttrib. Errors are not thrown; each one is appended to lblerror as
''' HTML with the name and message encoded.
''' </summary>
Public Class onefileprop
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Error markup for the page; it is cleared at the start of each load and then only appended
    ''' to.
    ''' </summary>
    Protected WithEvents lblerror As System.Web.UI.WebControls.Literal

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

    Protected Name As String
    Protected FType As String
    Protected Path As String
    Protected ShortName As String
    Protected DateMod As String
    Protected DateCreated As String
    ''' <summary>
    ''' Byte count, taken from Length for a file or from Main.GetItemSize for a folder.
    ''' </summary>
    Protected Size As Double
    ''' <summary>
    ''' The FileAttributes flags as an Integer; they are read again after any change so the shown
    ''' value stays current.
    ''' </summary>
    Protected Attrib As Integer
    Protected isFolder As Boolean = False

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without a root in the session there is nothing to resolve names against, so the user is
        ' sent to log off.
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Session("SK_LANGUAGE").SetPage("ONEFILEPROP")

        Dim extension As String
        Dim Image As Main.ImageExt
        Dim item2 As New Object

        lblerror.Text = ""

        ' The query-string and form values are concatenated, so the name can come from either
        ' source; the result is cleaned before it is appended to the root.
        Name = Main.DeleteDangerouseRoots(Request.QueryString("fileorfolder") & Request.Form("fileorfolder"))
        Path = Session("SK_ROOT") & Name

        ' A file is checked before a folder; a path that is neither jumps to notfound and skips
        ' the attribute handling.
        If System.IO.File.Exists(Path) Then 'Path is File
            Try
                Dim file2 As New System.IO.FileInfo(Path)
                ' Kept as Object so the later attribute code works late-bound on either a FileInfo
                ' or a DirectoryInfo.
                item2 = file2
                With file2
                    ShortName = .Name
                    Size = .Length
                    DateMod = .LastWriteTime.ToString
                    DateCreated = .CreationTime.ToString
                    Attrib = CType(.Attributes, Integer)
                End With
                extension = Main.GetExt(file2.Name).ToUpper   'Extension (File(Type))
                Image = Main.GetImageExt(extension)
                ' For an unknown extension the type becomes, for example, "PDF " followed by the
                ' localized word for file.
                If Image.Type Is Nothing Then
                    FType = extension & " " & Session("SK_LANGUAGE").GetText("COMMON", "FILE")
                Else
                    FType = Image.Type
                End If
            Catch ex As Exception
                lblerror.Text = lblerror.Text & "<font class=""subactionsfont""><br><img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & String.Format(Session("SK_LANGUAGE").GetText("COMMON", "DONT_HAVE_PERMISSIONS_INFO"), Server.HtmlEncode(Name)) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & Server.HtmlEncode(ex.Message) & "</font>"
            End Try

        ElseIf System.IO.Directory.Exists(Path) Then
            Try
                Dim folder2 As New System.IO.DirectoryInfo(Path)
                item2 = folder2
                With folder2
                    ShortName = .Name
                    Size = Main.GetItemSize(Path)
                    DateMod = .LastWriteTime.ToString
                    DateCreated = .CreationTime.ToString
                    Attrib = CType(.Attributes, Integer)
                End With
                FType = "Folder"
                isFolder = True
            Catch ex As Exception
                lblerror.Text = lblerror.Text & "<font class=""subactionsfont""><br><img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & String.Format(Session("SK_LANGUAGE").GetText("COMMON", "DONT_HAVE_PERMISSIONS_INFO"), Server.HtmlEncode(Name)) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & Server.HtmlEncode(ex.Message) & "</font>"
            End Try
        Else
            GoTo notfound
        End If

        ' Only a posted form with already=1 changes attributes; a plain request just displays
        ' them.
        If Request.Form("already") = "1" Then
            If Session("SK_CURRENT_FOLDER").CanSetAttrib And Session("SK_CURRENT_FOLDER").CanModify Then
                Try
                    ' The sign carries the choice: ReadOnly is 1, so a checked box gives +1 (set)
                    ' and an unchecked one gives -1 (clear).
                    Dim item As Integer = System.IO.FileAttributes.ReadOnly * IIf(Request.Form("readonly") = "1", 1, -1)
                    If item > 0 Then
                        ' The bit is added only when it is absent, so adding it twice cannot carry
                        ' into another flag.
                        If (item2.Attributes And item) = 0 Then
                            item2.Attributes = item2.Attributes + item
                        End If
                    ElseIf item2.Attributes And item * -1 Then
                        item2.Attributes = item2.Attributes + item
                    End If

                    ' The same signed logic is applied to Hidden (2).
                    item = System.IO.FileAttributes.Hidden * IIf(Request.Form("hidden") = "1", 1, -1)
                    If item > 0 Then
                        If (item2.Attributes And item) = 0 Then
                            item2.Attributes = item2.Attributes + item
                        End If
                    ElseIf item2.Attributes And item * -1 Then
                        item2.Attributes = item2.Attributes + item
                    End If
                    Attrib = item2.Attributes

                    If isFolder AndAlso Request.Form("Sub") = "1" Then
                        ' Main.SetAttrib receives the same signed values: positive to set,
                        ' negative to clear.
                        Main.SetAttrib(Path, CInt(IIf(Request.Form("readonly") = "1", System.IO.FileAttributes.ReadOnly, -System.IO.FileAttributes.ReadOnly)))
                        Main.SetAttrib(Path, CInt(IIf(Request.Form("hidden") = "1", System.IO.FileAttributes.Hidden, -System.IO.FileAttributes.Hidden)))
                    End If

                Catch ex As Exception
                    lblerror.Text = lblerror.Text & "<font class=""subactionsfont""><br><img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & String.Format(Session("SK_LANGUAGE").GetText("COMMON", "DONT_HAVE_PERMISSIONS_SET_ATTRIBUTES"), Server.HtmlEncode(Name)) & Session("SK_LANGUAGE").GetText("COMMON", "ERROR_DESCRIPTION") & Server.HtmlEncode(ex.Message) & "</font>"
                End Try
            End If
        End If
        ' Stops a successful request from falling through to the not-found message.
        Exit Sub

notfound:

        lblerror.Text &= "<font class=""subactionsfont""><img width=""16"" height=""16"" src=""images/errorsmall.gif"">" & String.Format(Session("SK_LANGUAGE").GetText("COMMON", "FILE_OR_FOLDER_NOT_FOUND"), Server.HtmlEncode(Name)) & "</font>"

    End Sub

End Class
