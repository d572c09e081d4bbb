' Checks the main window's pages by reading their HTML with regular expressions and comparing it
' with folders built on disk. Names and Location extract the listed entries and the location box,
' Write makes files of exact sizes, and Fetch downloads the way a browser does. The tests cover
' sorting, moving between folders, the tree script, switching roots, downloads (including paths
' that climb out of the root), find, item properties, saved settings, and the controls shown for
' given rights. Tests that change the shared configuration or language files put them back in
' Finally.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The main window: file list, navigation, tree, roots, download, find, item info, settings.</summary>
Public Class MainWindowTests

    ''' <summary>The entry names of a list page (its i0, i1, ... fields), in the order shown.</summary>
    Private Shared Function Names(ByVal page As String) As String()
        ' Captures the value of each hidden field named i followed by digits, keeps page order,
        ' and HTML-decodes it back to the real name.
        Return Regex.Matches(page, "name=""i\d+"" value=""([^""]*)""").Cast(Of Match).Select(Function(m) Net.WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    ''' <summary>The location field of a list page: the root's name and the current folder.</summary>
    Private Shared Function Location(ByVal page As String) As String
        ' Only the location box carries size="60", which sets it apart from the folder forms that
        ' also post fullpath.
        Return Net.WebUtility.HtmlDecode(Regex.Match(page, "name=""fullpath"" size=""60"" value=""([^""]*)""").Groups(1).Value)
    End Function

    Private Shared Sub Write(ByVal path As String, ByVal size As Integer)
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        ' Bytes cycle through i Mod 251, so contents are not constant and a wrong offset or
        ' truncation shows up in byte comparisons.
        File.WriteAllBytes(path, Enumerable.Range(0, size).Select(Function(i) CByte(i Mod 251)).ToArray())
    End Sub

    ''' <summary>A download as a browser asks for it (getfile.aspx reads the User-Agent).</summary>
    Private Shared Function Fetch(ByVal b As Browser, ByVal path As String) As Byte()
        ' The path is relative to the Browser's base address.
        Dim request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, path)
        request.Headers.Add("User-Agent", "Mozilla/5.0")
        ' Blocks on the body; Browser.LastResponse then holds the headers for the checks that
        ' follow.
        Return b.Send(request).Content.ReadAsByteArrayAsync().Result
    End Function

    <Fact>
    Public Sub ListsFoldersFirstSortedBothWaysWithTheShownColumns()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Directory.CreateDirectory(root & "/BDIR")
        Directory.CreateDirectory(root & "/ADIR")
        Write(root & "/b.txt", 10)
        Write(root & "/a.txt", 3000)
        Write(root & "/c.htm", 500)
        Dim page As String = b.GetPage("list.aspx")
        ' Folders come before files, and each group is sorted by name.
        Assert.Equal({"ADIR", "BDIR", "a.txt", "b.txt", "c.htm"}, Names(page))
        Assert.Contains("sort.aspx?sorttype=Size", page)
        Assert.Contains("sort.aspx?sorttype=Modified", page)
        Assert.DoesNotContain("sorttype=Created", page)
        ' 3000 bytes are about 2.93 KB, yet the list shows 2 KB, so the size is not rounded up.
        Assert.Contains(">2&nbsp;KB</td>", page)
        ' The three files get three kinds of link: a.txt a download, b.txt a view, and c.htm the
        ' editor.
        Assert.Contains("<img src=""images/txt.gif""", page)
        Assert.Contains("href=""getfile.aspx?file=a.txt""", page)
        Assert.Contains("href=""getfile.aspx?view=1&file=b.txt""", page)
        Assert.Contains("href=""Editfile.aspx?file=c.htm""", page)

        ' The first click on name keeps ascending order.
        Assert.Equal({"ADIR", "BDIR", "a.txt", "b.txt", "c.htm"}, Names(b.GetPage("sort.aspx?sorttype=name")))
        ' Clicking the same column again reverses it, and the folders are reversed too.
        Assert.Equal({"BDIR", "ADIR", "c.htm", "b.txt", "a.txt"}, Names(b.GetPage("sort.aspx?sorttype=name")))
        ' Size ascending puts b.txt (10) before c.htm (500) before a.txt (3000); folders keep name
        ' order.
        Assert.Equal({"ADIR", "BDIR", "b.txt", "c.htm", "a.txt"}, Names(b.GetPage("sort.aspx?sorttype=Size")))
        ' A second Size click reverses the files only; the first two entries are the folders.
        Assert.Equal({"a.txt", "c.htm", "b.txt"}, Names(b.GetPage("sort.aspx?sorttype=Size")).Skip(2).ToArray())
    End Sub

    <Fact>
    Public Sub MovesIntoAFolderUpAndToATypedPathAndShowsAWrongPathOnce()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Write(root & "/SUB/DEEP/deep.txt", 5)
        Write(root & "/SUB/inner.txt", 5)
        Dim page As String = b.GetPage("list.aspx")
        ' The location is "\<root folder name>\" with a trailing backslash.
        Dim rootName As String = Location(page)
        Assert.Equal("\" & Path.GetFileName(root) & "\", rootName)
        ' A folder entry is a form that posts the root-prefixed path of that folder.
        Assert.Contains("name=""fullpath"" value=""" & rootName & "SUB""", page)

        page = b.Post("goto.aspx", "fullpath", rootName & "SUB")
        Assert.Equal({"DEEP", "inner.txt"}, Names(page))
        Assert.Contains("name=""fullpath"" value=""" & rootName & "SUB\DEEP""", page)
        ' The properties link uses the path relative to the root, with the backslash URL-encoded
        ' as %5c.
        Assert.Contains("href=""onefileprop.aspx?fileorfolder=SUB%5cinner.txt""", page)

        page = b.Post("goto.aspx", "fullpath", rootName & "SUB\DEEP")
        Assert.Equal({"deep.txt"}, Names(page))
        ' The ".." entry posts the parent's path, ending in a backslash.
        Dim up As String = Regex.Match(page, "name=""fullpath"" value=""([^""]*)"">\.\.<").Groups(1).Value
        Assert.Equal(rootName & "SUB\", up)
        Assert.Equal({"DEEP", "inner.txt"}, Names(b.Post("goto.aspx", "fullpath", up)))

        ' A wrong path shows the message, and the list stays on the last good folder, SUB.
        page = b.Post("goto.aspx", "fullpath", rootName & "NOPE")
        Assert.Contains("Folder '" & rootName & "NOPE' not found.", page)
        Assert.Equal({"DEEP", "inner.txt"}, Names(page))
        ' The message is shown once: the next list load no longer has it.
        Assert.DoesNotContain("not found", b.GetPage("list.aspx"))
    End Sub

    ''' <summary>A new user with two roots (the second named \Second), logged in.</summary>
    Private Shared Function TwoRoots(ByRef root As String, ByRef other As String) As Browser
        Dim name As String = NewName("two")
        root = NewRoot(name)
        other = NewRoot(name & "B")
        AddUser(name, "pw")
        AddFolder(name, root)
        ' The second root is shown under the name "\Second".
        AddFolder(name, other, foldername:="\Second")
        Dim b As New Browser
        b.LogIn(name, "pw")
        Return b
    End Function

    <Fact>
    Public Sub TreeShowsTheOtherRootsAndFirstLevelFoldersAndFillsChildrenOnOpen()
        Dim root As String = Nothing, other As String = Nothing
        Dim b As Browser = TwoRoots(root, other)
        Directory.CreateDirectory(root & "/ONE/CHILD/GRANDCHILD")
        Directory.CreateDirectory(root & "/TWO")
        Dim page As String = b.GetPage("tree.aspx")
        ' The root that is not current is drawn with DrawRoot and its index, 1.
        Assert.Contains("DrawRoot('\\Second\\', 1);", page)
        ' The current root is the top node (parent -1); its path is empty and it has children.
        Assert.Contains("caption: '\\" & Path.GetFileName(root) & "\\',folderpath:'', haschild:true}),-1);", page)
        ' ONE holds CHILD, so it is marked as having children; the empty TWO is not.
        Assert.Contains("caption: 'ONE', haschild: true}),0);", page)
        Assert.Contains("caption: 'TWO', haschild: false}),0);", page)
        Assert.Contains("lastid=3;", page)

        ' Opening node 1 (ONE) fills it with CHILD, which is flagged true because GRANDCHILD lies
        ' below it.
        page = b.GetPage("UpdateTree.aspx?nodeid=1&folderpath=ONE")
        Assert.Contains("_searchNode(1)]", page)
        Assert.Contains("foldersarr=new Array('CHILD');", page)
        Assert.Contains("newfoldersarr=new Array('CHILD',true);", page)
        page = b.GetPage("UpdateTree.aspx?nodeid=2&folderpath=TWO")
        ' Opening the empty TWO clears the node's child mark instead of adding entries.
        Assert.Contains("node.alter({haschild: false});", page)
    End Sub

    <Fact>
    Public Sub SwitchesRootFromFoldersAndByGoto()
        Dim root As String = Nothing, other As String = Nothing
        Dim b As Browser = TwoRoots(root, other)
        Write(root & "/first.txt", 1)
        Write(other & "/second.txt", 1)
        Assert.Equal({"first.txt"}, Names(b.GetPage("list.aspx")))
        Dim folders As String = b.GetPage("Folders.aspx")
        ' Other roots are linked through Default.aspx?goto=N with target _top, so the whole window
        ' reloads.
        Assert.Contains("href=""Default.aspx?goto=1"" target=""_top"">\Second\<", folders)
        b.GetPage("Default.aspx?goto=1")
        ' Switching lands on main.aspx.
        Assert.EndsWith("/main.aspx", b.LastUri.AbsolutePath)
        Dim page As String = b.GetPage("list.aspx")
        Assert.Equal({"second.txt"}, Names(page))
        Assert.Equal("\Second\", Location(page))
        ' After the switch, the first root becomes the other root, at index 0.
        Assert.Contains("DrawRoot('\\" & Path.GetFileName(root) & "\\', 0);", b.GetPage("tree.aspx"))
    End Sub

    <Fact>
    Public Sub DownloadsAndViewsFilesButNothingOutsideTheRoot()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        Write(root & "/data.bin", 300000)
        Write(root & "/SUB/pic.png", 700)
        File.WriteAllText(root & "/note.txt", "plain text")
        ' A file beside the root, in its parent folder, that no download may return.
        File.WriteAllText(Path.GetDirectoryName(root) & "/outside.txt", "secret")

        Assert.Equal(File.ReadAllBytes(root & "/data.bin"), Fetch(b, "getfile.aspx?file=data.bin"))
        ' A plain download is sent as an attachment under the file's name.
        Assert.Equal("attachment; filename=""data.bin""", b.LastResponse.Content.Headers.ContentDisposition.ToString())

        ' view=1 sends a text file inline as text/plain, with no Content-Disposition.
        Assert.Equal("plain text", Text.Encoding.UTF8.GetString(Fetch(b, "getfile.aspx?view=1&file=note.txt")))
        Assert.Equal("text/plain", b.LastResponse.Content.Headers.ContentType.MediaType)
        Assert.Null(b.LastResponse.Content.Headers.ContentDisposition)

        Dim rootName As String = Location(b.GetPage("list.aspx"))
        ' fullpath takes the root-prefixed path with backslashes, URL-escaped, and reaches into
        ' subfolders.
        Assert.Equal(File.ReadAllBytes(root & "/SUB/pic.png"), Fetch(b, "getfile.aspx?view=1&fullpath=" & Uri.EscapeDataString(rootName & "SUB\pic.png")))
        Assert.Equal("image/png", b.LastResponse.Content.Headers.ContentType.MediaType)

        ' Climbing out with "../" in file, or "..\" in fullpath, gives an empty body, as a missing
        ' file does.
        Assert.Empty(Fetch(b, "getfile.aspx?file=" & Uri.EscapeDataString("../outside.txt")))
        Assert.Empty(Fetch(b, "getfile.aspx?fullpath=" & Uri.EscapeDataString(rootName & "..\outside.txt")))
        Assert.Empty(Fetch(b, "getfile.aspx?file=missing.txt"))
    End Sub

    <Fact>
    Public Sub DownloadsAndViewsNamesWithPlusAndPercentFromTheListAndAFindResult()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        File.WriteAllText(root & "/C++ notes.txt", "plus")
        File.WriteAllText(root & "/100%.txt", "percent")
        Dim list As String = b.GetPage("list.aspx")
        For Each name As String In {"C++ notes.txt", "100%.txt"}
            ' Takes the href exactly as the list wrote it, so the page's own escaping of + and %
            ' is what gets fetched.
            Dim download As String = Regex.Match(list, "<a href=""getfile\.aspx\?file=([^""]*)"">" & Regex.Escape(name) & "</a>").Groups(1).Value
            Assert.Equal(File.ReadAllBytes(root & "/" & name), Fetch(b, "getfile.aspx?file=" & download))
            ' The view link carries the same encoded name.
            Assert.Contains("href=""getfile.aspx?view=1&file=" & download & """", list)
            Assert.Equal(File.ReadAllBytes(root & "/" & name), Fetch(b, "getfile.aspx?view=1&file=" & download))
            ' A find result's link, as selberio.js's afs writes it from its two script strings.
            Dim hit As Match = Regex.Match(b.Post("findfile.aspx", "pattern", name), "afs\('(.*?)','(.*?)'\);")
            ' Joins folder and name and removes script-string escaping, so "\\" becomes "\" and
            ' "\'" becomes "'".
            Dim found As String = Regex.Replace(hit.Groups(1).Value & hit.Groups(2).Value, "\\(.)", "$1")
            Assert.Equal(File.ReadAllBytes(root & "/" & name), Fetch(b, "getfile.aspx?fullpath=" & Uri.EscapeDataString(found)))
        Next
    End Sub

    <Fact>
    Public Sub ViewLinksSendThePageAndPictureTypes()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        File.WriteAllText(root & "/page.htm", "<p>hi</p>")
        Write(root & "/pic.jpg", 300)
        Dim list As String = b.GetPage("list.aspx")
        ' The page is sent as text/html and the picture as image/jpeg.
        For Each view As String() In {({"page.htm", "text/html"}), ({"pic.jpg", "image/jpeg"})}
            Assert.Contains("href=""getfile.aspx?view=1&file=" & view(0) & """", list)
            Assert.Equal(File.ReadAllBytes(root & "/" & view(0)), Fetch(b, "getfile.aspx?view=1&file=" & view(0)))
            Assert.Equal(view(1), b.LastResponse.Content.Headers.ContentType.MediaType)
        Next
    End Sub

    <Fact>
    Public Sub FtpDownloadPageAnswersWithFtpModeOff()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        File.WriteAllText(root & "/a.txt", "a")
        ' With FTP mode off, the post succeeds and stays on ftpdownload.aspx.
        b.Post("ftpdownload.aspx", "id0", "1", "i0", "a.txt")
        Assert.True(b.LastResponse.IsSuccessStatusCode)
        ' Staying on the page shows the request was answered rather than redirected.
        Assert.EndsWith("/ftpdownload.aspx", b.LastUri.AbsolutePath)
    End Sub

    <Fact>
    Public Sub ListLinksTheDirectAddressWhenTheRootHasOne()
        ' Local paths under RunDir/FILES/ are mapped to /files/, and downloads are set to direct
        ' links.
        SetConfig("REPLACE_LOCAL_PATHS", RunDir & "/FILES/")
        SetConfig("WITH_VIRTUAL_PATHS", "/files/")
        SetConfig("DOWNLOAD_TYPE", "DIRECT")
        Try
            Dim root As String = Nothing
            Dim b As Browser = NewUserBrowser(root)
            File.WriteAllText(root & "/a.txt", "x")
            Write(root & "/SUB/b.txt", 1)
            Dim page As String = b.GetPage("list.aspx")
            ' A direct link is the virtual prefix plus the root folder name and the relative path,
            ' with forward slashes.
            Assert.Contains("href=""/files/" & Path.GetFileName(root) & "/a.txt""", page)
            page = b.Post("goto.aspx", "fullpath", Location(page) & "SUB")
            Assert.Contains("href=""/files/" & Path.GetFileName(root) & "/SUB/b.txt""", page)
        Finally
            ' Restores script downloads and clears the mapping, so later tests see the default
            ' links.
            SetConfig("DOWNLOAD_TYPE", "SCRIPT")
            SetConfig("REPLACE_LOCAL_PATHS", "")
            SetConfig("WITH_VIRTUAL_PATHS", "")
        End Try
    End Sub

    <Fact>
    Public Sub FindsFilesByPatternBelowTheRootIgnoringCase()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        File.WriteAllText(root & "/a.txt", "top")
        File.WriteAllText(root & "/readme.md", "md")
        Directory.CreateDirectory(root & "/SUB/DEEP")
        File.WriteAllText(root & "/SUB/DEEP/Inner.TXT", "deep")
        File.WriteAllText(root & "/SUB/ab.txt", "two letters")
        Dim page As String = b.Post("findfile.aspx", "pattern", "*.txt")
        ' Joins each hit's folder and name, undoes the doubled backslashes, and sorts, so the
        ' comparison does not depend on the order found.
        Dim hits As String() = Regex.Matches(page, "afs\('(.*?)','(.*?)'\);").Cast(Of Match).Select(Function(m) (m.Groups(1).Value & m.Groups(2).Value).Replace("\\", "\")).OrderBy(Function(s) s).ToArray()
        Dim rootName As String = "\" & Path.GetFileName(root) & "\"
        ' *.txt matches Inner.TXT regardless of case and searches subfolders; readme.md is not
        ' matched.
        Assert.Equal({rootName & "a.txt", rootName & "SUB\ab.txt", rootName & "SUB\DEEP\Inner.TXT"}, hits)
        Assert.Contains("3 file(s) found.", page)
        ' A hit's path works directly as a fullpath download.
        Assert.Equal("deep", Text.Encoding.UTF8.GetString(Fetch(b, "getfile.aspx?fullpath=" & Uri.EscapeDataString(hits(2)))))

        ' "?" stands for exactly one character: a.txt matches, while ab.txt and Inner.TXT do not.
        page = b.Post("findfile.aspx", "pattern", "?.TXT")
        Assert.Contains("afs('" & rootName.Replace("\", "\\") & "','a.txt');", page)
        Assert.Contains("1 file(s) found.", page)
    End Sub

    <Fact>
    Public Sub ShowsItemInfoAndSetsAndClearsReadOnlyAlsoInsideAFolder()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        File.WriteAllText(root & "/a.txt", "12345")
        Directory.CreateDirectory(root & "/SUB")
        File.WriteAllText(root & "/SUB/x.txt", "")
        Dim page As String = b.GetPage("onefileprop.aspx?fileorfolder=a.txt")
        Assert.Contains("<td>a.txt</td>", page)
        Assert.Contains("<td>Text document</td>", page)
        ' A 5-byte file shows as "5 b".
        Assert.Contains("<td>5&nbsp;b</td>", page)
        Assert.Contains("name=""readonly""", page)

        ' Each post carries already=1; sending readonly sets the flag, and leaving it out, as in
        ' the next post, clears it.
        b.Post("onefileprop.aspx", "fileorfolder", "a.txt", "already", "1", "readonly", "1")
        Assert.True(File.GetAttributes(root & "/a.txt").HasFlag(FileAttributes.ReadOnly))
        Assert.Contains("ReadOnly</td>", b.GetPage("onefileprop.aspx?fileorfolder=a.txt"))
        b.Post("onefileprop.aspx", "fileorfolder", "a.txt", "already", "1")
        Assert.False(File.GetAttributes(root & "/a.txt").HasFlag(FileAttributes.ReadOnly))

        ' Sub=1 applies the change to the folder's contents, so x.txt inside SUB changes too.
        b.Post("onefileprop.aspx", "fileorfolder", "SUB", "already", "1", "readonly", "1", "Sub", "1")
        Assert.True(File.GetAttributes(root & "/SUB/x.txt").HasFlag(FileAttributes.ReadOnly))
        b.Post("onefileprop.aspx", "fileorfolder", "SUB", "already", "1", "Sub", "1")
        Assert.False(File.GetAttributes(root & "/SUB/x.txt").HasFlag(FileAttributes.ReadOnly))

        Assert.Contains("File or folder 'nope' not found.", b.GetPage("onefileprop.aspx?fileorfolder=nope"))
        ' Asking for ".." does not show the root's parent folder.
        Assert.DoesNotContain("<td>FILES</td>", b.GetPage("onefileprop.aspx?fileorfolder=.."))
    End Sub

    <Fact>
    Public Sub ColumnsAndPropertyAccessesAreFoundByNameWithoutCase()
        ' IndexOf relies on Equals, which matches column names regardless of case.
        Dim columns As New ArrayList From {New SELBERIO.Main.ShowColumn("Size"), New SELBERIO.Main.ShowColumn("Notes")}
        Assert.Equal(1, columns.IndexOf(New SELBERIO.Main.ShowColumn("NOTES")))
        ' A ShowColumn also equals a plain string with a different case.
        Assert.True(New SELBERIO.Main.ShowColumn("Size").Equals("size"))
        Dim access As New ArrayList From {New SELBERIO.Main.PropertyAccess("Description"), New SELBERIO.Main.PropertyAccess("Notes")}
        Assert.Equal(1, access.IndexOf(New SELBERIO.Main.PropertyAccess("notes")))
    End Sub

    <Fact>
    Public Sub AttributesStayWithoutSetAttribRight()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, setattrib:="NO")
        File.WriteAllText(root & "/a.txt", "x")
        Assert.DoesNotContain("name=""readonly""", b.GetPage("onefileprop.aspx?fileorfolder=a.txt"))
        b.Post("onefileprop.aspx", "fileorfolder", "a.txt", "already", "1", "readonly", "1")
        Assert.False(File.GetAttributes(root & "/a.txt").HasFlag(FileAttributes.ReadOnly))
    End Sub

    <Fact>
    Public Sub SavesSettingsForTheNextLogIn()
        Dim language As String = RunDir & "/site/languages/Testish.xml"
        ' Copies the English file with the name label changed to "Nom", so the list shows whether
        ' the language was applied; Finally deletes it.
        File.WriteAllText(language, File.ReadAllText(RunDir & "/site/languages/English.xml").Replace("<NAME>Name</NAME>", "<NAME>Nom</NAME>"))
        Try
            Dim name As String = NewName("sets")
            Dim root As String = NewRoot(name)
            File.WriteAllText(root & "/a.txt", "x")
            AddUser(name, "pw")
            AddFolder(name, root)
            Dim b As New Browser
            b.LogIn(name, "pw")
            ' Before any settings are saved, the top frame is drawn 800 wide.
            Assert.Contains("drawupwin('&nbsp\;' , 800,0,'#EEEAD6', 1);", b.GetPage("Up.aspx"))
            ' The scroll-menu value is stored in the shared users' settings file as
            ' "SCROLLMENU|7".
            b.GetPage("execaction.aspx?action=scrollmenu&value=7")
            Dim page As String = b.GetPage("Themes.aspx")
            Assert.Contains("<option selected=""selected"" value=""standard"">Standard</option>", page)
            Assert.Contains("value=""Testish"">Testish</option>", page)
            ' Posts back the Themes form with the classic theme, the Testish language, columns cx1
            ' to cx3, used space, the Modified and Created columns with their widths, and a size
            ' width. Fields not sent (cx4, showtree, sizec) are switched off.
            page = b.PostBack("Themes.aspx", page, "lstTheme", "classic", "lstLanguage", "Testish", "btnsave", "Save",
                              "cx1", "1", "cx2", "1", "cx3", "1", "showused", "1", "DMc", "1", "DMw", "120", "DCc", "1", "DCw", "90", "DAw", "100", "sizew", "46")
            Assert.Contains("The settings are saved.", page)
            Assert.Contains("SCROLLMENU|7", File.ReadAllText(DataDir & "/UsersSettings.xml"))

            b = New Browser
            ' A fresh Browser shows that the settings persist across log-ins, not just within one
            ' session.
            Dim main As String = b.LogIn(name, "pw")
            ' With showtree off, the frameset gets rows "0,*,0" and no tree.
            Assert.Contains("rows=""0,*,0""", main)
            Assert.DoesNotContain("tree.aspx", main)
            Assert.Contains("drawupwin('&nbsp\;' , 520,0,'#EEEAD6', 1);", b.GetPage("Up.aspx"))
            page = b.GetPage("list.aspx")
            Assert.Contains("themes/classic/style.css", page)
            Assert.Contains(">Nom</a>", page)
            ' The Size column is hidden because sizec was not sent.
            Assert.DoesNotContain("sorttype=Size", page)
            ' The Modified column takes the posted DMw width of 120.
            Assert.Contains("<th width=""120"" align=""left""><a href=""sort.aspx?sorttype=Modified"">", page)
            Assert.Contains("sorttype=Created", page)
            ' With showused on, the one-byte a.txt gives "Used space: 1 b".
            Assert.Contains("Used space: 1&nbsp;b", page)
            Assert.DoesNotContain("action=""goto.aspx""", page)
            Assert.DoesNotContain("formaction=""delete.aspx""", page)
            Assert.Contains("1 item(s)", page)
            page = b.GetPage("Themes.aspx")
            ' The form shows the saved state: cx1 checked, and cx4, showtree and sizec unchecked.
            Assert.Contains("name=""cx1"" value=""1"" checked>", page)
            Assert.Contains("name=""cx4"" value=""1"">", page)
            Assert.Contains("name=""showtree"" value=""1"">", page)
            Assert.Contains("name=""sizec"" value=""1"">", page)
            Assert.Contains("<option selected=""selected"" value=""classic"">Classic</option>", page)
        Finally
            File.Delete(language)
        End Try
    End Sub

    <Fact>
    Public Sub ActionControlsFollowTheFolderRightsAndTheBuffer()
        Dim name As String = NewName("rights")
        Dim root As String = NewRoot(name)
        File.WriteAllText(root & "/a.txt", "x")
        File.WriteAllText(root & "/b.zip", "x")
        AddUser(name, "pw")
        ' The root's zip right is "NO"; extracting and viewing b.zip stay offered, but creating a
        ' zip does not.
        AddFolder(name, root, zip:="NO")
        Dim b As New Browser
        b.LogIn(name, "pw")
        Dim page As String = b.GetPage("list.aspx")
        Assert.Contains("formaction=""delete.aspx""", page)
        Assert.Contains("action=""rename.aspx""", page)
        Assert.Contains("action=""extractzip.aspx""", page)
        Assert.Contains("href=""viewzipcontent.aspx?file=b.zip""", page)
        ' No paste link is shown while the buffer is empty.
        Assert.DoesNotContain("createnewzip.aspx", page)
        Assert.DoesNotContain("paste.aspx", page)
        ' Sorting decides whether a.txt is entry 0 or 1, so only the entry that is a.txt gets
        ' ticked.
        Dim n As Integer = Array.IndexOf(Names(page), "a.txt")
        page = b.Post("copy.aspx", "id0", If(n = 0, "1", "0"), "i0", Names(page)(0), "id1", If(n = 1, "1", "0"), "i1", Names(page)(1))
        ' After the copy, the list offers a paste link.
        Assert.Contains("href=""paste.aspx""", page)

        name = NewName("readonly")
        root = NewRoot(name)
        AddUser(name, "pw")
        ' The second user's root has modify "NO".
        AddFolder(name, root, modify:="NO")
        b = New Browser
        b.LogIn(name, "pw")
        page = b.GetPage("list.aspx")
        ' Without modify rights, the only formaction left is the goto one, so it is removed before
        ' checking that none remain.
        Assert.DoesNotContain("formaction", page.Replace("formaction=""goto.aspx""", ""))
        Assert.DoesNotContain("rename.aspx", page)
        Assert.DoesNotContain("createnewfile.aspx", page)
    End Sub
End Class
