' Drives the file list's actions through a logged-in Browser session against real folders, then
' checks both the returned page and the disk. Put seeds files, and Act posts a form and passes the
' reply through Shown, which requires landing back on list.aspx and HTML-decodes the page so
' messages can be matched as plain text. TwoRoots gives a user two roots, a and c. Copy and cut
' are posted while a is current, then Default.aspx?goto=1 switches to c before pasting, so the
' session's buffer must carry the items across roots.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>New file and folder, rename, delete, copy/cut/paste, edit and save, posted as the
''' file list posts them.</summary>
Public Class FileOperationTests

    ''' <summary>
    ''' Creates any missing parent folders first, so nested names such as "d/sub/x.txt" work in one
    ''' call, and returns the full path so callers can set attributes on it.
    ''' </summary>
    Private Shared Function Put(ByVal root As String, ByVal name As String, Optional ByVal text As String = "x") As String
        Dim p As String = Path.Combine(root, name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        File.WriteAllText(p, text)
        Return p
    End Function

    ''' <summary>The list an action returns to, showing the action's message once.</summary>
    Private Shared Function Shown(ByVal b As Browser, ByVal html As String) As String
        ' Fails the test when an action ends anywhere but the list, for example on the page that
        ' was posted.
        Assert.EndsWith("/list.aspx", b.LastUri.AbsolutePath)
        ' Decoding lets expected messages with quotes or ampersands be written literally.
        Return WebUtility.HtmlDecode(html)
    End Function

    ''' <summary>
    ''' Fields alternate name, value, name, value and are passed on unchanged.
    ''' </summary>
    Private Shared Function Act(ByVal b As Browser, ByVal page As String, ParamArray fields() As String) As String
        Return Shown(b, b.Post(page, fields))
    End Function

    ''' <summary>The list's paste link.</summary>
    Private Shared Function Paste(ByVal b As Browser) As String
        ' A GET, not a post: it pastes into whichever root and folder the session currently has
        ' open.
        Return Shown(b, b.GetPage("paste.aspx"))
    End Function

    ''' <summary>A logged-in user with two roots, a and c; "Default.aspx?goto=1" opens c.</summary>
    Private Shared Function TwoRoots(ByRef a As String, ByRef c As String, Optional ByVal quotaC As String = "NO", Optional ByVal modifyC As String = "YES") As Browser
        ' The unique name serves as the user name and as the prefix of both root folders.
        Dim name As String = NewName("fo")
        a = NewRoot(name & "A")
        c = NewRoot(name & "C")
        AddUser(name, "pw")
        AddFolder(name, a)
        ' Only root c takes the quota and modify arguments, with uploads off; root a gets
        ' AddFolder's defaults.
        AddFolder(name, c, quota:=quotaC, modify:=modifyC, upload:="NO")
        Dim b As New Browser
        b.LogIn(name, "pw")
        ' A log-in that does not reach main.aspx would make every later check meaningless, so it
        ' fails here.
        Assert.EndsWith("/main.aspx", b.LastUri.AbsolutePath)
        Return b
    End Function

    Private Shared Function TextArea(ByVal page As String) As String
        ' Skips the newline after the opening tag and lazily captures across lines up to the first
        ' closing tag; with no textarea, Groups(1).Value is "" rather than an error.
        Return WebUtility.HtmlDecode(Regex.Match(page, "<textarea[^>]*>\r?\n(.*?)</textarea>", RegexOptions.Singleline).Groups(1).Value)
    End Function

    <Fact>
    Public Sub CreateFileAndFolder()
        Dim root As String = Nothing
        ' The refused extensions are exe and bat.
        Dim b As Browser = NewUserBrowser(root, unuploaded:="exe;bat")
        Act(b, "createnewfile.aspx", "newfilename", "a.txt")
        Act(b, "createnewfolder.aspx", "newfoldername", "d")
        ' A new file is created empty.
        Assert.Equal(0, New FileInfo(root & "/a.txt").Length)
        Assert.True(Directory.Exists(root & "/d"))

        ' Names clash across kinds: file "d" is refused because folder d exists, and the message
        ' still says "File".
        Assert.Contains("File 'a.txt' already exists.", Act(b, "createnewfile.aspx", "newfilename", "a.txt"))
        Assert.Contains("File 'd' already exists.", Act(b, "createnewfile.aspx", "newfilename", "d"))
        Assert.Contains("Folder 'a.txt' already exists.", Act(b, "createnewfolder.aspx", "newfoldername", "a.txt"))
        ' The extension check ignores case: "run.EXE" is refused by the lower-case "exe" entry.
        Assert.Contains("This extension is not allowed here.", Act(b, "createnewfile.aspx", "newfilename", "run.EXE"))
        Assert.False(File.Exists(root & "/run.EXE"))
    End Sub

    <Fact>
    Public Sub RenameFileAndFolder()
        Dim root As String = Nothing
        ' setattrib "NO" is what makes the read-only rename at the end fail.
        Dim b As Browser = NewUserBrowser(root, setattrib:="NO", unuploaded:="exe")
        Put(root, "a.txt", "abc")
        Directory.CreateDirectory(root & "/d")
        Act(b, "rename.aspx", "targetname", "a.txt", "newname", "b.txt")
        Act(b, "rename.aspx", "targetname", "d", "newname", "e")
        Assert.Equal("abc", File.ReadAllText(root & "/b.txt"))
        Assert.False(File.Exists(root & "/a.txt"))
        Assert.True(Directory.Exists(root & "/e"))
        Assert.False(Directory.Exists(root & "/d"))

        ' Renaming onto an existing folder's name is refused, and the source file stays where it
        ' was.
        Assert.Contains("File or folder 'e' already exists.", Act(b, "rename.aspx", "targetname", "b.txt", "newname", "e"))
        Assert.True(File.Exists(root & "/b.txt"))
        Assert.Contains("This extension is not allowed here.", Act(b, "rename.aspx", "targetname", "b.txt", "newname", "b.exe"))
        Assert.Contains("File or folder 'gone' not found.", Act(b, "rename.aspx", "targetname", "gone", "newname", "x"))

        ' Put returns the path, so the new file is marked read-only in one line.
        File.SetAttributes(Put(root, "ro.txt"), FileAttributes.ReadOnly)
        Assert.Contains("Can't rename 'ro.txt': it is read-only.", Act(b, "rename.aspx", "targetname", "ro.txt", "newname", "rw.txt"))
        Assert.True(File.Exists(root & "/ro.txt"))
        Assert.False(File.Exists(root & "/rw.txt"))
    End Sub

    <Fact>
    Public Sub DeleteTickedItemsAndReadOnlyOnlyWithSetAttrib()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, setattrib:="NO")
        Put(root, "a.txt")
        Put(root, "d/sub/x.txt")
        Put(root, "keep.txt")
        File.SetAttributes(Put(root, "ro.txt"), FileAttributes.ReadOnly)
        ' Each item is a pair: idN is the tick ("1" ticked, "0" not) and iN the name. One post
        ' mixes a plain file, a missing name, a folder with nested content, an unticked file and a
        ' read-only file.
        Dim msg As String = Act(b, "delete.aspx", "id0", "1", "i0", "a.txt", "id1", "1", "i1", "gone.txt", "id2", "1", "i2", "d",
                                "id3", "0", "i3", "keep.txt", "id4", "1", "i4", "ro.txt")
        Assert.False(File.Exists(root & "/a.txt"))
        Assert.False(Directory.Exists(root & "/d"))
        Assert.True(File.Exists(root & "/keep.txt"))
        Assert.True(File.Exists(root & "/ro.txt"))
        ' The missing and read-only items are reported together, while the other ticked items are
        ' still deleted.
        Assert.Contains("File or folder 'gone.txt' not found.", msg)
        Assert.Contains("Can't delete 'ro.txt': it is read-only.", msg)

        ' A new user on the same root, this time allowed to set attributes.
        b = NewUserBrowser(root, setattrib:="YES")
        File.SetAttributes(Put(root, "ro.txt"), FileAttributes.ReadOnly)
        Put(root, "rod/x.txt")
        ' The folder itself becomes read-only while holding a file, so with setattrib "YES" both a
        ' read-only file and a read-only, non-empty folder must go.
        File.SetAttributes(root & "/rod", FileAttributes.ReadOnly Or FileAttributes.Directory)
        Act(b, "delete.aspx", "id0", "1", "i0", "ro.txt", "id1", "1", "i1", "rod")
        Assert.False(File.Exists(root & "/ro.txt"))
        Assert.False(Directory.Exists(root & "/rod"))
    End Sub

    <Fact>
    Public Sub CopyAndPasteFilesAndFoldersIntoAnotherFolder()
        Dim a As String = Nothing, c As String = Nothing
        Dim b As Browser = TwoRoots(a, c)
        Put(a, "a.txt", "one")
        Put(a, "d/x.txt", "two")
        Put(a, "d/sub/y.txt", "three")
        Put(a, "not.txt")
        ' Only a.txt and d are ticked; not.txt is sent unticked and must not reach c.
        b.Post("copy.aspx", "id0", "1", "i0", "a.txt", "id1", "0", "i1", "not.txt", "id2", "1", "i2", "d")
        ' Switches the session to root c; the buffer filled in a is kept.
        b.GetPage("Default.aspx?goto=1")
        Dim msg As String = Paste(b)
        Assert.DoesNotContain("not found", msg)
        Assert.DoesNotContain("already exists", msg)
        Assert.Equal("one", File.ReadAllText(c & "/a.txt"))
        Assert.Equal("three", File.ReadAllText(c & "/d/sub/y.txt"))
        ' A copy leaves the sources in a.
        Assert.Equal("two", File.ReadAllText(a & "/d/x.txt"))
        Assert.True(File.Exists(a & "/a.txt"))
        Assert.False(File.Exists(c & "/not.txt"))

        ' The buffer stays after a copy: pasting again meets the items already there, or gone.
        File.Delete(a & "/a.txt")
        ' Removing both the source and its pasted copy makes a second paste meet a missing source
        ' for a.txt and an existing target for d.
        File.Delete(c & "/a.txt")
        msg = Paste(b)
        Assert.Contains("File or folder 'a.txt' not found.", msg)
        Assert.Contains("File or folder 'd' already exists.", msg)
    End Sub

    <Fact>
    Public Sub CutAndPasteMovesTheItemsOnly()
        Dim a As String = Nothing, c As String = Nothing
        Dim b As Browser = TwoRoots(a, c)
        Put(a, "copied.txt")
        Put(a, "a.txt", "one")
        Put(a, "d/x.txt", "two")
        ' A copy earlier in the session leaves its item in the buffer; the cut replaces it.
        b.Post("copy.aspx", "id0", "1", "i0", "copied.txt")
        ' The missing name is reported at cut time, yet the two real items are still buffered.
        Assert.Contains("File or folder 'nope' not found.", Act(b, "cut.aspx", "id0", "1", "i0", "a.txt", "id1", "1", "i1", "d", "id2", "1", "i2", "nope"))
        b.GetPage("Default.aspx?goto=1")
        Paste(b)
        Assert.Equal("one", File.ReadAllText(c & "/a.txt"))
        Assert.Equal("two", File.ReadAllText(c & "/d/x.txt"))
        Assert.False(File.Exists(a & "/a.txt"))
        Assert.False(Directory.Exists(a & "/d"))
        ' copied.txt stays only in a, which shows the cut replaced the earlier copy rather than
        ' adding to it.
        Assert.True(File.Exists(a & "/copied.txt"))
        Assert.False(File.Exists(c & "/copied.txt"))
        ' Moving the items removes nothing above root a.
        Assert.True(Directory.Exists(Path.GetDirectoryName(a)))

        ' The buffer is emptied after a cut.
        File.Delete(c & "/a.txt")
        ' The buffer was emptied by the first paste, so this paste recreates nothing.
        Paste(b)
        Assert.False(File.Exists(c & "/a.txt"))
    End Sub

    <Fact>
    Public Sub PasteStopsAtTheQuota()
        Dim a As String = Nothing, c As String = Nothing
        ' Root c gets a quota of "100BY": the 200-byte file below is refused, while the 1-byte one
        ' fits.
        Dim b As Browser = TwoRoots(a, c, quotaC:="100BY")
        Put(a, "big.txt", New String("b"c, 200))
        Put(a, "small.txt", "s")
        b.Post("copy.aspx", "id0", "1", "i0", "big.txt", "id1", "1", "i1", "small.txt")
        b.GetPage("Default.aspx?goto=1")
        ' The paste goes on past the refused item, so small.txt still arrives.
        Assert.Contains("Can't paste 'big.txt': the quota would be passed.", Paste(b))
        Assert.False(File.Exists(c & "/big.txt"))
        Assert.True(File.Exists(c & "/small.txt"))

        ' A cut inside the root adds nothing to it.
        Put(c, "near.txt", New String("n"c, 90))
        Directory.CreateDirectory(c & "/SUB")
        ' c already holds small.txt (1 byte) plus near.txt (90 bytes), 91 bytes in all. Counting
        ' near.txt again would make 181 and trip the quota, but moving it within c leaves usage at
        ' 91.
        b.Post("cut.aspx", "id0", "1", "i0", "near.txt")
        ' The location is typed as "\<root folder name>\SUB".
        b.Post("goto.aspx", "fullpath", "\" & Path.GetFileName(c) & "\SUB")
        Assert.DoesNotContain("quota", Paste(b))
        Assert.True(File.Exists(c & "/SUB/near.txt"))
    End Sub

    <Fact>
    Public Sub EditAndSaveKeepTheFileEncoding()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        ' UTF-8 with a byte-order mark, and little-endian UTF-16 with a byte-order mark.
        For Each enc As Encoding In {New UTF8Encoding(True), New UnicodeEncoding(False, True)}
            ' WebName gives each encoding its own file name.
            Dim name As String = enc.WebName & ".htm"
            ' The file is the preamble followed by the encoded text.
            File.WriteAllBytes(root & "/" & name, enc.GetPreamble().Concat(enc.GetBytes("héllo wörld, long old text")).ToArray())
            Dim text As String = TextArea(b.GetPage("Editfile.aspx?file=" & name))
            ' The editor shows the byte-order mark as a leading U+FEFF character.
            Assert.Equal(ChrW(&HFEFF) & "héllo wörld, long old text", text)
            ' The first 6 characters are U+FEFF plus "héllo", so the saved text is "héllo
            ' <b>ü</b>" behind the mark.
            Dim page As String = b.Post("savefile.aspx", "file", name, "textfield", text.Substring(0, 6) & " <b>ü</b>")
            ' Unlike the list actions, saving returns to the editor.
            Assert.EndsWith("/Editfile.aspx", b.LastUri.AbsolutePath)
            Assert.Contains("Saved.", page)
            ' The file keeps its own encoding and holds the preamble exactly once, even though the
            ' posted text began with U+FEFF.
            Assert.Equal(enc.GetPreamble().Concat(enc.GetBytes("héllo <b>ü</b>")).ToArray(), File.ReadAllBytes(root & "/" & name))
        Next
        ' A new, empty file opens too; text without a byte-order mark is kept in code page 1251.
        Act(b, "createnewfile.aspx", "newfilename", "new.txt")
        ' An empty file opens with an empty textarea.
        Assert.Equal("", TextArea(b.GetPage("Editfile.aspx?file=new.txt")))
        b.Post("savefile.aspx", "file", "new.txt", "textfield", "hi Ж")
        ' Without a mark, the text is written in code page 1251, where Ж takes a single byte.
        Assert.Equal(Encoding.GetEncoding(1251).GetBytes("hi Ж"), File.ReadAllBytes(root & "/new.txt"))
        ' The raw page is checked, not Shown's decoded one, so the echoed name appears as
        ' "Q&amp;A".
        Assert.Contains("File 'Q&amp;A.txt' not found.", b.Post("savefile.aspx", "file", "Q&A.txt", "textfield", "x"))

        ' A new user on the same root with a 100BY quota.
        b = NewUserBrowser(root, quota:="100BY")
        Put(root, "q.txt", "small")
        b.GetPage("Editfile.aspx?file=q.txt")
        ' The save is refused, and the file keeps its old 5 bytes.
        Assert.Contains("Not saved: the quota would be passed.", b.Post("savefile.aspx", "file", "q.txt", "textfield", New String("q"c, 100)))
        Assert.Equal("small", File.ReadAllText(root & "/q.txt"))
    End Sub

    <Fact>
    Public Sub NothingIsChangedWithoutModifyRights()
        Dim a As String = Nothing, c As String = Nothing
        Dim b As Browser = TwoRoots(a, c, modifyC:="NO")
        Put(a, "a.txt")
        b.Post("copy.aspx", "id0", "1", "i0", "a.txt")
        b.GetPage("Default.aspx?goto=1")
        Put(c, "c.txt", "old")
        ' Records every path below c, recursively, to compare after all the posts.
        Dim before As String = String.Join("|", Directory.GetFileSystemEntries(c, "*", SearchOption.AllDirectories))
        ' Opens the editor first, so the savefile post follows the usual order.
        b.GetPage("Editfile.aspx?file=c.txt")
        ' Each entry is a page name followed by name|value pairs, split on "|". The list covers
        ' every action, including the paste of a.txt copied from a.
        For Each post As String In {"paste.aspx", "createnewfile.aspx|newfilename|n.txt", "createnewfolder.aspx|newfoldername|n",
                                    "rename.aspx|targetname|c.txt|newname|r.txt", "delete.aspx|id0|1|i0|c.txt", "copy.aspx|id0|1|i0|c.txt",
                                    "cut.aspx|id0|1|i0|c.txt", "savefile.aspx|file|c.txt|textfield|new"}
            Dim f() As String = post.Split("|"c)
            b.Post(f(0), f.Skip(1).ToArray())
            ' Each refused post stays on its own page instead of returning to the list.
            Assert.EndsWith("/" & f(0), b.LastUri.AbsolutePath)
        Next
        ' Nothing was added, removed or renamed below c.
        Assert.Equal(before, String.Join("|", Directory.GetFileSystemEntries(c, "*", SearchOption.AllDirectories)))
        Assert.Equal("old", File.ReadAllText(c & "/c.txt"))
        ' The source in a is untouched.
        Assert.True(File.Exists(a & "/a.txt"))
    End Sub
End Class
