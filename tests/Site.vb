Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A browser on the started site (SELBERIO_URL): keeps its cookies, follows redirects, and posts
''' forms with the hidden fields of the page they come from.
''' </summary>
Public Class Browser
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SELBERIO_URL"), "http://127.0.0.1:8091/")
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly Client As HttpClient
    Public LastUri As Uri
    Public LastResponse As HttpResponseMessage

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies}) With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromMinutes(5)}
        Client.DefaultRequestHeaders.Add("Accept", "text/html,application/xhtml+xml,text/plain,image/png,*/*")
    End Sub

    Public Function Send(ByVal request As HttpRequestMessage) As HttpResponseMessage
        LastResponse = Client.SendAsync(request).Result
        LastUri = LastResponse.RequestMessage.RequestUri
        Return LastResponse
    End Function

    Public Function GetPage(ByVal path As String) As String
        Return Send(New HttpRequestMessage(HttpMethod.Get, path)).Content.ReadAsStringAsync().Result
    End Function

    Public Function GetBytes(ByVal path As String) As Byte()
        Return Send(New HttpRequestMessage(HttpMethod.Get, path)).Content.ReadAsByteArrayAsync().Result
    End Function

    ''' <summary>Posts name/value pairs as a form.</summary>
    Public Function Post(ByVal path As String, ParamArray fields() As String) As String
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To fields.Length - 2 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Dim request As New HttpRequestMessage(HttpMethod.Post, path) With {.Content = New FormUrlEncodedContent(pairs)}
        Return Send(request).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Posts a page's form back: its hidden fields, then the given pairs.</summary>
    Public Function PostBack(ByVal path As String, ByVal page As String, ParamArray fields() As String) As String
        Dim all As New List(Of String)
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            all.Add(m.Groups(1).Value)
            all.Add(WebUtility.HtmlDecode(m.Groups(2).Value))
        Next
        all.AddRange(fields)
        Return Post(path, all.ToArray())
    End Function

    ''' <summary>Logs in through the form of Default.aspx; returns the page reached.</summary>
    Public Function LogIn(ByVal name As String, ByVal password As String) As String
        Return PostBack("Default.aspx", GetPage("Default.aspx"), "txtUsername", name, "txtPassword", password, "topButton.x", "1", "topButton.y", "1")
    End Function
End Class

