' These tests drive the app's zip pages through a logged-in Browser, posting the same fields the
' file list posts, then read each archive from disk with ZipArchive to check what the app wrote.
' Each test gets a fresh user and root from UserIn. The session then carries the current folder
' and the selected target archive from one post to the next, so the order of posts within a test
' matters. Said gathers error text by joining the page an action reached with the view page.
' MakeZip and Entries build and read archives without going through the app.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Zip archives: create, select, add to, extract, view and take entries out. The forms are
''' posted as the file list posts them; every archive is read back with ZipArchive.</summary>
Public Class ZipTests

    ''' <summary>A new user with one root (returned in root), logged in with its folder named
    ''' folder (made here) as the current folder ("" for the root).</summary>
    Private Function UserIn(ByRef root As String, Optional ByVal folder As String = "", Optional ByVal quota As String = "NO",
                            Optional ByVal unuploaded As String = "") As Browser
        Dim name As String = NewName("zip")
        root = NewRoot(name)
        AddUser(name, "pw")
        AddFolder(name, root, quota:=quota, unuploaded:=unuploaded)
        Dim b As New Browser
        ' With folder "" this names the root itself, and Directory.CreateDirectory does nothing
        ' for a directory that already exists, so the root case needs no branch.
        Directory.CreateDirectory(root & "/" & folder)
        ' The path is URL-encoded because it is a full filesystem path with slashes. It is sent
        ' only for a subfolder, so the root case lands in the root.
        b.GetPage("Default.aspx?User=" & name & "&Password=pw" & If(folder = "", "", "&path=" & WebUtility.UrlEncode(root & "/" & folder)))
        ' A failed login would end on a different page, and every later post would then run
        ' without a session.
        Assert.EndsWith("/main.aspx", b.LastUri.AbsolutePath)
        Return b
    End Function

    ''' <summary>The root's name as the list shows it, for newfoldername.</summary>
    Private Function RootName(ByVal root As String) As String
        ' For a root of /tmp/zip12 this gives "\zip12\". Extract tests append "out" to name a
        ' folder under the root, or post it bare to extract into the root.
        Return "\" & Path.GetFileName(root) & "\"
    End Function

    ''' <summary>Messages of the last action: the page reached after it, and the view that shows
    ''' SK_ERROR_MESSAGE.</summary>
    Private Function Said(ByVal b As Browser, ByVal reached As String) As String
        ' HtmlDecode turns encoded characters back into plain text, so phrases such as "Can't" can
        ' be matched as written.
        Return WebUtility.HtmlDecode(reached & b.GetPage("viewzipcontent.aspx?fromzip=True"))
    End Function

    Private Function Entries(ByVal zip As String) As String()
        Using z As New ZipArchive(File.OpenRead(zip), ZipArchiveMode.Read)
            ' ToArray runs inside the Using, so the names are read before the archive and its
            ' stream close. The names keep the archive's own order, which Assert.Equal relies on.
            Return z.Entries.Select(Function(e) e.FullName).ToArray()
        End Using
    End Function

    ''' <summary>An archive whose entries hold "in " and their names.</summary>
    Private Sub MakeZip(ByVal zip As String, ParamArray names() As String)
        ' FileMode.Create replaces any existing file. The writer is disposed before the archive,
        ' and the archive is written out when it is disposed.
        Using z As New ZipArchive(New FileStream(zip, FileMode.Create), ZipArchiveMode.Create)
            For Each n As String In names
                Using w As New StreamWriter(z.CreateEntry(n).Open())
                    ' Each entry holds "in " plus its name, so entry "d/b.txt" holds "in d/b.txt",
                    ' which the extract tests read back.
                    w.Write("in " & n)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CreateArchivesAndSelectOneAsTarget()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root)
        File.WriteAllText(root & "/a.txt", "a")
        File.WriteAllText(root & "/b.txt", "b")
        b.Post("createnewzip.aspx", "zipname", "one.zip")
        b.Post("createnewzip.aspx", "zipname", "two.zip")
        ' Creating an archive seeds it with first.txt but leaves no first.txt beside it on disk.
        Assert.Equal({"first.txt"}, Entries(root & "/one.zip"))
        Assert.False(File.Exists(root & "/first.txt"))
        ' The archive created last is the target until another is selected.
        b.Post("addtozip.aspx", "id0", "1", "i0", "b.txt")
        ' With select=1 the name picks an existing archive as the target instead of creating one,
        ' so a.txt goes into one.zip while b.txt stays in two.zip.
        b.Post("createnewzip.aspx?select=1", "zipname", "one.zip")
        b.Post("addtozip.aspx", "id0", "1", "i0", "a.txt")
        Assert.Equal({"first.txt", "a.txt"}, Entries(root & "/one.zip"))
        Assert.Equal({"first.txt", "b.txt"}, Entries(root & "/two.zip"))
        ' A user's own first.txt must survive the creation of another archive untouched.
        File.WriteAllText(root & "/first.txt", "mine")
        b.Post("createnewzip.aspx", "zipname", "three.zip")
        Assert.Equal({"first.txt"}, Entries(root & "/three.zip"))
        Assert.Equal("mine", File.ReadAllText(root & "/first.txt"))
    End Sub

    <Fact>
    Public Sub CreateAndAddTickedFilesAndFoldersWithRelativePaths()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root, "work")
        Dim work As String = root & "/work"
        Directory.CreateDirectory(work & "/docs/sub")
        Directory.CreateDirectory(work & "/docs/empty")
        File.WriteAllText(work & "/docs/sub/b.txt", "b")
        File.WriteAllText(work & "/notes.txt", New String("n"c, 3000))
        File.WriteAllText(work & "/photo.jpg", New String("p"c, 3000))
        File.WriteAllText(work & "/skip.txt", "s")
        ' Items come in idN/iN pairs. An id of 0 leaves the item out, so skip.txt must not appear
        ' in the archive.
        b.Post("addtozip.aspx?createnewzip=1", "zipname", "pack.zip", "id0", "1", "i0", "notes.txt", "id1", "0", "i1", "skip.txt",
               "id2", "1", "i2", "docs", "id3", "1", "i3", "photo.jpg")
        Dim names As String() = Entries(work & "/pack.zip")
        ' The order of entries is not fixed here, so the names are sorted ordinally before
        ' comparing. Folders appear with a trailing slash, including the empty one, and paths are
        ' relative to the current folder "work", not to the root.
        Array.Sort(names, StringComparer.Ordinal)
        Assert.Equal({"docs/", "docs/empty/", "docs/sub/", "docs/sub/b.txt", "first.txt", "notes.txt", "photo.jpg"}, names)
        Using z As New ZipArchive(File.OpenRead(work & "/pack.zip"), ZipArchiveMode.Read)
            ' DONT_COMPRESS_SUFFIXES holds jpg: stored as it is; other files are compressed.
            Assert.True(z.GetEntry("notes.txt").CompressedLength < 3000)
            ' A stored entry keeps its full 3000 bytes, while the repeated letters in notes.txt
            ' compress well below that.
            Assert.True(z.GetEntry("photo.jpg").CompressedLength >= 3000)
            Assert.Equal(New String("p"c, 3000), New StreamReader(z.GetEntry("photo.jpg").Open()).ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub AddingStopsAtTheFirstItemOverTheQuota()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root, quota:="3KB")
        File.WriteAllText(root & "/small.txt", New String("s"c, 100))
        File.WriteAllText(root & "/big.txt", New String("b"c, 2000))
        b.Post("createnewzip.aspx", "zipname", "q.zip")
        ' small.txt fits in the 3 KB quota but the 2000-byte big.txt does not. Adding stops there,
        ' and the item already added stays in the archive.
        Dim reached As String = b.Post("addtozip.aspx", "id0", "1", "i0", "small.txt", "id1", "1", "i1", "big.txt")
        Assert.Equal({"first.txt", "small.txt"}, Entries(root & "/q.zip"))
        Assert.Contains("Can't add to the archive: the quota would be passed.", Said(b, reached))
    End Sub

    <Fact>
    Public Sub ZipTickedIntoANewArchiveOverTheQuotaWritesNothing()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root, quota:="1KB")
        ' A new archive (194 bytes counted) would pass 1 KB; the ticked file alone would not.
        File.WriteAllText(root & "/big.txt", New String("b"c, 850))
        File.WriteAllText(root & "/small.txt", "small")
        ' Matching with Regex.Matches and Assert.Single checks that the message shows exactly once
        ' across the reached page and the view.
        Dim reached As String = b.Post("addtozip.aspx?createnewzip=1", "zipname", "new.zip", "id0", "1", "i0", "small.txt")
        Assert.False(File.Exists(root & "/new.zip"))
        Assert.Single(Regex.Matches(Said(b, reached), "Can't create the archive: the quota would be passed."))
    End Sub

    <Fact>
    Public Sub ExtractWholeArchiveIntoNewAndExistingFolder()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root)
        MakeZip(root & "/x.zip", "a.txt", "d/b.txt")
        b.Post("extractzip.aspx", "zipname", "x.zip", "newfoldername", RootName(root) & "out")
        Assert.Equal("in d/b.txt", File.ReadAllText(root & "/out/d/b.txt"))
        File.WriteAllText(root & "/out/a.txt", "changed")
        ' A second extraction into the same folder overwrites existing files, as the changed a.txt
        ' shows.
        b.Post("extractzip.aspx", "zipname", "x.zip", "newfoldername", RootName(root) & "out")
        Assert.Equal("in a.txt", File.ReadAllText(root & "/out/a.txt"))
    End Sub

    <Fact>
    Public Sub ExtractRejectsOutsideEntriesSkipsBlockedOnesAndKeepsTheQuota()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root)
        ' The entry "../evil.txt" would land above the target folder.
        MakeZip(root & "/evil.zip", "ok.txt", "../evil.txt")
        Dim reached As String = b.Post("extractzip.aspx", "zipname", "evil.zip", "newfoldername", RootName(root) & "out")
        Assert.Contains("Wrong path '../evil.txt'", Said(b, reached))
        ' ok.txt is missing too, so one bad path stops the whole extraction before anything is
        ' written.
        Assert.False(File.Exists(root & "/out/ok.txt"))
        Assert.False(File.Exists(root & "/evil.txt"))

        ' UserIn replaces root through ByRef, so the rest of the test works in a fresh root.
        b = UserIn(root, unuploaded:="exe;bat")
        MakeZip(root & "/mixed.zip", "a.txt", "run.EXE")
        reached = b.Post("extractzip.aspx", "zipname", "mixed.zip", "newfoldername", RootName(root))
        Assert.Contains("their extensions are not allowed", Said(b, reached))
        Assert.True(File.Exists(root & "/a.txt"))
        ' The blocked list holds "exe" in lowercase, yet run.EXE is still skipped, while a.txt
        ' beside it is extracted.
        Assert.False(File.Exists(root & "/run.EXE"))

        b = UserIn(root, quota:="2KB")
        Using z As New ZipArchive(New FileStream(root & "/big.zip", FileMode.Create), ZipArchiveMode.Create)
            Using w As New StreamWriter(z.CreateEntry("big.txt").Open())
                w.Write(New String("b"c, 2000))
            End Using
        End Using
        ' Its single entry compresses far below 2 KB, so the refusal has to weigh the 2000 bytes
        ' it would unpack.
        reached = b.Post("extractzip.aspx", "zipname", "big.zip", "newfoldername", RootName(root))
        Assert.Contains("Can't extract: the quota would be passed.", Said(b, reached))
        Assert.False(File.Exists(root & "/big.txt"))
    End Sub

    <Fact>
    Public Sub ViewArchiveAndExtractTickedEntriesWithAndWithoutOverwrite()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root, "in")
        MakeZip(root & "/in/v.zip", "s/c.txt", "b.txt", "a.txt")
        File.WriteAllText(root & "/in/a.txt", "old")
        ' Viewing selects v.zip for extractcontent.aspx, which names no file itself. Entry boxes
        ' are numbered h1, h2, h3 in archive order.
        Dim view As String = b.GetPage("viewzipcontent.aspx?file=v.zip")
        Assert.Contains("s/c.txt", view)
        Assert.Contains("name=""h3""", view)
        Assert.Contains("name=""overwrite""", view)
        ' h1 is s/c.txt and h3 is a.txt. Without overwrite, the a.txt already on disk is kept and
        ' reported instead of replaced.
        Dim reached As String = b.Post("extractcontent.aspx", "h1", "1", "h3", "1")
        Assert.Equal("in s/c.txt", File.ReadAllText(root & "/in/s/c.txt"))
        Assert.False(File.Exists(root & "/in/b.txt"))
        Assert.Equal("old", File.ReadAllText(root & "/in/a.txt"))
        Assert.Contains("Some of items was not extracted", WebUtility.HtmlDecode(reached))
        Assert.Contains("b.txt", reached)
        ' With overwrite, only the ticked h3 is written, replacing "old".
        b.Post("extractcontent.aspx", "h3", "1", "overwrite", "1")
        Assert.Equal("in a.txt", File.ReadAllText(root & "/in/a.txt"))
    End Sub

    <Fact>
    Public Sub TakeTickedEntriesOutButNeverTheLastOne()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root)
        MakeZip(root & "/t.zip", "a.txt", "b.txt", "c.txt")
        b.GetPage("viewzipcontent.aspx?file=t.zip")
        ' delete=1 removes h1 and h3 (a.txt and c.txt), leaving b.txt.
        b.Post("extractcontent.aspx?delete=1", "h1", "1", "h3", "1")
        Assert.Equal({"b.txt"}, Entries(root & "/t.zip"))
        ' After the removal, h1 is b.txt, the only entry left, so the request is refused and the
        ' archive stays as it was.
        Dim reached As String = b.Post("extractcontent.aspx?delete=1", "h1", "1")
        Assert.Contains("An archive must keep at least one file.", WebUtility.HtmlDecode(reached))
        Assert.Equal({"b.txt"}, Entries(root & "/t.zip"))
        ' Taking entries out removes them from the archive without extracting them to disk.
        Assert.False(File.Exists(root & "/b.txt"))
    End Sub

    <Fact>
    Public Sub BrokenArchiveGivesTheErrorMessage()
        Dim root As String = Nothing
        Dim b As Browser = UserIn(root)
        File.WriteAllText(root & "/bad.zip", "not an archive")
        File.WriteAllText(root & "/a.txt", "a")
        Const Invalid As String = "ZIP file structure invalid"
        Assert.Contains(Invalid, Said(b, b.Post("extractzip.aspx", "zipname", "bad.zip", "newfoldername", RootName(root))))
        ' select=1 accepts the broken file as the target, so the add that follows reaches the
        ' archive and reports the error.
        b.Post("createnewzip.aspx?select=1", "zipname", "bad.zip")
        Assert.Contains(Invalid, Said(b, b.Post("addtozip.aspx", "id0", "1", "i0", "a.txt")))
        Assert.Contains(Invalid, b.GetPage("viewzipcontent.aspx?file=bad.zip"))
        Assert.Contains(Invalid, WebUtility.HtmlDecode(b.Post("extractcontent.aspx", "h1", "1")))
        ' None of the four actions changed the broken file.
        Assert.Equal("not an archive", File.ReadAllText(root & "/bad.zip"))
    End Sub
End Class
