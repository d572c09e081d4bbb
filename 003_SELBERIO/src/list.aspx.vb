Imports System.IO

''' <summary>
''' The file list of the current folder (SK_ROOT &amp; SK_DIR): folders first, then files, each
''' sorted by SK_SORT_BY_NAME ("" or "name" for the name, else the Name of an SK_COLUMNS entry)
''' and SK_SORT_METHOD ("down" reverses). Each entry carries the values of the SK_COLUMNS
''' entries: size, modified, created, accessed, then, when the folder can read properties,
''' SystemCP (all properties) and one value per property.
''' </summary>
Public Class list
    Inherits System.Web.UI.Page

    Protected Items As New ArrayList
    Protected ErrorMessage As String
    Protected UsedSpace As String = ""

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("SK_ROOT") = "" Then Response.Redirect("logoff.aspx")
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Session("SK_LANGUAGE").SetPage("LIST")

        ' The message is shown once.
        ErrorMessage = Session("SK_ERROR_MESSAGE")
        Session("SK_ERROR_MESSAGE") = ""

        Dim folder As String = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR"))
        Try
            For Each d As String In Directory.GetDirectories(folder)
                Items.Add(GetInfo(New DirectoryInfo(d), folder & GetName(d), FileFoldType.FOLDER_TYPE))
            Next
            For Each f As String In Directory.GetFiles(folder)
                Items.Add(GetInfo(New FileInfo(f), folder & GetName(f), FileFoldType.FILE_TYPE))
            Next
        Catch ex As Exception
            ErrorMessage &= SmallErrorHTML & Server.HtmlEncode(ex.Message)
        End Try

        Dim column As Integer = -1
        For i As Integer = 0 To Session("SK_COLUMNS").Count - 1
            If String.Compare(Session("SK_COLUMNS")(i).Name, Session("SK_SORT_BY_NAME"), True) = 0 Then column = i
        Next
        Items.Sort(New ItemComparer(column, Session("SK_SORT_METHOD") = "down"))

        If GetSettingsValue(Session("SK_SETTINGS"), "SHOW_USED_SPACE") = "yes" Then
            UsedSpace = FormatSize(GetItemSize(Session("SK_ROOT")))
            If Session("SK_CURRENT_FOLDER").Quota <> 0 Then UsedSpace &= " / " & FormatSize(Session("SK_CURRENT_FOLDER").Quota)
        End If
    End Sub

    Private Function GetInfo(ByVal fsi As FileSystemInfo, ByVal path As String, ByVal type As FileFoldType) As FileFoldInfo
        Dim info As New FileFoldInfo
        info.Name = fsi.Name
        info.Itemtype = type
        info.Attribs = fsi.Attributes
        info.Ext = GetExt(fsi.Name)
        info.Columns.Add(If(type = FileFoldType.FILE_TYPE, CType(fsi, FileInfo).Length, -1L))
        info.Columns.Add(fsi.LastWriteTime)
        info.Columns.Add(fsi.CreationTime)
        info.Columns.Add(fsi.LastAccessTime)
        Dim Streams As NTFS.FileStreams = Nothing
        If Session("SK_CURRENT_FOLDER").CanReadProperties Then Streams = New NTFS.FileStreams(path)
        For i As Integer = 4 To Session("SK_COLUMNS").Count - 1
            Dim value As String = ""
            If Streams IsNot Nothing AndAlso Session("SK_COLUMNS")(i).Show Then
                If i = 4 Then
                    ' SystemCP: every stream of the entry.
                    For Each si As NTFS.StreamInfo In Streams
                        value &= si.Name & ": " & ReadStream(Streams, si.Name) & "; "
                    Next
                ElseIf Streams.IndexOf(Session("SK_COLUMNS")(i).Name) <> -1 Then
                    value = ReadStream(Streams, Session("SK_COLUMNS")(i).Name)
                End If
            End If
            info.Columns.Add(value)
        Next
        Return info
    End Function

    Private Function ReadStream(ByVal Streams As NTFS.FileStreams, ByVal name As String) As String
        Using reader As New StreamReader(Streams.Item(name).Open(FileMode.Open, FileAccess.Read), System.Text.Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The text of column i for an entry: size with FormatSize (none for a folder), dates, values.
    ''' </summary>
    Protected Function CellText(ByVal info As FileFoldInfo, ByVal i As Integer) As String
        Dim value As Object = info.Columns(i)
        If i = 0 Then
            If value < 0 Then Return ""
            Return FormatSize(value)
        End If
        Return Server.HtmlEncode(value.ToString())
    End Function

    ''' <summary>
    ''' The download address of a file: the direct one below SK_VIRTUAL_PATH when SK_DIRECT_DOWNLOAD
    ''' is set, else getfile.aspx.
    ''' </summary>
    Protected Function DownloadUrl(ByVal name As String) As String
        If Session("SK_DIRECT_DOWNLOAD") Then
            Dim url As String = Session("SK_VIRTUAL_PATH") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & name
            If Session("SK_REPLACE_BACKSLASH") Then url = url.Replace("\", "/")
            Return url
        End If
        Return "getfile.aspx?file=" & Server.UrlEncode(name)
    End Function

    Protected Function IsViewable(ByVal ext As String) As Boolean
        Return ext <> "" AndAlso Session("SK_VIEW_TYPES").IndexOf(";" & ext & ";") <> -1
    End Function

    Protected Function IsEditable(ByVal ext As String) As Boolean
        Return ext <> "" AndAlso CStr(EDITABLE).ToUpper.IndexOf(";" & ext & ";") <> -1
    End Function

    Private Class ItemComparer
        Implements IComparer
        Private Column As Integer
        Private Down As Boolean

        Public Sub New(ByVal sortColumn As Integer, ByVal sortDown As Boolean)
            Column = sortColumn
            Down = sortDown
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            If x.Itemtype <> y.Itemtype Then Return y.Itemtype - x.Itemtype
            Dim result As Integer
            If Column = -1 Then
                result = String.Compare(x.Name, y.Name, True)
            Else
                result = Comparer.Default.Compare(x.Columns(Column), y.Columns(Column))
            End If
            If Down Then Return -result
            Return result
        End Function
    End Class

End Class