''' <summary>
''' The started copy's data (SELBERIO_RUN): users, groups and folders written into its XML files
''' as the administrator pages write them, and root folders for the users.
''' </summary>
Public Module Seed
    Public ReadOnly RunDir As String = If(Environment.GetEnvironmentVariable("SELBERIO_RUN"), "/SELBERIO-TEST-8091")
    Public ReadOnly DataDir As String = RunDir & "/data"
    Private Counter As Integer = 0

    ''' <summary>A new, empty folder for a user's root. Log-in upper-cases folder locations, and
    ''' this file system tells case, so the path is in capitals.</summary>
    Public Function NewRoot(ByVal name As String) As String
        Dim path As String = (RunDir & "/FILES/" & name).ToUpper
        If Directory.Exists(path) Then Directory.Delete(path, True)
        Directory.CreateDirectory(path)
        Return path
    End Function

    ''' <summary>A unique user name for one test.</summary>
    Public Function NewName(ByVal prefix As String) As String
        Counter += 1
        Return prefix & Counter & "x" & Environment.TickCount Mod 100000
    End Function

    Private Function Edit(ByVal file As String, ByVal change As Action(Of XmlDocument)) As XmlDocument
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(DataDir & "/" & file)
        change(doc)
        doc.Save(DataDir & "/" & file)
        Return doc
    End Function

    Private Function Row(ByVal doc As XmlDocument, ByVal tag As String, ParamArray fields() As String) As XmlElement
        Dim e As XmlElement = doc.CreateElement(tag)
        For i As Integer = 0 To fields.Length - 2 Step 2
            e.AppendChild(doc.CreateElement(fields(i))).InnerText = fields(i + 1)
        Next
        doc.DocumentElement.AppendChild(e)
        Return e
    End Function

    ''' <summary>Adds a user to UsersAndGroupsST.xml; returns its id.</summary>
    Public Function AddUser(ByVal name As String, ByVal password As String) As String
        Dim id As String = ""
        Edit("UsersAndGroupsST.xml", Sub(doc)
                                         id = CStr(doc.SelectNodes("//user").Count + 1000)
                                         Row(doc, "user", "id", id, "name", name, "password", password)
                                     End Sub)
        Return id
    End Function

    Public Sub AddGroup(ByVal name As String, ParamArray userIds() As String)
        Edit("UsersAndGroupsST.xml", Sub(doc) Row(doc, "group", "name", name, "users", "|" & String.Join("|", userIds) & "|"))
    End Sub

    ''' <summary>Gives a user or group one folder in FoldersST.xml.</summary>
    Public Sub AddFolder(ByVal owner As String, ByVal location As String, Optional ByVal type As String = "User", Optional ByVal foldername As String = Nothing,
                         Optional ByVal quota As String = "NO", Optional ByVal modify As String = "YES", Optional ByVal upload As String = "YES",
                         Optional ByVal zip As String = "YES", Optional ByVal unzip As String = "YES", Optional ByVal setattrib As String = "YES",
                         Optional ByVal maxfilesize As String = "NO", Optional ByVal unuploaded As String = "", Optional ByVal properties As String = "")
        Edit("FoldersST.xml", Sub(doc) Row(doc, "user", "name", owner, "type", type, "folderlocation", location,
                                           "foldername", If(foldername, "\" & Path.GetFileName(location)), "description", "", "quota", quota,
                                           "modify", modify, "upload", upload, "zip", zip, "unzip", unzip, "setattrib", setattrib,
                                           "maxfilesize", maxfilesize, "unuploaded", unuploaded, "properties", properties))
    End Sub

    ''' <summary>A new user with one root folder (rights as AddFolder takes them), logged in.</summary>
    Public Function NewUserBrowser(ByRef root As String, Optional ByVal quota As String = "NO", Optional ByVal modify As String = "YES",
                                   Optional ByVal upload As String = "YES", Optional ByVal setattrib As String = "YES",
                                   Optional ByVal maxfilesize As String = "NO", Optional ByVal unuploaded As String = "",
                                   Optional ByVal properties As String = "") As Browser
        Dim name As String = NewName("u")
        root = NewRoot(name)
        AddUser(name, "pw")
        AddFolder(name, root, quota:=quota, modify:=modify, upload:=upload, setattrib:=setattrib, maxfilesize:=maxfilesize, unuploaded:=unuploaded, properties:=properties)
        Dim b As New Browser
        b.LogIn(name, "pw")
        Assert.EndsWith("/main.aspx", b.LastUri.AbsolutePath)
        Return b
    End Function

    ''' <summary>Sets one appSetting of the started copy's web.config. mod-mono-server4 exits on it
    ''' and the start script starts it again: this waits until the new server answers, so that it
    ''' sees the next change too.</summary>
    Public Sub SetConfig(ByVal key As String, ByVal value As String)
        Dim file As String = RunDir & "/site/web.config"
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(file)
        Dim node As XmlElement = doc.SelectSingleNode("//appSettings/add[@key='" & key & "']")
        If node.GetAttribute("value") = value Then Return
        node.SetAttribute("value", value)
        Dim starts As Func(Of Integer) = Function() Regex.Matches(System.IO.File.ReadAllText(RunDir & "/mono.log"), "Listening on").Count
        Dim before As Integer = starts()
        doc.Save(file)
        For i As Integer = 1 To 300
            Threading.Thread.Sleep(200)
            If starts() > before AndAlso
               New Browser().Send(New HttpRequestMessage(HttpMethod.Get, "WhitePage.aspx")).IsSuccessStatusCode Then Return
        Next
    End Sub
End Module
