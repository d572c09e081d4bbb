' Drives the administration pages over HTTP with a Browser and then checks both the rendered HTML
' and the XML data files the pages write. Submit is the core helper: it replays a page's hidden
' fields, including its view state, together with the caller's pairs, so each post reaches ASP.NET
' as a real postback. Admin, Click, PageWith and Field build on Submit to log in, fire grid links
' and fill edited grid rows. Row and UserId read the data files straight from disk. Tests that
' change settings through SetConfig restore them in Finally, because every later test shares that
' configuration.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Xunit

''' <summary>Administration: admin log-in, users, groups and members, users' folders, logs, and
''' what the session's end saves.</summary>
Public Class AdminTests
    ''' <summary>
    ''' Spelled exactly as the admin pages write it after a failed log-in.
    ''' </summary>
    Private Const WrongPair As String = "Wrong name/password conbination!"
    ''' <summary>
    ''' The admin pages render this div only after a successful log-in, so its presence marks
    ''' success.
    ''' </summary>
    Private Const Shown As String = "<div id=""INPUT"">"

    ''' <summary>Posts a page's form back: its hidden fields (unless given again), then the pairs.</summary>
    Private Shared Function Submit(ByVal b As Browser, ByVal path As String, ByVal page As String, ParamArray fields() As String) As String
        ' Fields alternate name and value, so stepping by two collects only the names.
        Dim given As New HashSet(Of String)
        For i As Integer = 0 To fields.Length - 2 Step 2
            given.Add(fields(i))
        Next
        Dim all As New List(Of String)
        ' The pattern needs the attribute order name, id, value, as the pages render it. Values
        ' are HTML-decoded because view state is encoded inside the attribute.
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            ' A hidden field the caller also supplies is skipped, so it is posted once, with the
            ' caller's value.
            If Not given.Contains(m.Groups(1).Value) Then all.AddRange({m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(2).Value)})
        Next
        all.AddRange(fields)
        Return b.Post(path, all.ToArray())
    End Function

    ''' <summary>A new browser that logs in as administrator on the page; returns the page reached.</summary>
    Private Shared Function Admin(ByVal path As String, ByRef b As Browser, Optional ByVal password As String = "admin") As String
        ' Each call starts a new session. The ByRef parameter hands that session back for later
        ' requests.
        b = New Browser
        ' Posting the sendnamepass button runs the page's name and password check.
        Return Submit(b, path, b.GetPage(path), "inputadminname", "admin", "inputadminpass", password, "sendnamepass", "Log in")
    End Function

    ''' <summary>Clicks the link with this text in the first table row holding rowText.</summary>
    Private Shared Function Click(ByVal b As Browser, ByVal path As String, ByVal page As String, ByVal rowText As String, ByVal link As String, ParamArray fields() As String) As String
        ' Singleline lets a row span several lines, and the lazy .*? stops each match at its own
        ' row's end.
        For Each row As Match In Regex.Matches(page, "<tr>.*?</tr>", RegexOptions.Singleline)
            ' The pages render the link as __doPostBack('target','') with quotes encoded as &#39;.
            ' Group 1 is the control id, and links with a non-empty argument are not matched.
            Dim m As Match = Regex.Match(row.Value, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">" & Regex.Escape(link) & "</a>")
            ' An empty rowText matches every row, so the pager link is found wherever it sits.
            If row.Value.Contains(rowText) AndAlso m.Success Then
                ' Posting the link's id as __EVENTTARGET makes ASP.NET raise that control's event.
                ' Extra fields, such as edited text boxes, are posted with it.
                Return Submit(b, path, page, {"__EVENTTARGET", m.Groups(1).Value, "__EVENTARGUMENT", ""}.Concat(fields).ToArray())
            End If
        Next
        ' PageWith also ends here when the last page is reached without finding rowText.
        Throw New Xunit.Sdk.XunitException("No link " & link & " in a row with " & rowText)
    End Function

    ''' <summary>Pages the grid on (its "&gt;" link) until a row holds rowText.</summary>
    Private Shared Function PageWith(ByVal b As Browser, ByVal path As String, ByVal page As String, ByVal rowText As String) As String
        ' The loop has no count limit. It stops either when the text appears or when Click finds
        ' no more "&gt;" links and throws.
        While Not page.Contains(rowText)
            page = Click(b, path, page, "", "&gt;")
        End While
        Return page
    End Function

    ''' <summary>The posted name of a grid row's control (grid$ctl03$txtname).</summary>
    Private Shared Function Field(ByVal page As String, ByVal id As String) As String
        ' Grid controls post under names ending in "$" plus the control id. An empty string comes
        ' back when nothing matches.
        Return Regex.Match(page, "name=""([^""]*\$" & id & ")""").Groups(1).Value
    End Function

    Private Shared Function Row(ByVal file As String, ByVal xpath As String) As XmlNode
        Dim doc As New XmlDocument
        ' The file is loaded fresh on every call, so each check sees the page's latest write.
        doc.Load(DataDir & "/" & file)
        Return doc.SelectSingleNode(xpath)
    End Function

    Private Shared Function UserId(ByVal name As String) As String
        ' SelectSingleNode returns Nothing when no user matches, and reading InnerText then
        ' throws.
        Return Row("UsersAndGroupsST.xml", "//user[name='" & name & "']/id").InnerText
    End Function

    ''' <summary>
    ''' The new user has password "pw" and one folder at a fresh root, which comes back through
    ''' root.
    ''' </summary>
    Private Shared Function NewUser(ByVal prefix As String, ByRef root As String) As String
        Dim name As String = NewName(prefix)
        root = NewRoot(name)
        AddUser(name, "pw")
        AddFolder(name, root)
        Return name
    End Function

    <Fact>
    Public Sub AdminLogsInOnEachPageWithThePlainOrTheHashedPassword()
        ' viewmembers needs a group name, but any value is enough to test the log-in.
        Dim pages() As String = {"adminpanel.aspx", "usersaccounts.aspx", "groupsaccounts.aspx", "viewmembers.aspx?name=x", "usermanager.aspx", "logs.aspx"}
        Dim b As Browser = Nothing
        For Each p As String In pages
            ' A wrong password must show the error, not the panel, and not the hash notice either.
            Dim page As String = Admin(p, b, "wrong")
            Assert.Contains(WrongPair, page)
            Assert.DoesNotContain(Shown, page)
            Assert.DoesNotContain("You are using", page)
            ' An upper-cased name still passes, because both sides are compared upper-cased.
            ' Reusing the page keeps its view state.
            Assert.Contains(Shown, Submit(b, p, page, "inputadminname", "ADMIN", "inputadminpass", "admin", "sendnamepass", "Log in"))
            ' The log-in is kept in the session, so a different admin page opens straight into its
            ' panel.
            Assert.Contains(Shown, b.GetPage("logs.aspx"))
        Next
        ' The SHA1 digest comes out as upper-case hex. Storing it lower-cased shows that the
        ' password comparison ignores case.
        Dim hash As String = BitConverter.ToString(System.Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.UTF8.GetBytes("s3cret"))).Replace("-", "")
        SetConfig("ADMIN_PASSWORD_FORMAT", "SHA1")
        SetConfig("ADMIN_PASSWORD", hash.ToLower)
        Try
            For Each p As String In pages
                Assert.Contains(Shown, Admin(p, b, "s3cret"))
                ' Typing the stored hash itself fails, because the page hashes whatever is typed.
                Assert.Contains(WrongPair, Admin(p, b, hash))
            Next
            Assert.Contains("You are using SHA1", Admin("adminpanel.aspx", b, "admin"))
        Finally
            SetConfig("ADMIN_PASSWORD", "admin")
            SetConfig("ADMIN_PASSWORD_FORMAT", "")
        End Try
    End Sub

    <Fact>
    Public Sub UsersAreAddedEditedDeletedSortedAndPaged()
        Const U As String = "usersaccounts.aspx"
        ' Eleven extra users are more than one grid page, which the sort checks need.
        For i As Integer = 1 To 11
            AddUser(NewName("pg"), "pw")
        Next
        Dim b As Browser = Nothing
        Dim page As String = Admin(U, b)
        Assert.Contains("Empty name!", Submit(b, U, page, "inputname", "", "inputpassword", "x", "addnewuserbutton", "Add user"))
        ' The later sort check expects this name in the first row.
        Dim name As String = NewName("0a")
        page = Submit(b, U, page, "inputname", name, "inputpassword", "pw1", "addnewuserbutton", "Add user")
        Assert.Contains("User '" & name & "' was added success!", page)
        ' An upper-cased copy of an existing name is refused, so duplicate names are compared
        ' without case.
        Assert.Contains("already exist", Submit(b, U, page, "inputname", name.ToUpper, "inputpassword", "x", "addnewuserbutton", "Add user"))
        Assert.DoesNotContain(">" & name & "<", page)

        ' Clicking the Name header sorts the grid by name.
        page = Click(b, U, page, "", "Name")
        ' Each grid row starts with an id cell followed by the name cell.
        Dim names As List(Of String) = Regex.Matches(page, "<tr>\s*<td>\d+</td><td>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(10, names.Count)
        Assert.Equal(name, names(0))
        ' The order must match a case-insensitive sort.
        Assert.Equal(names.OrderBy(Function(n) n, StringComparer.InvariantCultureIgnoreCase), names)
        Dim second As String = Click(b, U, page, "", "&gt;")
        Dim more As String = Regex.Match(second, "<tr>\s*<td>\d+</td><td>([^<]*)</td>").Groups(1).Value
        ' The first name on page two sorts after the last name on page one, which shows the sort
        ' holds across pages.
        Assert.True(String.Compare(more, names(9), True) > 0, more)

        ' The renamed user needs a folder set up in advance, or the log-in below could not reach
        ' main.aspx.
        AddFolder(name & "e", NewRoot(name & "e"))
        page = Click(b, U, page, ">" & name & "<", "Edit")
        ' The row in edit mode is found through its text box value, and Field supplies that row's
        ' posted control names.
        page = Click(b, U, page, "value=""" & name & """", "Update", Field(page, "txtname"), name & "e", Field(page, "txtpassword"), "pw2")
        Assert.Contains(">" & name & "e<", page)
        Dim user As New Browser
        user.LogIn(name & "e", "pw2")
        Assert.EndsWith("/main.aspx", user.LastUri.AbsolutePath)
        Dim other As String = NewName("0b")
        AddUser(other, "pw")
        page = Click(b, U, b.GetPage(U), ">" & name & "e<", "Edit")
        ' Renaming onto another user's name, even in another case, is refused.
        Assert.Contains("already exist", Click(b, U, page, "value=""" & name & "e""", "Update", Field(page, "txtname"), other.ToUpper, Field(page, "txtpassword"), "pw3"))

        Dim id As String = UserId(name & "e")
        Dim group As String = NewName("g")
        ' The group holds both users, so deleting one must leave only the other's "|id|".
        AddGroup(group, UserId(other), id)
        page = Click(b, U, b.GetPage(U), ">" & name & "e<", "Delete")
        Assert.DoesNotContain(">" & name & "e<", page)
        Assert.Null(Row("UsersAndGroupsST.xml", "//user[id='" & id & "']"))
        ' Deleting a user also strips its id from every group member string.
        Assert.Equal("|" & UserId(other) & "|", Row("UsersAndGroupsST.xml", "//group[name='" & group & "']/users").InnerText)
    End Sub

    <Fact>
    Public Sub GroupsAreAddedRenamedDeletedAndTakeAndLoseMembers()
        Const G As String = "groupsaccounts.aspx"
        Dim root As String = Nothing
        Dim member As String = NewUser("mem", root)
        Dim group As String = NewName("grp")
        Dim b As Browser = Nothing
        Dim page As String = Admin(G, b)
        Assert.Contains("Empty name!", Submit(b, G, page, "inputname", "", "addnewgroupbutton", "Add group"))
        page = Submit(b, G, page, "inputname", group, "addnewgroupbutton", "Add group")
        Assert.Contains("Group '" & group & "' was added success!", page)
        Assert.Contains("already exist", Submit(b, G, page, "inputname", group.ToUpper, "addnewgroupbutton", "Add group"))

        page = Click(b, G, page, ">" & group & "<", "Rename")
        page = Click(b, G, page, "value=""" & group & """", "Update", Field(page, "txtname"), group & "r")
        Assert.Contains(">" & group & "r<", page)
        Assert.DoesNotContain(">" & group & "<", page)
        Dim groupRoot As String = NewRoot(group & "r")
        ' A folder of type Group becomes visible to every member of that group.
        AddFolder(group & "r", groupRoot, type:="Group")

        ' The tempered ((?!</tr>).)* keeps the match inside a single row, so the button found
        ' belongs to this group.
        Dim groupRow As String = Regex.Match(page, "<tr>((?!</tr>).)*>" & group & "r<.*?</tr>", RegexOptions.Singleline).Value
        ' butselect is a submit button, so posting its name and caption fires it without an event
        ' target.
        page = Submit(b, G, page, Regex.Match(groupRow, "name=""([^""]*\$butselect)""").Groups(1).Value, "Members")
        Dim V As String = "viewmembers.aspx?name=" & group & "r"
        ' The Members button lands on viewmembers with the group's name in the query string.
        Assert.Equal("/" & V, b.LastUri.PathAndQuery)
        Assert.Contains("Add members to '" & group & "r' group", page)
        ' ShowList fills the dropdown with user ids as values, so the id selects the member.
        page = Submit(b, V, page, "userslst", UserId(member), "addnewuserbutton", "Add to group")
        Assert.Contains("User '" & member & "' was added to group success!", page)
        Assert.Contains("<td>" & member & "</td>", page)
        ' Membership brings the group's folder into the user's folder list.
        Assert.Contains(groupRoot, New Browser().GetPage("Default.aspx?ShowFolders=1&User=" & member))

        ' A fresh browser has no admin session. AdminLoggedOn stops the handler, so the stored
        ' member string must not change.
        Click(New Browser, V, page, "<td>" & member & "</td>", "Remove")
        Assert.Contains("|" & UserId(member) & "|", Row("UsersAndGroupsST.xml", "//group[name='" & group & "r']/users").InnerText)
        page = Click(b, V, page, "<td>" & member & "</td>", "Remove")
        Assert.Contains("User '" & member & "' was removed success!", page)
        ' Once the user is removed, the group folder disappears from that user's folders.
        Assert.DoesNotContain(groupRoot, New Browser().GetPage("Default.aspx?ShowFolders=1&User=" & member))

        Click(b, G, b.GetPage(G), ">" & group & "r<", "Delete")
        Assert.Null(Row("UsersAndGroupsST.xml", "//group[name='" & group & "r']"))
        ' With the group gone, ShowList finds no member string, so the user is offered in the
        ' dropdown again.
        Assert.Contains(">" & member & "</option>", b.GetPage(V))
    End Sub

    <Fact>
    Public Sub AUsersFoldersAreSetOneByOneAndTheUserGetsExactlyThem()
        Const M As String = "usermanager.aspx"
        Dim name As String = NewName("fold")
        AddUser(name, "pw")
        Dim root1 As String = NewRoot(name & "a"), root2 As String = NewRoot(name & "b")
        Dim b As Browser = Nothing
        Admin(M, b)
        Dim page As String = b.GetPage(M)
        Assert.Contains("Empty User name!", Submit(b, M, page, "addnewuserbutton", "Save"))
        Assert.Contains("You must add at least one folder!", Submit(b, M, page, "NameList", name, "addnewuserbutton", "Save"))
        Assert.Contains("Fields 'Folder location' and 'Folder name' are required!", Submit(b, M, page, "inputfolderName", "\A", "Button3", "Add"))

        ' Before the folders are saved, the property is shown as "Notes:READ+*".
        page = Submit(b, M, page, "lstProperties", "Notes", "chkPropertyCanRead", "on", "btnAddProperty", "Add")
        Assert.Contains("Notes:READ+*", page)
        ' Setting __EVENTTARGET to the quota dropdown stands in for its auto-postback, which
        ' brings up the quota number field.
        page = Submit(b, M, page, "__EVENTTARGET", "inputQuota", "inputQuota", "MB")
        Dim folder1() As String = {"NameList", name, "inputQuota", "MB", "inputLocation", root1, "inputfolderName", "\A", "inputDescription", "Bob's", "Button3", "Add"}
        ' The quota number is checked first for being numeric and then for being an integer.
        Assert.Contains("must be numeric value!", Submit(b, M, page, folder1.Concat({"inputQuotaInteger", "x"}).ToArray()))
        Assert.Contains("must be integer value!", Submit(b, M, page, folder1.Concat({"inputQuotaInteger", "1.5"}).ToArray()))
        page = Submit(b, M, page, folder1.Concat({"inputQuotaInteger", "5"}).ToArray())
        Assert.Contains("Folder #1", page)
        page = Submit(b, M, page, "__EVENTTARGET", "inputQuota", "inputQuota", "NO")
        page = Submit(b, M, page, "__EVENTTARGET", "inputMaxfilesize", "inputMaxfilesize", "KB")
        ' The second folder has no quota, a 100 KB size limit, no modify or upload rights, and
        ' blocks "exe" files.
        page = Submit(b, M, page, "inputQuota", "NO", "inputMaxfilesize", "KB", "inputLocation", root2, "inputfolderName", "\B", "inputDescription", "second", "inputModify", "NO",
                      "inputUpload", "NO", "inputMaxfilesizeInteger", "100", "inputUnuploaded", "exe", "Button3", "Add")
        Assert.Contains("Folder #2", page)
        page = Submit(b, M, page, "NameList", name, "addnewuserbutton", "Save")
        Assert.Contains("Folders for User """ & name & """ was added success!", page)

        ' Each column joins the folders' values with pipes in the order they were added. For
        ' example, quotas 5 MB and NO become "5MB|NO".
        Dim saved As XmlNode = Row("FoldersST.xml", "//user[name='" & name & "']")
        Assert.Equal("User", saved("type").InnerText)
        Assert.Equal(root1 & "|" & root2, saved("folderlocation").InnerText)
        Assert.Equal("\A|\B", saved("foldername").InnerText)
        Assert.Equal("Bob's|second", saved("description").InnerText)
        Assert.Equal("5MB|NO", saved("quota").InnerText)
        Assert.Equal("YES|NO", saved("modify").InnerText)
        Assert.Equal("YES|NO", saved("upload").InnerText)
        Assert.Equal("NO|100KB", saved("maxfilesize").InnerText)
        ' The first folder blocks nothing, so its empty entry comes before the pipe.
        Assert.Equal("|exe", saved("unuploaded").InnerText)
        Assert.Equal("Notes:READ+|", saved("properties").InnerText)

        ' Adding the same location and name a second time makes Save refuse the set.
        Dim again As String = Submit(b, M, page, "inputLocation", root1, "inputfolderName", "\A", "Button3", "Add")
        Assert.Contains("already seted", Submit(b, M, again, "NameList", name, "addnewuserbutton", "Save"))

        ' Default.aspx lists each location followed by a backslash and <BR>.
        Assert.Contains("<span id=""lbl1"">" & root1 & "\<BR>" & root2 & "\<BR></span>", New Browser().GetPage("Default.aspx?ShowFolders=1&User=" & name))
        Dim user As New Browser
        user.LogIn(name, "pw")
        Assert.EndsWith("/main.aspx", user.LastUri.AbsolutePath)
        ' The first folder allows changes, so the create-folder form appears. goto=1 switches to
        ' the second folder, which does not.
        Assert.Contains("action=""createnewfolder.aspx""", user.GetPage("list.aspx"))
        user.GetPage("Default.aspx?goto=1")
        Assert.DoesNotContain("action=""createnewfolder.aspx""", user.GetPage("list.aspx"))

        Dim cell As String = "<td>" & name & "</td>"
        page = Click(b, M, PageWith(b, M, b.GetPage(M), cell), cell, "Edit")
        ' Edited columns are posted as pipe-joined strings, and the apostrophe must survive the
        ' save.
        page = Click(b, M, page, cell, "Update", Field(page, "txtdescription"), "o'ne|two", Field(page, "txtquota"), "1MB|NO")
        saved = Row("FoldersST.xml", "//user[name='" & name & "']")
        Assert.Equal("o'ne|two", saved("description").InnerText)
        Assert.Equal("1MB|NO", saved("quota").InnerText)
        ' Columns not posted keep their stored values.
        Assert.Equal("YES|NO", saved("modify").InnerText)
        Click(b, M, page, cell, "Delete")
        Assert.Null(Row("FoldersST.xml", "//user[name='" & name & "']"))
        Assert.Contains("Folders not found", New Browser().GetPage("Default.aspx?ShowFolders=1&User=" & name))
    End Sub

    <Fact>
    Public Sub LogsShowTheDaysLogInOpenDownloadAndLogOff()
        Dim root As String = Nothing
        Dim name As String = NewUser("log", root)
        File.WriteAllText(root & "/report.txt", "logged")
        Dim user As New Browser
        user.LogIn(name, "pw")
        Dim request As New Http.HttpRequestMessage(Http.HttpMethod.Get, "getfile.aspx?file=report.txt")
        request.Headers.Add("User-Agent", "Mozilla/5.0")
        Assert.Equal("logged", user.Send(request).Content.ReadAsStringAsync().Result)
        user.GetPage("logoff.aspx")

        Dim b As Browser = Nothing
        Dim page As String = Admin("logs.aspx", b)
        ' The ASP.NET Calendar posts a day as its count of days from a fixed base date, and this
        ' subtraction reproduces that count.
        Dim today As String = Submit(b, "logs.aspx", page, "__EVENTTARGET", "cal", "__EVENTARGUMENT", CStr((Date.Today - #1/1/2000#).Days))
        Assert.Contains("Logs from ", today)
        Dim actions As List(Of String) = Regex.Matches(today, "<td>[^<]*</td><td>" & name & "</td><td>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        ' Exactly these four actions, in this order, are logged for the user today.
        Assert.Equal({"LOGIN", "OPEN", "DOWNLOAD", "LOG OFF"}, actions)
        ' Clicking the "action" header sorts the log rows by action.
        Dim sorted As String = Click(b, "logs.aspx", today, "", "action")
        Dim all As List(Of String) = Regex.Matches(sorted, "<tr>\s*<td>[^<]*</td><td>[^<]*</td><td>([^<]*)</td>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        ' The first index of each action must follow alphabetical order.
        Dim firsts As List(Of Integer) = {"DOWNLOAD", "LOGIN", "OPEN"}.Select(Function(a) all.IndexOf(a)).ToList()
        Assert.Equal(firsts.OrderBy(Function(i) i), firsts)
        ' LOGIN rows must be contiguous: their count equals the span from the first LOGIN to the
        ' last.
        Assert.Equal(all.LastIndexOf("LOGIN") - firsts(1) + 1, all.Where(Function(a) a = "LOGIN").Count())

        ' Picks any day link in the calendar other than today.
        Dim other As Integer = Regex.Matches(today, "__doPostBack\('cal','(\d+)'\)").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).First(Function(d) d <> (Date.Today - #1/1/2000#).Days)
        page = Submit(b, "logs.aspx", today, "__EVENTTARGET", "cal", "__EVENTARGUMENT", CStr(other))
        ' A day with no log file shows the not-exists message and no rows.
        Assert.Contains("Logs for selected date " & #1/1/2000#.AddDays(other).ToShortDateString & " are not exists!", page)
        Assert.DoesNotContain(">" & name & "<", page)
    End Sub

    <Fact>
    Public Sub ATimedOutSessionIsLoggedOffAndItsSettingsSaved()
        Dim config As String = RunDir & "/site/web.config"
        Dim original As String = File.ReadAllText(config)
        ' The session timeout drops to one minute. The pause gives the site time to pick up the
        ' changed web.config.
        File.WriteAllText(config, original.Replace("timeout=""20""", "timeout=""1"""))
        Threading.Thread.Sleep(3000)
        Try
            Dim root As String = Nothing
            Dim name As String = NewUser("out", root)
            Dim user As New Browser
            user.LogIn(name, "pw")
            Submit(user, "Themes.aspx", user.GetPage("Themes.aspx"), "cx2", "1", "btnsave", "Save")
            ' The log file name uses month, day and year without zero padding.
            Dim log As String = DataDir & "/LOGS/HCLog" & Date.Now.Month & "_" & Date.Now.Day & "_" & Date.Now.Year & ".xml"
            Dim ended As New Regex("<user>" & name & "</user>\s*<action>LOG OFF</action>")
            ' The session end fires only after the timeout runs out, so the log is polled for up
            ' to 150 seconds.
            Dim deadline As Date = Date.Now.AddSeconds(150)
            While Date.Now < deadline AndAlso Not (File.Exists(log) AndAlso ended.IsMatch(File.ReadAllText(log)))
                Threading.Thread.Sleep(2000)
            End While
            Assert.Matches(ended, File.ReadAllText(log))
            ' The hidden tool bar saved at session end takes effect at the next log-in.
            Assert.Contains("rows=""0,*,0""", New Browser().LogIn(name, "pw"))
        Finally
            ' The timeout is restored, with another pause, for the tests that follow.
            File.WriteAllText(config, original)
            Threading.Thread.Sleep(3000)
        End Try
    End Sub

    ''' <summary>Hides the tool bar on Themes.aspx and logs off; main.aspx shows the bar's height.</summary>
    Private Shared Sub HideToolbarAndLogOff(ByVal user As Browser)
        Submit(user, "Themes.aspx", user.GetPage("Themes.aspx"), "cx2", "1", "btnsave", "Save")
        user.GetPage("logoff.aspx")
    End Sub

    <Fact>
    Public Sub SettingsSavedAtSessionEndAreReadAtTheNextLogInByNameOrByAddress()
        Dim root As String = Nothing
        ' The apostrophe checks that saving and reading settings work with such a name.
        Dim name As String = NewUser("o'set", root)
        Dim user As New Browser
        ' rows="60,*,0" shows the tool bar at its normal height, and 0 means it is hidden.
        Assert.Contains("rows=""60,*,0""", user.LogIn(name, "pw"))
        HideToolbarAndLogOff(user)
        Assert.Contains("rows=""0,*,0""", New Browser().LogIn(name, "pw"))
        ' Another user still sees the tool bar, because settings are kept by name.
        Assert.Contains("rows=""60,*,0""", New Browser().LogIn(NewUser("set", root), "pw"))

        ' Kept by address, the settings are shared by every user logging in from the same client.
        SetConfig("SAVE_SETTINGS_BY", "IP")
        Try
            user = New Browser
            Assert.Contains("rows=""60,*,0""", user.LogIn(NewUser("ip", root), "pw"))
            HideToolbarAndLogOff(user)
            Assert.Contains("rows=""0,*,0""", New Browser().LogIn(NewUser("ip", root), "pw"))
        Finally
            SetConfig("SAVE_SETTINGS_BY", "name")
        End Try
    End Sub

    <Fact>
    Public Sub ActiveDirectoryPagesAreJoinedAndReachTheirOwnMessages()
        Dim b As Browser = Nothing
        Assert.Contains("This page is only for Active Directory version!!!", New Browser().GetPage("groupsinfo.aspx"))
        Assert.Contains("<tr id=""usersandgroupscell"">", Admin("adminpanel.aspx", b))
        ' The standard-only pages must answer with the notice alone. viewmembers ensures this
        ' through Response.Clear and Response.End when ISADVERSION is set.
        SetConfig("VERSION_TYPE", "ADVANCED")
        Try
            For Each p As String In {"usersaccounts.aspx", "groupsaccounts.aspx", "viewmembers.aspx?name=x"}
                Assert.Equal("This page is only for Standard version (Not Active Directory version)!!!", New Browser().GetPage(p))
            Next
            Assert.DoesNotContain("usersandgroupscell", Admin("adminpanel.aspx", b))
            Admin("usermanager.aspx", b)
            Dim page As String = b.GetPage("usermanager.aspx")
            Assert.Contains("Folder locations", page)
            Assert.DoesNotContain("Quotas", page)
            Assert.DoesNotContain("TablerowQuota", page)
            ' Looking up domain users is expected to fail here, and the page reports the error.
            Assert.Contains("Cant' get users of the domain. Error: ", Admin("groupsinfo.aspx", b))
            ' With this lookup type, the failure comes from creating a COM object.
            SetConfig("GET_AD_INFO_TYPE", "GARMETIX_COM")
            page = Admin("groupsinfo.aspx", b)
            Assert.Contains("Cant' get users of the domain. Error: Can't create ", page)
            Assert.Contains("COM object. Error: ", page)
        Finally
            ' Both settings go back to their defaults for the tests that follow.
            SetConfig("GET_AD_INFO_TYPE", "ADSI")
            SetConfig("VERSION_TYPE", "STANDARD")
        End Try
    End Sub
End Class
