' Streams a file from under the session's root folder to the browser, either as a download or for
' viewing in place. Page_Load first builds the path in one of two ways: from a full path relative
' to the root's name, or from the current folder and a file name. It then checks that the path
' resolves inside the root, logs the download, and writes the file in chunks. GetMIMEType picks
' the content type, and the page-level stream and reader are closed both after streaming and again
' on unload.
Imports System.IO
Imports System.Xml


Public Class getfile
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Kept as fields so that Page_Unload can close whatever Page_Load opened.
    ''' </summary>
    Public iStream As System.IO.FileStream
    Public bReader As System.IO.BinaryReader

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

    Private Function GetMIMEType(ByVal inpExt As String) As String
        Dim IE_Client As Boolean = ((Request.ServerVariables("HTTP_USER_AGENT") & "").ToUpper().IndexOf("MSIE") <> -1)
        ' The XML lookup is used for non-IE browsers, or whenever "view" is present. IE without
        ' "view" always gets the generic binary type.
        If (Not IE_Client) Or (Request.QueryString("view") <> "") Then
            Dim strExtensions As String()
            Dim CurrentMIME As String
            For Each element As System.Xml.XmlNode In MIMETYPESXMLLIST
                Dim childnodes As System.Xml.XmlNodeList
                childnodes = element.ChildNodes
                For Each currentchildnode As XmlNode In childnodes
                    Select Case currentchildnode.LocalName
                        Case "MIMEname" : CurrentMIME = currentchildnode.InnerText
                        ' Extensions are semicolon-separated, and the caller passes an upper-cased
                        ' extension, so the list must hold upper-case entries to match.
                        Case "ext" : strExtensions = Split(currentchildnode.InnerText, ";")
                    End Select
                Next
                If Array.IndexOf(strExtensions, inpExt) <> -1 Then
                    Return CurrentMIME
                End If
            Next
        Else
            Return "application/octet-stream"
        End If
    End Function

    Private Function IsInsideRoot(ByVal inpPath As String, ByVal inpRoot As String) As Boolean
        Try
            Dim fullRoot As String = System.IO.Path.GetFullPath(inpRoot)
            ' The trailing separator stops a sibling such as "C:\root2" from matching the root
            ' "C:\root".
            If Not fullRoot.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                fullRoot = fullRoot & System.IO.Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = System.IO.Path.GetFullPath(inpPath)
            If fullPath.Length < fullRoot.Length Then Return False
            ' This is a case-insensitive prefix match over the root's length. Any failure while
            ' resolving either path, such as invalid characters, yields False.
            Return String.Compare(fullPath, 0, fullRoot, 0, fullRoot.Length, True) = 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function ReturnError(ByRef strError As String)
        Response.ClearContent()
        Response.BufferOutput = False
        Response.ContentType = "text/html"

        Response.Write("<html><body><script language=""JavaScript"" type=""text/JavaScript"">" & _
        "window.alert('" + JavaFormat(strError) + "');" & _
        "</script></body></html>")
        Return Nothing
    End Function
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then
            Response.Redirect("logoff.aspx")
        End If

        Dim Path As String
        Dim ChSize = 1024000

        If Request.QueryString("fullpath") <> "" Then
            Dim tmppath As String = DeleteDangerouseRoots(Request.QueryString("fullpath"))
            ' If the path is too short, Path stays Nothing, which VB compares equal to "", so
            ' nothing is streamed below.
            If Len(tmppath) < Len(Session("SK_ROOT_NAME")) Then
                Response.Write("Wrong " & Server.HtmlEncode(tmppath) & " path!")
            Else
                ' Drops as many leading characters as the root name has. For example, with a
                ' 4-character root name, "Docs\a.txt" becomes "\a.txt", which is then appended to
                ' SK_ROOT.
                tmppath = Right(tmppath, Len(tmppath) - Len(Session("SK_ROOT_NAME")))
                Path = Session("SK_ROOT") & tmppath
            End If
        Else
            Path = DeleteDangerouseRoots(Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & Request.QueryString("file"))
        End If


        ' Both branches must pass this check: the resolved path has to lie under SK_ROOT and name
        ' an existing file.
        If Path <> "" AndAlso IsInsideRoot(Path, CStr(Session("SK_ROOT"))) AndAlso System.IO.File.Exists(Path) Then
            Session("SK_LOGS").Add(New Log(DateTime.Now.ToLongTimeString, Session("SK_USER_NAME"), "DOWNLOAD", Path))

            Try
                ' Open the stream and read it back.
                iStream = New FileStream(Path, FileMode.Open, FileAccess.Read)
                bReader = New System.IO.BinaryReader(iStream)
                ' Total bytes to read:
                Dim DataLength As Long = iStream.Length
                Response.ClearContent()
                Response.Buffer = True


                Response.ContentType = GetMIMEType(UCase(GetExt(Path)))
                Response.AddHeader("Content-Length", CStr(DataLength))
                ' Without "view", the attachment header makes the browser save the file rather
                ' than display it.
                If Request.QueryString("view") = "" Then
                    Dim filename As String
                    Dim IE_Client As Boolean = ((Request.ServerVariables("HTTP_USER_AGENT") & "").ToUpper().IndexOf("MSIE") <> -1)
                    Dim OPERA_Client As Boolean = ((Request.ServerVariables("HTTP_USER_AGENT") & "").ToUpper().IndexOf("OPERA") <> -1)
                    If (IE_Client And Not OPERA_Client) Then
                        ' IE, unless the agent string also says Opera, gets a URL-encoded name
                        ' with "+" turned back into spaces.
                        filename = Web.HttpUtility.UrlEncode(GetName(Path)).Replace("+", " ")
                    Else
                        filename = GetName(Path)
                    End If
                    Response.AddHeader("Content-Disposition", "attachment; filename=""" + filename + """")
                End If
                Dim iPos As Long = 0
                ' Read the bytes.
                While iPos < DataLength
                    ' Make sure not to read more than is left to read
                    ' Otherwise we will get an error
                    If DataLength < iPos + ChSize Then
                        ' For example, for a 2,500,000-byte file the chunks are 1,024,000, then
                        ' 1,024,000, then 452,000 bytes.
                        ChSize = DataLength - iPos
                    End If
                    ' Write them to the browser
                    Response.BinaryWrite(bReader.ReadBytes(ChSize))
                    ' Flushing each chunk sends it at once, so the whole file is not held in the
                    ' response buffer.
                    Response.Flush()
                    ' Store the new position
                    iPos = iPos + ChSize
                End While
            Catch ex As Exception
            Finally
                If Not bReader Is Nothing Then bReader.Close()
                If Not iStream Is Nothing Then iStream.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closes the stream and reader again in case Page_Load left them open.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' Close the stream:
        If Not bReader Is Nothing Then bReader.Close()
        If Not iStream Is Nothing Then iStream.Close()
    End Sub

End Class
