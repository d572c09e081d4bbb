' Lists, edits and saves named streams attached to a file or folder under the session root,
' treating each one as a custom property. Page_Load checks the session and permissions, builds the
' target path from the query string and stores it in Session("SK_PROPERTIES_FILE_NAME") only when
' it resolves inside Session("SK_ROOT"); DrawContent and SetButton_Click both read that session
' value. DrawContent reads every stream as UTF-8 and emits an input for each writable property
' defined in CustomProperties, then lists the leftover streams as plain text. SetButton_Click
' validates the posted fields, then writes, creates or deletes streams, collects errors in
' Session("SK_ERROR_MESSAGE") and redraws.
Imports System.IO
Imports System.Text
Imports System.DirectoryServices
Imports System.Web.UI

Public Class AddProperties
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents myform As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents SetButton As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Receives the whole HTML built by DrawContent, which resets it to empty first so a redraw
    ''' after saving never appends to the earlier markup.
    ''' </summary>
    Protected WithEvents output As System.Web.UI.WebControls.Literal

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Builds the form in three passes: read all streams into a keyed collection, render inputs for
    ''' writable defined properties (removing each stream it uses), then show whatever streams were
    ''' not consumed.
    ''' </summary>
    Private Sub DrawContent()
        output.Text = ""
        Dim sf As FileStream = Nothing
        Dim si As NTFS.StreamInfo
        Dim Streams As NTFS.FileStreams = New NTFS.FileStreams(Session("SK_PROPERTIES_FILE_NAME"))
        Dim u As New System.Text.UTF8Encoding
        Dim siname As String
        Dim InputWidth As Integer = 380
        ' Keyed by stream name; a VB Collection compares keys case-insensitively, so a stream
        ' "Title" is found by a definition named "TITLE".
        Dim StreamsHash As New Collection
        Dim value As String = ""
        If Streams.Count > 0 Then
            Dim enumerator As NTFS.FileStreams.StreamEnumerator = Streams.GetEnumerator()
            While enumerator.MoveNext()
                si = enumerator.Current
                Try
                    siname = si.Name
                    sf = Streams.Item(siname).Open(FileMode.Open, FileAccess.Read)
                    ' Buffer sized to the stream length; a zero-length stream gives an empty array
                    ' and so an empty value.
                    Dim bytes As Byte() = New [Byte](sf.Length - 1) {}
                    sf.Read(bytes, 0, CType(sf.Length, Integer))
                    value = u.GetString(bytes, 0, CType(sf.Length, Integer))
                    sf.Close()
                    ' A duplicate key or any read error throws and is swallowed, so that stream is
                    ' simply left out of the form.
                    StreamsHash.Add(value, siname)
                Catch ex As Exception
                Finally
                    ' Closes the stream when Read or GetString throws before the explicit Close
                    ' above.
                    If Not sf Is Nothing Then sf.Close()
                End Try
            End While
        End If
        For Each pa As PropertyAccess In Session("SK_CURRENT_FOLDER").Properties
            ' Only properties whose access flags include WRITE get an input; each is matched to
            ' its definition by case-insensitive name.
            If (pa.Access And AccessType.WRITE) Then
                For Each d As CustomProperty In CustomProperties
                    If String.Compare(d.Name, pa.Name, True) = 0 Then
                        Try
                            ' A missing key throws, which the Catch turns into an empty value;
                            ' removing the key stops the final pass from listing this stream a
                            ' second time.
                            value = CStr(StreamsHash.Item(d.Name))
                            StreamsHash.Remove(d.Name)
                        Catch ex As Exception
                            value = ""
                        End Try
                        ' The CUSTOM definition also gets a name_CUSTOM field, so the user chooses
                        ' the stream name that SetButton_Click will write.
                        If d.Name = "CUSTOM" Then
                            output.Text &= "<font class=""subactionsfont""><LI>" & Session("SK_LANGUAGE").GetText("NEW_PROPERTY_NAME") & ":</font>"
                            output.Text += "<BR><input class=""XPinput"" style=""width:" + CStr(InputWidth) + """ name=""name_" + d.Name + """ type=""text"" value="""" size=""50""><BR>"
                            output.Text &= "<font class=""subactionsfont"" style=""margin-left:15px;"">" & Session("SK_LANGUAGE").GetText("NEW_PROPERTY_VALUE") & ":</font>"
                        Else
                            output.Text += "<font class=""subactionsfont""><LI>" + d.Name + ":</font>"
                        End If
                        Dim MaxLength As String
                        ' A Maxlength of 0 means no limit, so no maxlength attribute is emitted.
                        If (d.Maxlength = 0) Then
                            MaxLength = ""
                        Else
                            MaxLength = "maxlength=""" + CStr(d.Maxlength) + """"
                        End If
                        ' Type is matched case-insensitively; an unrecognised type still gets its
                        ' label and description but no input.
                        Select Case d.Type.ToUpper
                            Case "STRING"
                                output.Text += "<BR><input class=""XPinput""  style=""width:" + CStr(InputWidth) + """ name=""inp_" + d.Name + """ type=""text"" value=""" + Server.HtmlEncode(value) + """ size=""50"" " + MaxLength + ">"
                            Case "MULTILINESTRING"
                                output.Text += "<BR><textarea class=""XPinput""  style=""width:" + CStr(InputWidth) + """ name=""inp_" + d.Name + """ " + MaxLength + " cols=""38"" rows=""3"">" + Server.HtmlEncode(value) + "</textarea>"
                            Case "CHECKBOX"
                                ' An unchecked box posts nothing, which SetButton_Click sees as an
                                ' empty value and so deletes the stream.
                                Dim c As String = CStr(IIf(StrToBln(value), " checked ", ""))
                                output.Text += "<input class=""XPinputNoBorders"" " + c + " name=""inp_" + d.Name + """ type=""checkbox"" value=""1"">"
                            Case "RADIOBUTTON"
                                Dim ind As Integer = 0
                                output.Text += "<BR>"
                                Dim v As String
                                For Each v In d.Items
                                    Dim c As String
                                    ' The stored value is compared without regard to case, so
                                    ' "yes" checks the item "Yes"; every radio shares the name
                                    ' inp_<property> so only one posts.
                                    If v.ToUpper = value.ToUpper Then
                                        c = " checked "
                                    Else
                                        c = ""
                                    End If
                                    output.Text += "<input class=""XPinputNoBorders"" id=""opt_" + d.Name + "_" + CStr(ind) + """ name=""inp_" + d.Name + """ " + c + " onclick=""//RadioClick('opt_" + d.Name + "_" + CStr(ind) + "', '" + d.Name + "');return true;"" type=""radio"" value=""" + v + """>&nbsp;" + v + "<BR>"
                                    ind += 1
                                Next
                            Case "LISTBOX"
                                Dim ind As Integer = 0
                                output.Text += "<BR><select class=""XPinput"" style=""width:" + CStr(InputWidth) + """ name=""inp_" + d.Name + """>"
                                Dim v As String
                                For Each v In d.Items
                                    Dim c As String
                                    ' At most the items equal to the stored value (ignoring case)
                                    ' are marked selected; the posted value is the item text
                                    ' itself.
                                    If String.Compare(v, value, True) = 0 Then
                                        c = " selected "
                                    Else
                                        c = ""
                                    End If
                                    output.Text += "<option " + c + " value=""" + v + """>" + v + "</option><br>"
                                    ind += 1
                                Next
                                output.Text += "</select>"
                            Case "COMBOBOX"
                                ' Starts from the stored value and switches to the item's own
                                ' spelling when one matches ignoring case, e.g. stored "red" with
                                ' item "Red" shows "Red".
                                Dim def_value As String = value
                                For Each v As String In d.Items
                                    If String.Compare(v, value, True) = 0 Then
                                        def_value = v
                                    End If
                                Next
                                ' The text box inp_<property> is the field SetButton_Click reads;
                                ' the list below is named inp_<property>lst and is not read on
                                ' save.
                                output.Text += "<BR><input class=""XPinput"" style=""width:" + CStr(InputWidth) + """ id=""inp_" + d.Name + """ name=""inp_" + d.Name + """ type=""text"" value=""" + Server.HtmlEncode(def_value) + """ size=""50"" " + MaxLength + ">"
                                Dim ind As Integer = 0
                                output.Text += "<BR><select class=""XPinput"" style=""width:" + CStr(InputWidth) + """  onchange=""ComboChange('" + d.Name + "');return true;"" id=""inp_" + d.Name + "lst"" name=""inp_" + d.Name + "lst"">"
                                For Each v As String In d.Items
                                    output.Text &= "<option " & IIf(String.Compare(def_value, v, True) = 0, "selected", "") & " value=""" & ind & """>" & v & "</option><br>"
                                Next
                                ind += 1
                                output.Text += "</select>"
                        End Select
                        ' The description is HTML-encoded; an empty description still emits an
                        ' empty paragraph.
                        If d.Description <> "" Then
                            output.Text += "<p style=""width:350;"" class=""custompropertiesinfo"">" + Server.HtmlEncode(d.Description) + "</p><br>"
                        Else
                            output.Text += "<p></p>"
                        End If
                    End If
                Next
            End If
        Next
        ' Second pass over the streams: any still in the collection had no writable definition and
        ' is shown read-only.
        If Streams.Count > 0 Then
            Dim enumerator As NTFS.FileStreams.StreamEnumerator = Streams.GetEnumerator()
            While enumerator.MoveNext()
                si = enumerator.Current
                siname = si.Name
                value = ""
                Try
                    value = CStr(StreamsHash.Item(siname))
                Catch ex As Exception
                End Try
                ' Streams with empty content, or ones removed from the collection above, are
                ' skipped.
                If value <> "" Then
                    output.Text += "<font class=""subactionsfont""><LI>" + Server.HtmlEncode(siname) + ":</font>"
                    output.Text += "<font class=""XPinputNoBorders"">" + Server.HtmlEncode(value) + "</font><BR><BR>"
                End If
            End While
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing root (Nothing also compares equal to "") sends the user to log off.
        If Session("SK_ROOT") = "" Then Response.Redirect("logoff.aspx")
        If Not (Session("SK_CURRENT_FOLDER").CanReadProperties) Then Exit Sub
        If Not (Session("SK_CURRENT_FOLDER").CanAddProperties) Then Exit Sub
        ' Expiry and no-cache headers make the browser fetch fresh property values on each visit.
        Response.Expires = -1
        Response.CacheControl = "No-cache"
        Session("SK_LANGUAGE").SetPage("ADDPROPERTIES")
        SetButton.Text = " " & Session("SK_LANGUAGE").GetText("SET_PROPERTIES") & " "
        ' On postback the form is drawn by SetButton_Click after it saves, not here.
        If Not (Page.IsPostBack) Then
            ' Without a fileorfolder parameter the file name already in the session is reused.
            If Request.QueryString.Item("fileorfolder") <> "" Then
                Dim propertiesFileName As String = Session("SK_ROOT") & Session("SK_DIR") & SlForDir(Session("SK_DIR")) & Request.QueryString.Item("fileorfolder")
                ' If the path resolves outside the root the page stops without drawing, and the
                ' session keeps its earlier file name.
                If Not IsInsideRoot(CType(Session("SK_ROOT"), String), propertiesFileName) Then Exit Sub
                Session("SK_PROPERTIES_FILE_NAME") = propertiesFileName
            End If
            DrawContent()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when fileName, after full-path resolution, equals root or lies below it; any
    ''' exception from path resolution yields False.
    ''' </summary>
    Private Function IsInsideRoot(ByVal root As String, ByVal fileName As String) As Boolean
        Try
            ' GetFullPath resolves ".." segments, and trailing separators are trimmed so
            ' "C:\data\" and "C:\data" compare equal.
            Dim rootFull As String = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim target As String = Path.GetFullPath(fileName).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            If String.Compare(target, rootFull, True) = 0 Then Return True
            ' Appending the separator stops prefix matches on sibling names: root "C:\data" gives
            ' prefix "C:\data\", so "C:\data\docs\a.txt" passes but "C:\database\x" fails.
            Dim prefix As String = rootFull & Path.DirectorySeparatorChar
            If target.Length < prefix.Length Then Return False
            Return String.Compare(target, 0, prefix, 0, prefix.Length, True) = 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub SetButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SetButton.Click
        ' Both permissions are checked again because this runs on postback, where Page_Load does
        ' not stop the event when they fail.
        If Not (Session("SK_CURRENT_FOLDER").CanReadProperties And Session("SK_CURRENT_FOLDER").CanAddProperties) Then Exit Sub
        Dim u As New System.Text.UTF8Encoding
        Dim sf As FileStream
        Dim Streams As NTFS.FileStreams = New NTFS.FileStreams(Session("SK_PROPERTIES_FILE_NAME"))
        Session("SK_ERROR_MESSAGE") = ""

        For Each d As PropertyAccess In Session("SK_CURRENT_FOLDER").Properties
            ' Non-writable properties are skipped, matching the fields DrawContent emitted.
            If (d.Access And AccessType.WRITE) = 0 Then Continue For
            Dim OK As Boolean = True
            Dim Name As String
            Dim Value As String
            Dim MaxLength As Integer
            Dim RegularExpression As String
            ' For CUSTOM the stream name comes from the name_CUSTOM field; otherwise the property
            ' name is the stream name.
            If (String.Compare(d.Name, "CUSTOM", True) = 0) Then
                Name = CStr(Request.Form("name_CUSTOM"))
                Value = CStr(Request.Form("inp_CUSTOM"))
            Else
                Name = d.Name
                Value = CStr(Request.Form("inp_" + Name))
            End If
            ' The limits come from the last definition with a matching name; with no match
            ' MaxLength stays 0 and RegularExpression stays Nothing, so neither check runs.
            For Each cd As CustomProperty In CustomProperties
                If String.Compare(cd.Name, d.Name, True) = 0 Then
                    MaxLength = cd.Maxlength
                    RegularExpression = cd.RegularExpression
                End If
            Next
            If Name <> "" And Value <> "" Then
                If MaxLength > 0 Then
                    ' With MaxLength 10 a value of "hello world" (11 characters) adds an error and
                    ' leaves the stream unchanged.
                    If Value.Length > MaxLength Then
                        Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("PROPERTY_GREATER"), Name) & "<br>"
                        OK = False
                    End If
                End If
                If RegularExpression <> "" Then
                    ' IsMatch succeeds if the pattern matches anywhere in the value, e.g. "\d+"
                    ' accepts "ab1" unless the pattern is anchored.
                    Dim RE As New System.Text.RegularExpressions.Regex(RegularExpression, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If Not RE.IsMatch(Value) Then
                        Session("SK_ERROR_MESSAGE") &= String.Format(Session("SK_LANGUAGE").GetText("PROPERTY_WRONG_FORMAT"), Name, RegularExpression) & "<br>"
                        OK = False
                    End If
                End If
                If OK Then
                    ' IndexOf returns -1 when the file has no stream of that name, leading to the
                    ' create path below.
                    If Streams.IndexOf(Name) <> -1 Then
                        Try
                            sf = Streams.Item(Name).Open(FileMode.Open, FileAccess.Write)
                            Dim FileContent As Byte() = u.GetBytes(Value)
                            sf.Write(FileContent, 0, FileContent.Length)
                            ' Truncating after the write drops old bytes: writing "xy" over
                            ' "abcdef" would otherwise leave "xycdef".
                            sf.SetLength(FileContent.Length)
                        Catch ex As Exception
                            Session("SK_ERROR_MESSAGE") &= Session("SK_LANGUAGE").GetText("CANT_CHANGE_PROPERTY") & " May be you havn't permissions or file with read-only attribute. Error: " & ex.Message & "<br>"
                        Finally
                            If Not sf Is Nothing Then sf.Close()
                        End Try
                    Else
                        ' The stream is registered first, then opened with OpenOrCreate so it
                        ' exists before the write.
                        Streams.Add(Name)
                        Try
                            sf = Streams.Item(Name).Open(FileMode.OpenOrCreate, FileAccess.Write)
                            Dim FileContent As Byte() = u.GetBytes(Value)
                            sf.Write(FileContent, 0, FileContent.Length)
                            sf.SetLength(FileContent.Length)
                        Catch ex As Exception
                            Session("SK_ERROR_MESSAGE") &= Session("SK_LANGUAGE").GetText("CANT_WRITE_PROPERTY") & " May be you havn't permissions or file with read-only attribute. Error: " & ex.Message & "<br>"
                        Finally
                            If Not sf Is Nothing Then sf.Close()
                        End Try
                    End If
                End If
            Else
                ' A named property with an empty value deletes an existing stream; an empty name
                ' (e.g. CUSTOM left blank) changes nothing.
                If Name <> "" And Value = "" Then
                    If Streams.IndexOf(Name) <> -1 Then
                        Try
                            Streams.Item(Name).Delete()
                        Catch ex As Exception
                            Session("SK_ERROR_MESSAGE") &= Session("SK_LANGUAGE").GetText("CANT_DELETE_PROPERTY") & " May be you havn't permissions or file with read-only attribute. Error: " & ex.Message & "<br>"
                        End Try
                    End If
                End If
            End If
        Next
        ' Redraws so the form shows the values as now stored, including any that failed to save.
        DrawContent()
    End Sub
End Class
