' Tests start-up, log-in outcomes, group folders, the per-user session limit, log-off and the
' error page of the running site. Each test seeds its own uniquely named user and an empty
' upper-cased root straight into the site's XML files, then drives a cookie-keeping Browser, so
' tests share no accounts. A test that changes web.config puts the old value back in a Finally
' block, because the change applies to the whole running site and every later test.
Imports System.IO
Imports Xunit

''' <summary>Start, log-in and log-off of the started site.</summary>
Public Class LoginTests

    <Fact>
    Public Sub SiteStartsAndCreatesItsFoldersAndSeedFiles()
        Dim b As New Browser
        Assert.Contains("txtUsername", b.GetPage("Default.aspx"))
        Assert.True(Directory.Exists(RunDir & "/temp"))
        Assert.True(Directory.Exists(DataDir & "/LOGS"))
        For Each f As String In {"FoldersST.xml", "UsersSettings.xml", "UsersAndGroupsST.xml"}
            ' The file name is passed as the assertion message, so a failure names the missing
            ' seed file.
            Assert.True(File.Exists(DataDir & "/" & f), f)
        Next
    End Sub

    <Fact>
    Public Sub LogInWithRightAndWrongPasswordAndWithoutFolders()
        Dim name As String = NewName("login")
        Dim root As String = NewRoot(name)
        AddUser(name, "secret")
        Dim b As New Browser
        ' The password is right, but the user has no folder entry yet, so log-in is refused with a
        ' not-found message.
        Assert.Contains("not found in database", b.LogIn(name, "secret"))
        AddFolder(name, root)
        ' The same Browser first fails and then succeeds, so a failed attempt does not block a
        ' later one in the same cookie session.
        Assert.Contains("Logon Failed", b.LogIn(name, "wrong"))
        Dim main As String = b.LogIn(name, "secret")
        ' LastUri is the address after redirects, so this proves that log-in ended on main.aspx.
        Assert.EndsWith("/main.aspx", b.LastUri.AbsolutePath)
        Assert.Contains("src=""Up.aspx""", main)
        Assert.Contains("src=""list.aspx""", main)
        Assert.Contains("src=""WhitePage.aspx""", main)
    End Sub

    <Fact>
    Public Sub GroupFoldersAndTheAddressForms()
        Dim name As String = NewName("addr")
        Dim group As String = NewName("grp")
        Dim root As String = NewRoot(group)
        AddGroup(group, AddUser(name, "pw"))
        AddFolder(group, root, type:="Group")
        Dim b As New Browser
        Assert.Contains(root, b.GetPage("Default.aspx?ShowFolders=1&User=" & name))
        b.GetPage("Default.aspx?User=" & name & "&Password=pw")
        Assert.EndsWith("/main.aspx", b.LastUri.AbsolutePath)
        ' A path that starts with the folder's name opens its sub-folder.
        Directory.CreateDirectory(root & "/SUB")
        Dim fresh As New Browser
        ' A fresh Browser has no session cookie. The posted path starts with the folder's display
        ' name: AddFolder defaults that name to a backslash plus the last segment of the location.
        ' Log-in then opens SUB, and the list's location field shows it.
        fresh.Post("Default.aspx", "User", name, "Password", "pw", "path", "\" & Path.GetFileName(root) & "\SUB")
        Assert.Contains("value=""\" & Path.GetFileName(root) & "\SUB""", fresh.GetPage("list.aspx"))
    End Sub

    <Fact>
    Public Sub SecondSessionOfOneUserIsRefusedPastTheLimit()
        ' SetConfig writes only when the value differs and then waits for the site to pick it up,
        ' so the Finally block restores 0 for later tests.
        SetConfig("MAX_SESSIONS_COUNT_FOR_SINGLE_USERNAME", "1")
        Try
            Dim name As String = NewName("limit")
            AddUser(name, "pw")
            AddFolder(name, NewRoot(name))
            Dim first As New Browser
            first.LogIn(name, "pw")
            Assert.EndsWith("/main.aspx", first.LastUri.AbsolutePath)
            ' A second Browser has its own cookies, so this is a second session for the same name
            ' while the first is still open.
            Assert.Contains("already has 1 open sessions", New Browser().LogIn(name, "pw"))
        Finally
            SetConfig("MAX_SESSIONS_COUNT_FOR_SINGLE_USERNAME", "0")
        End Try
    End Sub

    <Fact>
    Public Sub LogOffAndEndTrialEndTheSession()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root)
        ' Requesting main.aspx again after log-off lands on logofflast.aspx too, which proves the
        ' session itself ended and not just the page.
        Assert.Contains("Your session has ended", b.GetPage("logoff.aspx"))
        Assert.EndsWith("/logofflast.aspx", b.LastUri.AbsolutePath)
        b.GetPage("main.aspx")
        Assert.EndsWith("/logofflast.aspx", b.LastUri.AbsolutePath)

        b = NewUserBrowser(root)
        b.GetPage("endtrial.aspx")
        b.GetPage("main.aspx")
        Assert.EndsWith("/logofflast.aspx", b.LastUri.AbsolutePath)
    End Sub

    <Fact>
    Public Sub UnhandledErrorShowsTheErrorPage()
        Dim b As New Browser
        ' A goto value that is not a number raises an unhandled error; the error page echoes the
        ' bad value.
        Dim page As String = b.GetPage("Default.aspx?goto=notanumber")
        Assert.EndsWith("/error.aspx", b.LastUri.AbsolutePath)
        Assert.Contains("notanumber", page)
    End Sub
End Class
