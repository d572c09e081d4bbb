' These xUnit tests drive the running site through a logged-in Browser to set and read the custom
' properties of files and folders. Each test gets a new user and root folder from NewUserBrowser,
' and UserOn can add a second user on that same root. Files and folders are made directly on disk.
' Each test loads list.aspx before SetProps posts the properties form. Values are read back by
' regex, both from the properties page's markup and from the list's columns.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Custom properties of files and folders: addproperties.aspx and the list's columns.</summary>
Public Class PropertiesTests

    ''' <summary>
    ''' Pairs of property name and access, joined by '*', with FULL for each of seven properties;
    ''' later tests use the same format with READ or WRITE.
    ''' </summary>
    Private Const AllFull As String = "Description:FULL*Notes:FULL*Approved:FULL*Priority:FULL*Status:FULL*Category:FULL*Custom:FULL"

    Private Shared Function PageOf(ByVal entry As String) As String
        ' The entry is escaped for the query string; tests also look for this exact string in
        ' list.aspx to check that an entry's properties link is there.
        Return "addproperties.aspx?fileorfolder=" & Uri.EscapeDataString(entry)
    End Function

    ''' <summary>Opens the properties page of an entry and presses Set with the given fields.</summary>
    Private Shared Function SetProps(ByVal b As Browser, ByVal entry As String, ParamArray fields() As String) As String
        ' The GET comes first so that PostBack can send the page's hidden fields back along with
        ' the button and the given name/value pairs, which must come in pairs.
        Dim page As String = b.GetPage(PageOf(entry))
        Dim all As New List(Of String) From {"SetButton", " Set properties "}
        all.AddRange(fields)
        Return b.PostBack(PageOf(entry), page, all.ToArray())
    End Function

    ''' <summary>Logs a new user in on another user's root with the given property access.</summary>
    Private Shared Function UserOn(ByVal root As String, ByVal properties As String) As Browser
        Dim name As String = NewName("pa")
        AddUser(name, "pw")
        ' No new root is made: the new user is given the other user's existing folder, so both
        ' users see the same entries and property values.
        AddFolder(name, root, properties:=properties)
        Dim b As New Browser
        ' Unlike NewUserBrowser, the page reached after log-in is not checked.
        b.LogIn(name, "pw")
        Return b
    End Function

    Private Shared Function Input(ByVal page As String, ByVal name As String) As String
        ' This matches only the exact attribute order name, type="text", value. A failed match
        ' gives an empty string. Decoding returns quotes and ampersands as they were typed.
        Return WebUtility.HtmlDecode(Regex.Match(page, "name=""" & name & """ type=""text"" value=""([^""]*)""").Groups(1).Value)
    End Function

    <Fact>
    Public Sub SetPropertiesOfAFileAndAFolderAndReadThemBack()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, properties:=AllFull)
        File.WriteAllText(root & "/doc.txt", "text")
        Directory.CreateDirectory(root & "/SUB")
        Dim list As String = b.GetPage("list.aspx")
        Assert.Contains(PageOf("doc.txt"), list)
        Assert.Contains("sort.aspx?sorttype=Properties", list)

        ' The name_CUSTOM/inp_CUSTOM pair makes a property the user names, here Owner with the
        ' value Ann; Notes spans two lines.
        Dim page As String = SetProps(b, "doc.txt", "inp_Description", "First draft", "inp_Notes", "line one" & vbCrLf & "line two",
                                      "inp_Approved", "1", "inp_Priority", "High", "inp_Status", "Review", "inp_Category", "Invoice",
                                      "name_CUSTOM", "Owner", "inp_CUSTOM", "Ann")
        page = b.GetPage(PageOf("doc.txt"))
        Assert.Equal("First draft", Input(page, "inp_Description"))
        ' The line break may come back as CRLF or as LF alone.
        Assert.Matches(">line one\r?\nline two</textarea>", page)
        ' The double spaces match the markup the page writes for a checked box or radio and a
        ' selected option.
        Assert.Contains("checked  name=""inp_Approved""", page)
        Assert.Contains("name=""inp_Priority""  checked ", page)
        Assert.Contains("<option  selected  value=""Review"">", page)
        Assert.Equal("Invoice", Input(page, "inp_Category"))
        Assert.Contains("<option selected value=""0"">Invoice</option>", page)
        Assert.Matches("Owner:</font><font[^>]*>Ann</font>", page)

        SetProps(b, "SUB", "inp_Description", "Folder notes")
        Assert.Equal("Folder notes", Input(b.GetPage(PageOf("SUB")), "inp_Description"))

        list = b.GetPage("list.aspx")
        Assert.Contains(">First draft</td>", list)
        Assert.Contains(">Folder notes</td>", list)
        Assert.Contains(">Review</td>", list)
        ' The all-properties column writes each user-named property as "name: value; ".
        Assert.Contains("Owner: Ann; ", list)
    End Sub

    <Fact>
    Public Sub ChangeAValueAndClearOne()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, properties:=AllFull)
        File.WriteAllText(root & "/doc.txt", "text")
        b.GetPage("list.aspx")
        SetProps(b, "doc.txt", "inp_Description", "old", "inp_Approved", "1", "name_CUSTOM", "Owner", "inp_CUSTOM", "Ann")
        ' No custom fields are posted here, yet Owner is still there afterwards, so leaving out a
        ' user-named property keeps it.
        SetProps(b, "doc.txt", "inp_Description", "new", "inp_Approved", "1")
        Dim page As String = b.GetPage(PageOf("doc.txt"))
        Assert.Equal("new", Input(page, "inp_Description"))
        Assert.Contains("checked  name=""inp_Approved""", page)
        Assert.Contains("Owner:", page)

        ' Nothing posted for a property deletes its stream; a user-named one is cleared by name.
        SetProps(b, "doc.txt", "inp_Description", "", "name_CUSTOM", "owner", "inp_CUSTOM", "")
        ' Owner was removed even though "owner" was posted in lower case; Approved was not posted,
        ' so it is now unchecked.
        page = b.GetPage(PageOf("doc.txt"))
        Assert.Equal("", Input(page, "inp_Description"))
        Assert.DoesNotContain("checked  name=""inp_Approved""", page)
        Assert.DoesNotContain("Owner:", page)
        Dim list As String = b.GetPage("list.aspx")
        Assert.DoesNotContain(">new</td>", list)
        Assert.DoesNotContain("Owner", list)
    End Sub

    <Fact>
    Public Sub ValuesWithQuotesAndAmpersandsReadBackWholeAndSurviveASetOfAnother()
        ' The double quote, ampersand and apostrophe all need HTML encoding, both in an attribute
        ' value and in a textarea.
        Const Value As String = "A 5"" floppy & co's"
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, properties:=AllFull)
        File.WriteAllText(root & "/doc.txt", "text")
        b.GetPage("list.aspx")
        SetProps(b, "doc.txt", "inp_Description", Value, "inp_Notes", Value)
        Dim page As String = b.GetPage(PageOf("doc.txt"))
        Dim notes As String = WebUtility.HtmlDecode(Regex.Match(page, "name=""inp_Notes""[^>]*>([^<]*)</textarea>").Groups(1).Value)
        Assert.Equal({Value, Value}, {Input(page, "inp_Description"), notes})
        ' The list shows the value HTML-encoded, so the expected cell is built with HtmlEncode.
        Assert.Contains(">" & WebUtility.HtmlEncode(Value) & "</td>", b.GetPage("list.aspx"))

        ' The browser posts the values back as the page shows them.
        b.PostBack(PageOf("doc.txt"), page, "SetButton", " Set properties ", "inp_Description", Input(page, "inp_Description"),
                   "inp_Notes", notes, "inp_Priority", "High")
        ' The decoded values posted back are stored unchanged, not encoded a second time.
        page = b.GetPage(PageOf("doc.txt"))
        Assert.Equal(Value, Input(page, "inp_Description"))
        Assert.Contains("name=""inp_Priority""  checked ", page)
    End Sub

    <Fact>
    Public Sub TooLongOrWrongFormatValuesAreRefusedAndTheOldOnesStay()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, properties:=AllFull)
        Directory.CreateDirectory(root & "/SUB")
        b.GetPage("list.aspx")
        SetProps(b, "SUB", "inp_Description", "kept", "inp_Category", "Own category")
        ' 101 characters is too long for Description, and "Letter 2" does not match Category's
        ' format. Notes is still stored, so a refused field does not stop the others.
        SetProps(b, "SUB", "inp_Description", New String("x"c, 101), "inp_Category", "Letter 2", "inp_Notes", "accepted")
        Dim page As String = b.GetPage(PageOf("SUB"))
        Assert.Equal("kept", Input(page, "inp_Description"))
        Assert.Equal("Own category", Input(page, "inp_Category"))
        Assert.Contains(">accepted</textarea>", page)
        Dim list As String = b.GetPage("list.aspx")
        ' The refusals are reported on list.aspx, the page reached after the post.
        Assert.Contains("The value of property 'Description' is too long.", list)
        Assert.Contains("does not match", list)
    End Sub

    <Fact>
    Public Sub WithoutWriteThereIsNoPageAndWithoutReadNoValues()
        Dim owner As String = Nothing
        Dim full As Browser = NewUserBrowser(owner, properties:="Description:FULL*Notes:FULL")
        Directory.CreateDirectory(owner & "/SUB")
        full.GetPage("list.aspx")
        SetProps(full, "SUB", "inp_Description", "by owner", "inp_Notes", "owner notes")

        ' A second user on the same folder may read Description and write Notes alone.
        Dim reader As Browser = UserOn(owner, "Description:READ*Notes:WRITE")
        Dim list As String = reader.GetPage("list.aspx")
        Assert.Contains(">by owner</td>", list)
        Assert.Contains(PageOf("SUB"), list)
        ' The reader may write Notes only. The page it gets back has no Description input, and its
        ' empty Notes deletes the owner's notes.
        Dim page As String = SetProps(reader, "SUB", "inp_Description", "changed", "inp_Notes", "")
        Assert.DoesNotContain("inp_Description", page)
        Assert.Equal("by owner", Input(full.GetPage(PageOf("SUB")), "inp_Description"))
        Assert.DoesNotContain(">owner notes</textarea>", full.GetPage(PageOf("SUB")))

        ' Only read access: columns and values, but no page.
        reader = UserOn(owner, "Description:READ")
        list = reader.GetPage("list.aspx")
        Assert.Contains(">by owner</td>", list)
        ' With read access alone the values show in the list, but there is no properties link, and
        ' the page, opened directly, has no input.
        Assert.DoesNotContain("addproperties.aspx", list)
        Assert.DoesNotContain("inp_Description", reader.GetPage(PageOf("SUB")))

        ' Only write access: no values, no all-properties column, no page.
        reader = UserOn(owner, "Description:WRITE")
        list = reader.GetPage("list.aspx")
        Assert.DoesNotContain("by owner", list)
        Assert.DoesNotContain("sort.aspx?sorttype=Properties", list)
        Assert.DoesNotContain("addproperties.aspx", list)
    End Sub

    <Fact>
    Public Sub CopyingAFolderCarriesItsProperties()
        Dim root As String = Nothing
        Dim b As Browser = NewUserBrowser(root, properties:=AllFull)
        Directory.CreateDirectory(root & "/SUB")
        Directory.CreateDirectory(root & "/DEST")
        Dim list As String = b.GetPage("list.aspx")
        SetProps(b, "SUB", "inp_Description", "travels", "name_CUSTOM", "Owner", "inp_CUSTOM", "Ann")
        ' id0/i0 select SUB for copying. DEST's fullpath is taken from the list fetched before the
        ' copy, then goto and paste place the copy there.
        b.Post("copy.aspx", "id0", "1", "i0", "SUB")
        Dim dest As String = WebUtility.HtmlDecode(Regex.Match(list, "name=""fullpath"" value=""([^""]*DEST)""").Groups(1).Value)
        b.Post("goto.aspx", "fullpath", dest)
        list = b.GetPage("paste.aspx")
        Assert.True(Directory.Exists(root & "/DEST/SUB"))
        Assert.Contains(">travels</td>", list)
        ' After goto, the same relative name now refers to the copy in DEST, which carries both
        ' the Description and the user-named Owner.
        Dim page As String = b.GetPage(PageOf("SUB"))
        Assert.Equal("travels", Input(page, "inp_Description"))
        Assert.Matches("Owner:</font><font[^>]*>Ann</font>", page)
    End Sub

End Class
