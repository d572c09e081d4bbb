Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' Uploads: Upload.aspx's form, UploadModule reading the post, netupload.aspx storing the files,
''' ProgressBar.aspx; and the module's delimiter search.
''' </summary>
Public Class UploadTests

    Private Const Boundary As String = "----WebKitFormBoundaryQ3xv7PZb2Lk9Tw0a"

    Private Shared Function Ascii(ByVal s As String) As Byte()
        Return Encoding.ASCII.GetBytes(s)
    End Function

    Private Shared Function RandomBytes(ByVal count As Integer, ByVal seed As Integer) As Byte()
        Dim data(count - 1) As Byte
        Call New Random(seed).NextBytes(data)
        Return data
    End Function

    ''' <summary>One file part's header lines, as a browser writes them.</summary>
    Private Shared Function PartHeader(ByVal field As Integer, ByVal name As String) As Byte()
        Return Encoding.UTF8.GetBytes("--" & Boundary & vbCrLf & "Content-Disposition: form-data; name=""file" & field & """; filename=""" & name & """" & vbCrLf &
                                      "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
    End Function

    ''' <summary>A multipart body with one file field per (name, bytes) pair.</summary>
    Private Shared Function Body(ByVal files() As Object) As Byte()
        Dim s As New MemoryStream
        For i As Integer = 0 To files.Length - 2 Step 2
            Dim head As Byte() = PartHeader(i \ 2, files(i))
            s.Write(head, 0, head.Length)
            s.Write(files(i + 1), 0, files(i + 1).Length)
            s.Write(Ascii(vbCrLf), 0, 2)
        Next
        Dim close As Byte() = Ascii("--" & Boundary & "--" & vbCrLf)
        s.Write(close, 0, close.Length)
        Return s.ToArray()
    End Function

    Private Shared Function Post(ByVal b As Browser, ByVal action As String, ByVal content As HttpContent) As String
        content.Headers.TryAddWithoutValidation("Content-Type", "multipart/form-data; boundary=" & Boundary)
        Return b.Send(New HttpRequestMessage(HttpMethod.Post, action) With {.Content = content}).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts the files as the form of Upload.aspx sends them; returns the page reached.</summary>
    Private Shared Function Send(ByVal b As Browser, ByVal action As String, ParamArray files() As Object) As String
        Return Post(b, action, New ByteArrayContent(Body(files)))
    End Function

    ''' <summary>The address Upload.aspx's form posts to; progress gets its progress window's.</summary>
    Private Shared Function UploadForm(ByVal b As Browser, Optional ByRef progress As String = Nothing) As String
        Dim page As String = b.GetPage("Upload.aspx")
        Dim m As Match = Regex.Match(page, "enctype=""multipart/form-data"" action=""(netupload\.aspx\?guid=([0-9a-f-]{36}))""")
        Assert.True(m.Success, page)
        progress = "ProgressBar.aspx?guid=" & m.Groups(2).Value
        Assert.Contains("window.open('" & progress & "'", page)
        Assert.True(Regex.Matches(page, "type=""file""").Count > 1)
        Return m.Groups(1).Value
    End Function

    Private Shared Function TempFiles() As String()
        Return Directory.GetFiles(RunDir & "/temp", "*.tmp")
    End Function

    ''' <summary>A stream that hands out its bytes slowly, as a slow line would.</summary>
    Private Class SlowStream
        Inherits MemoryStream
        Public Sub New(ByVal data() As Byte)
            MyBase.New(data)
        End Sub
        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            Threading.Thread.Sleep(60)
            Return MyBase.Read(buffer, offset, Math.Min(count, 32768))
        End Function
    End Class

    <Fact>
    Public Sub SeveralFilesArriveWithTheirBytesAndTheListShowsThem()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Dim before() As String = TempFiles()
        Dim large As Byte() = RandomBytes(3000000, 1), mid As Byte() = RandomBytes(300000, 2)
        Dim small As Byte() = Ascii("twelve bytes"), text As Byte() = Encoding.UTF8.GetBytes("first line" & vbCrLf & "--" & vbCrLf & "last -")
        ' The 300,000-byte file and then the 12-byte one; a browser may send a whole client path.
        Dim list As String = Send(b, UploadForm(b), "large.bin", large, "mid.dat", mid, "small.txt", small,
                                  "C:\Users\me\notes.txt", text, "", New Byte() {})
        Assert.EndsWith("/list.aspx", b.LastUri.AbsolutePath)
        Assert.Equal(large, File.ReadAllBytes(root & "/large.bin"))
        Assert.Equal(mid, File.ReadAllBytes(root & "/mid.dat"))
        Assert.Equal(small, File.ReadAllBytes(root & "/small.txt"))
        Assert.Equal(text, File.ReadAllBytes(root & "/notes.txt"))
        Assert.Equal(4, Directory.GetFiles(root).Length)
        For Each name As String In {"large.bin", "mid.dat", "small.txt", "notes.txt"}
            Assert.Contains(">" & name & "<", list)
        Next
        Assert.Equal(before, TempFiles())
    End Sub

    <Fact>
    Public Sub BadExtensionTooLargeFileAndFullRootAreRefusedWithTheirReasons()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, quota:="20KB", maxfilesize:="10KB", unuploaded:="exe;bat")
        Dim before() As String = TempFiles()
        ' Two files of 9,000 bytes fit under 20 KB; the third would pass it.
        Dim list As String = Send(b, UploadForm(b), "run.EXE", Ascii("MZ"), "huge.bin", RandomBytes(10241, 3),
                                  "a.bin", RandomBytes(9000, 4), "b.bin", RandomBytes(9000, 5), "c.bin", RandomBytes(9000, 6))
        Assert.Equal({"a.bin", "b.bin"}, Directory.GetFiles(root).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n).ToArray())
        Assert.Contains("'run.EXE' was not uploaded: its extension is not allowed here.", list)
        Assert.Contains("'huge.bin' was not uploaded: it is larger than this folder allows.", list)
        Assert.Contains("'c.bin' was not uploaded: the quota would be passed.", list)
        Assert.Equal(before, TempFiles())
    End Sub

    <Fact>
    Public Sub UploadOntoAnExistingNameKeepsTheOldFileAndLeavesNoTempFile()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        File.WriteAllText(root & "/ok.txt", "old")
        Dim before() As String = TempFiles()
        Dim list As String = Send(b, UploadForm(b), "ok.txt", Ascii("new"))
        Assert.Equal("old", File.ReadAllText(root & "/ok.txt"))
        Assert.Contains("Can't save 'ok.txt'.", list)
        Assert.Equal(before, TempFiles())
    End Sub

    <Fact>
    Public Sub FolderWithoutUploadRightStoresNothing()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, upload:="NO")
        Dim before() As String = TempFiles()
        Dim list As String = Send(b, UploadForm(b), "doc.txt", Ascii("text"))
        Assert.Empty(Directory.GetFileSystemEntries(root))
        Assert.Contains("'doc.txt' was not uploaded: this folder takes no uploads.", list)
        Assert.Equal(before, TempFiles())
    End Sub

    <Fact>
    Public Sub ProgressWindowShowsTheSizesWhileTheFileArrivesAndClosesWhenItIsIn()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Dim progress As String = Nothing
        Dim action As String = UploadForm(b, progress)
        Dim page As String = b.GetPage(progress)
        Assert.Contains("Initializing...", page)
        Assert.Contains("<meta http-equiv=refresh content=""1;URL=" & progress & """>", page)
        Assert.Contains("src=""selberio.js""", page)

        Dim data As Byte() = RandomBytes(3000000, 7)
        Dim sending As Task(Of String) = Task.Run(Function() Post(b, action, New StreamContent(New SlowStream(Body({"slow.bin", data})))))
        Dim seen As New List(Of String)
        While Not sending.Wait(500)
            seen.Add(b.GetPage(progress))
            Assert.True(seen.Count < 120, "the upload takes too long")
        End While
        ' While the file arrives, the bar shows the received and the total size (in KB).
        Assert.Contains(seen, Function(p)
                                  Dim m As Match = Regex.Match(p, "drawprogressinfo\([^,]+, '\d+', '\d+', '([\d,]+)', '([\d,]+)'")
                                  Return m.Success AndAlso CInt(m.Groups(1).Value) > 0 AndAlso CInt(m.Groups(1).Value) < CInt(m.Groups(2).Value)
                              End Function)
        Assert.Equal(data, File.ReadAllBytes(root & "/slow.bin"))

        page = b.GetPage(progress)
        Assert.Contains("<script language='javascript'>window.close();</script>", page)
        Assert.DoesNotContain("refresh", page)
    End Sub

    <Fact>
    Public Sub PartsArriveWhenTheirEndOrTheNextHeaderFallsAcrossTheModulesSteps()
        ' Bodies over 80,960 bytes go through the module in steps of 1,000 bytes. The CRLF after
        ' the first file is split by a step (CR at 4,999); the third part's header runs over the
        ' step that ends at 6,000.
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Dim first As Byte() = RandomBytes(4999 - PartHeader(0, "first.bin").Length, 8)
        Dim second As Byte() = RandomBytes(5950 - 5001 - PartHeader(1, "second.bin").Length - 2, 9)
        Dim third As Byte() = Ascii("third"), fourth As Byte() = RandomBytes(200000, 10)
        Dim action As String = UploadForm(b)
        Dim sending As Task(Of String) = Task.Run(Function() Send(b, action, "first.bin", first, "second.bin", second,
                                                                   "third.txt", third, "fourth.bin", fourth))
        Assert.True(sending.Wait(TimeSpan.FromSeconds(60)), "the upload never ended")
        Assert.Equal(first, File.ReadAllBytes(root & "/first.bin"))
        Assert.Equal(second, File.ReadAllBytes(root & "/second.bin"))
        Assert.Equal(third, File.ReadAllBytes(root & "/third.txt"))
        Assert.Equal(fourth, File.ReadAllBytes(root & "/fourth.bin"))
    End Sub

    <Fact>
    Public Sub NextHeaderCutOffByAStepWhileThePieceWaitsIsReadOn()
        ' Sent in pieces of 32,768 bytes, the third piece goes through the module in steps of 1,000
        ' bytes; the second part's header runs over the first of them (ending at 66,536).
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Dim first As Byte() = RandomBytes(66536 - 60 - 2 - PartHeader(0, "first.bin").Length, 11)
        Dim second As Byte() = RandomBytes(20000, 12)
        Dim action As String = UploadForm(b)
        Dim sending As Task(Of String) = Task.Run(Function() Post(b, action, New StreamContent(New SlowStream(Body({"first.bin", first, "second.bin", second})))))
        Assert.True(sending.Wait(TimeSpan.FromSeconds(60)), "the upload never ended")
        Assert.Equal(first, File.ReadAllBytes(root & "/first.bin"))
        Assert.Equal(second, File.ReadAllBytes(root & "/second.bin"))
    End Sub

    <Fact>
    Public Sub ErrorOfTheModuleIsReported()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Dim action As String = UploadForm(b)
        Directory.Move(RunDir & "/temp", RunDir & "/temp-away")
        Dim list As String
        Try
            list = Send(b, action, "doc.txt", Ascii("text"))
        Finally
            Directory.Move(RunDir & "/temp-away", RunDir & "/temp")
        End Try
        Assert.Contains("The upload was not read to its end.  Error: Folder ", list)
        Assert.Empty(Directory.GetFileSystemEntries(root))
    End Sub

    ' The module's search rules, called directly on buffers whose used bytes are followed by
    ' zeros, as in the module's own buffer.

    Private Shared ReadOnly Module1 As New JaltaTro.FileUpload.UploadModule

    Private Shared Function FindDelimiter(ByVal boundary As String, ByVal text As String, ByRef isClose As Boolean, Optional ByVal start As Long = 0) As Integer
        Dim buffer(text.Length + 99) As Byte
        Ascii(text).CopyTo(buffer, 0)
        Dim dashes As Integer = ("--" & boundary).Length - ("--" & boundary).TrimStart("-"c).Length
        isClose = False
        Return Module1.InStrB_Boundary(Ascii("--" & boundary), Ascii("--" & boundary & "--"), dashes, start, buffer, isClose, CLng(text.Length))
    End Function

    Private Shared Function FindText(ByVal text As String, ByVal search As String, Optional ByVal start As Long = 0) As Integer
        Dim buffer(text.Length + 99) As Byte
        Ascii(text).CopyTo(buffer, 0)
        Return Module1.InStrB(start, buffer, Ascii(search), CLng(text.Length))
    End Function

    <Fact>
    Public Sub ModuleFindsDelimitersClosingDelimitersAndWaitsForCutOnes()
        Dim isClose As Boolean
        Assert.Equal(5, FindDelimiter("xyz", "abc" & vbCrLf & "--xyz" & vbCrLf & "data", isClose))
        Assert.False(isClose)
        Assert.Equal(5, FindDelimiter("xyz", "abc" & vbCrLf & "--xyz--" & vbCrLf, isClose))
        Assert.True(isClose)
        ' From a start past the first delimiter the next one is found.
        Assert.Equal(13, FindDelimiter("xyz", "a" & vbCrLf & "--xyz" & vbCrLf & "b" & vbCrLf & "--xyz--", isClose, 8))
        Assert.True(isClose)
        ' Cut off at the end of the used bytes: not found yet, also when only the two bytes that
        ' tell a closing delimiter are missing.
        Assert.Equal(-1, FindDelimiter("xyz", "abc" & vbCrLf & "--xy", isClose))
        Assert.Equal(-1, FindDelimiter("xyz", "abc" & vbCrLf & "--xyz", isClose))
        Assert.Equal(-1, FindDelimiter("xyz", "abc" & vbCrLf & "--xyz-", isClose))
    End Sub

    <Fact>
    Public Sub ModuleFindsDelimitersNextToDashesAndLineBreaks()
        Dim isClose As Boolean
        Dim b As String = "----WebKitFormBoundaryQ3xv"
        ' The scan skips ahead over bytes that can't start a delimiter; every start is still found.
        For i As Integer = 0 To 14
            Assert.Equal(i, FindDelimiter(b, New String("x"c, i) & "--" & b & vbCrLf & "x", isClose))
            Assert.Equal(i + 2, FindDelimiter(b, New String("-"c, i) & vbCrLf & "--" & b & "--", isClose))
            Assert.True(isClose)
        Next
        Assert.Equal(17, FindDelimiter(b, "a-----" & vbCrLf & "-----" & vbCrLf & vbCrLf & "--" & b & vbCrLf & "--", isClose))
        Assert.False(isClose)
        ' Shorter runs of dashes before the boundary's text make no delimiter.
        Assert.Equal(-1, FindDelimiter(b, "-" & b & vbCrLf & "---" & b.Substring(2) & vbCrLf & "-- " & b & vbCrLf, isClose))
    End Sub

    <Fact>
    Public Sub ModuleFindsTheEndOfPartHeaders()
        Dim head As String = "--xyz" & vbCrLf & "Content-Disposition: form-data; name=""a""" & vbCrLf & vbCrLf & "value"
        Dim blank As Integer = head.IndexOf(vbCrLf & vbCrLf)
        Assert.Equal(blank, FindText(head, vbCrLf & vbCrLf))
        Assert.Equal(5, FindText(head, vbCrLf))
        ' Past the blank line, or with it cut off at the end of the used bytes: not found.
        Assert.Equal(-1, FindText(head, vbCrLf & vbCrLf, blank + 1))
        Assert.Equal(-1, FindText(head.Substring(0, blank + 3), vbCrLf & vbCrLf))
    End Sub

End Class
