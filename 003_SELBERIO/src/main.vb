''' <summary>
''' Shared module for an ASP.NET file manager. It holds the session key names, the configuration
''' fields and blank XML templates shared by the whole application, and stateless helpers for paths,
''' sizes, attributes, text encodings and zip result messages. Per-user settings live in the session
''' as an ArrayList of UserSetting pairs. GetSettingsValue and SaveSettingsValue read and change
''' that list, AddColumn and SetColumns fill it with column defaults, and SaveSettings flattens it
''' into the user's row of the XML file at USERSSETTINGSPATH. Several of the recursive file-system
''' helpers swallow exceptions at each step, so a partial failure gives a partial result rather than
''' an error.
''' </summary>
Public Module Main
    ''' <summary>
    ''' Markup for the large and small error icons. The src paths are relative, so they resolve
    ''' against the folder of the page that emits them.
    ''' </summary>
    Public Const BigErrorHTML As String = "<img width=""32"" height=""32"" src=""images/errorbig.gif"">"
    Public Const SmallErrorHTML As String = "<img width=""16"" height=""16"" src=""images/errorsmall.gif"">"
    ''' <summary>
    ''' Session key names. Each constant's value equals its own name. SetColumns and AddColumn index
    ''' the session with them, and AdminLoggedOn uses the two admin-panel values as literal strings,
    ''' so changing a value here breaks that match.
    ''' </summary>
    Public Const SK_ROOT_NAME As String = "SK_ROOT_NAME"
    Public Const SK_ROOT As String = "SK_ROOT"
    Public Const SK_DIR As String = "SK_DIR"
    Public Const SK_USER_NAME As String = "SK_USER_NAME"
    Public Const SK_CURRENT_FOLDER As String = "SK_CURRENT_FOLDER"
    Public Const SK_FOLDERS As String = "SK_FOLDERS"
    Public Const SK_VIRTUAL_PATH As String = "SK_VIRTUAL_PATH"
    Public Const SK_DIRECT_DOWNLOAD As String = "SK_DIRECT_DOWNLOAD"
    Public Const SK_REPLACE_BACKSLASH As String = "SK_REPLACE_BACKSLASH"
    Public Const SK_LANGUAGE As String = "SK_LANGUAGE"
    Public Const SK_ZIP_NAME As String = "SK_ZIP_NAME"
    Public Const SK_ERROR_MESSAGE As String = "SK_ERROR_MESSAGE"
    Public Const SK_ZIP_CONTENT_PATH As String = "SK_ZIP_CONTENT_PATH"
    Public Const SK_ZIP_CONTENT_FILE As String = "SK_ZIP_CONTENT_FILE"
    Public Const SK_UPLOADED_FILES As String = "SK_UPLOADED_FILES"
    Public Const SK_SORT_BY_NAME As String = "SK_SORT_BY_NAME"
    Public Const SK_SORT_METHOD As String = "SK_SORT_METHOD"
    Public Const SK_CHARSET As String = "SK_CHARSET"
    Public Const SK_TEMP_DIR_PATH As String = "SK_TEMP_DIR_PATH"
    Public Const SK_THEME As String = "SK_THEME"
    Public Const SK_WINDOW_SETTINGS As String = "SK_WINDOW_SETTINGS"
    Public Const SK_VIEW_TYPES As String = "SK_VIEW_TYPES"
    Public Const SK_ITEMS_IN_BUFFER As String = "SK_ITEMS_IN_BUFFER"
    Public Const SK_COLUMNS As String = "SK_COLUMNS"
    Public Const SK_LAST_TASK As String = "SK_LAST_TASK"
    Public Const SK_LOGS As String = "SK_LOGS"
    Public Const SK_ADMIN_PANEL_NAME As String = "SK_ADMIN_PANEL_NAME"
    Public Const SK_ADMIN_PANEL_PASSWORD As String = "SK_ADMIN_PANEL_PASSWORD"
    Public Const SK_PROPERTIES_FILE_NAME As String = "SK_PROPERTIES_FILE_NAME"
    Public Const SK_USERMANAGER_FOLDERS_COUNT As String = "SK_USERMANAGER_FOLDERS_COUNT"
    Public Const SK_USERMANAGER_FOLDERS_COLS As String = "SK_USERMANAGER_FOLDERS_COLS"
    Public Const SK_USERMANAGER_SORT_EXPRESSION As String = "SK_USERMANAGER_SORT_EXPRESSION"
    Public Const SK_GROUPSACCOUNTS_SORT_EXPRESSION As String = "SK_GROUPSACCOUNTS_SORT_EXPRESSION"
    Public Const SK_USERSACCOUNTS_SORT_EXPRESSION As String = "SK_USERSACCOUNTS_SORT_EXPRESSION"
    Public Const SK_EDIT_FILE_ENCODING As String = "SK_EDIT_FILE_ENCODING"
    Public Const SK_SETTINGS As String = "SK_SETTINGS"
    Public Const SK_USER_PASSWORD As String = "SK_USER_PASSWORD"
    Public Const SK_TEMP_IND As String = "SK_TEMP_IND"
    Public Const SK_SHOW_FOLDERS_TREE As String = "SK_SHOW_FOLDERS_TREE"
    Public Const SK_USER_IP As String = "SK_USER_IP"
    Public Const SK_AD_COM_RETVAL As String = "SK_AD_COM_RETVAL" 'returnvalue variable name for outlook plugin
    Public Const SK_AD_COM_RETERROR As String = "SK_AD_COM_RETERROR"

    ''' <summary>
    ''' Platform invoke declaration: the empty body never runs, and calls go to the Win32
    ''' CreateDirectory export in kernel32. SetLastError lets Marshal.GetLastWin32Error report why a
    ''' call returned False. The folder helpers below use System.IO instead.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Auto)> _
    Public Function CreateDirectory(ByVal path As String, ByVal lpSecurityAttributes As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns Object and always gives Nothing.
    ''' lpSecurityAttributes is accepted to match the native signature and is not read.
    ''' </summary>
    Public Function GoodCreateDirectory(ByVal path As String, ByVal lpSecurityAttributes As Integer)
        ' Write access is demanded here first.
        Dim f As New System.Security.Permissions.FileIOPermission(System.Security.Permissions.FileIOPermissionAccess.Write, path)
        ' Under code access security, Demand walks the call stack and throws SecurityException
        ' when a caller lacks write permission for path, so no folder is created in that case.
        f.Demand()
        ' Nothing is returned, so callers learn of failure only by checking whether the folder
        ' exists or by the exception.
        System.IO.Directory.CreateDirectory(path)
    End Function


    ''' <summary>
    ''' Configuration shared by every request and session, because module fields are Shared: a value
    ''' set while serving one user is seen by all.
    ''' </summary>
    Public TEMPDIR, DATABASES_DIR, FOLDERSINFOFILE, USERSANDGROUPSINFOFILE, USERSSETTINGSPATH, PROPERTIESFILE, LOGPATH, CURPATH As String
    Public ISPERSONAL As Boolean
    Public DOMAINNAME As String
    Public ADMINNAME As String
    Public ADMINPASSWORD As String
    Public ADMIN_PASSWORD_FORMAT As String
    Public GET_AD_INFO_TYPE As String
    Public SERIALNUMBER As String
    Public ISTRIAL As Boolean
    Public ISADVERSION As Boolean
    Public ZIPCOMPRESSIONFACTOR As Integer
    ''' <summary>
    ''' Fallback returned by GetImageExt when no entry in IMAGEEXTS lists the extension.
    ''' </summary>
    Public IMAGEEXTSDEF As Main.ImageExt
    ''' <summary>
    ''' GetImageExt enumerates this as ImageExt items, so every element must be an ImageExt.
    ''' </summary>
    Public IMAGEEXTS As Object
    Public MYTHEMES As Object
    Public UPLOAD_SCRIPT_TIMEOUT As Integer
    Public MIMETYPESXMLLIST As Object
    Public EDITABLE As Object
    Public DOWNLOAD_TYPE As String
    Public REPLACELOCALPATHS As String
    Public WITHVIRTUALPATHS As String
    Public REPLACE_BACKSLASH_WITH_SLASH As Boolean
    Public DONT_COMPRESS_SUFFIXES As String
    Public MAX_SESSIONS_COUNT_FOR_SINGLE_USERNAME As Integer
    Public TEMP_DIR_QUOTA As Long
    Public DEFAULT_THEME As String
    Public SHOW_DETAILED_ERRORS As Boolean
    Public JS_CSS_VERSION As String
    Public DEFAULT_LANGUAGE As String
    Public ENGLISHLocalizer As Localizer
    Public FTP_SITE_INDEX As String
    Public FTP_FOLDER_NAME As String
    Public FTP_SERVER_LOCAL_NAME As String
    Public USE_FTP_UPLOAD_DOWNLOAD As Boolean
    Public FTP_SERVER_GLOBAL_NAME As String
    Public FTPROOT As String
    ''' <summary>
    ''' List of CustomProperty definitions. SetColumns looks each folder property up here by exact
    ''' name to get its column width, colour, alignment and visibility.
    ''' </summary>
    Public CustomProperties As ArrayList
    Public AUTO_CREATE_ROOT_FOLDERS As Boolean
    Public USE_FLASH8_UPLOAD As Boolean
    Public USE_SYSTEM_NET_UPLOAD As Boolean
    ''' <summary>
    ''' When False, SetColumns returns only the four system columns and leaves the folder's property
    ''' flags untouched.
    ''' </summary>
    Public USE_ADVANCED_PROPERTIES As Boolean
    Public SHOW_FOLDERS_TREE As Boolean
    Public SAVE_SETTINGS_BY As String
    Public ACTIVESESSIONS As Integer = 0
    Public Sessions As ArrayList = New ArrayList
    Public APP_Start As Boolean = True
    ''' <summary>
    ''' Blank XML document shapes, each with one empty row. SaveSettings clones the user row whose
    ''' name is empty from the settings file, so that file must keep a blank row like the one here.
    ''' </summary>
    Public XMLUsersSettings As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><DataSet><user><name></name><data></data></user></DataSet>"
    Public XMLLogsData As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><DataSet><log><time></time><user></user><action></action><parameters></parameters></log></DataSet>"
    Public XMLFoldersSTData As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><NewDataSet><user><name></name><type></type><folderlocation></folderlocation><foldername></foldername><description></description><quota></quota><modify></modify><upload></upload><zip></zip><unzip></unzip><setattrib></setattrib><maxfilesize></maxfilesize><unuploaded></unuploaded><properties></properties></user></NewDataSet>"
    Public XMLUsersAndGroupsST As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><NewDataSet><user><id></id><name></name><password></password></user><group><name></name><users></users></group></NewDataSet>"
    ''' <summary>
    ''' Same shape as XMLFoldersSTData plus a preset Administrator row. Every column holds a
    ''' "|"-separated list aligned by position with folderlocation, so the nth entry of each list
    ''' belongs to the nth root. There are three roots here, which is why the empty description and
    ''' quota still hold two pipes.
    ''' </summary>
    Public XMLFoldersADData As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><NewDataSet><user><name></name><type></type><folderlocation></folderlocation><foldername></foldername><description></description><quota></quota><modify></modify><upload></upload><zip></zip><unzip></unzip><setattrib></setattrib><maxfilesize></maxfilesize><unuploaded></unuploaded><properties></properties></user><user><name>Administrator</name><type>User</type><folderlocation>c:\|d:\|e:\</folderlocation><foldername>c:\|d:\|e:\</foldername><description>||</description><quota>||</quota><modify>YES|YES|YES</modify><upload>YES|YES|YES</upload><zip>YES|YES|YES</zip><unzip>YES|YES|YES</unzip><setattrib>YES|YES|YES</setattrib><maxfilesize>NO|NO|NO</maxfilesize><unuploaded>||</unuploaded><properties>Description:FULL*Custom:FULL|Description:FULL*Custom:FULL|Description:FULL*Custom:FULL</properties></user></NewDataSet>"

    ''' <summary>
    ''' Linear, case-insensitive search by name; the first match wins. A missing name gives "", so
    ''' callers cannot tell it from a stored empty value. Every item must be a UserSetting, or the
    ''' loop throws InvalidCastException.
    ''' </summary>
    Public Function GetSettingsValue(ByRef SetArr As ArrayList, ByRef Name As String) As String
        For Each UserSet As UserSetting In SetArr
            If (String.Compare(UserSet.Name, Name, True) = 0) Then
                Return (UserSet.Value)
            End If
        Next
        Return ("")
    End Function

    ''' <summary>
    ''' Updates the first entry whose name matches ignoring case, or appends a new pair. UserSetting
    ''' is a class, so assigning Value changes the object the list already holds; no re-add is
    ''' needed.
    ''' </summary>
    Public Sub SaveSettingsValue(ByRef SetArr As ArrayList, ByRef Name As String, ByRef Value As String)
        Dim UserSet As UserSetting
        For Each UserSet In SetArr
            If (String.Compare(UserSet.Name, Name, True) = 0) Then
                UserSet.Value = Value
                Return
            End If
        Next
        UserSet = New UserSetting(Name, Value)
        SetArr.Add(UserSet)
    End Sub

    ''' <summary>
    ''' Creates FolderName and any missing ancestors. It recurses on the text before the last
    ''' backslash first, so parents exist before children. For "c:\a\b" it handles "c:\a" (and "c:"
    ''' before that) and then creates "c:\a\b".
    ''' </summary>
    Public Sub AddPath(ByRef FolderName As String)
        Dim pos As Integer
        pos = FolderName.LastIndexOf("\")
        If (pos <> -1) Then
            Dim ParentFolder As String
            ParentFolder = Left(FolderName, pos)
            If ((System.IO.Directory.Exists(ParentFolder) = False)) Then
                AddPath(ParentFolder)
            End If
        End If

        ' Creation errors, a failed permission demand included, are swallowed. A caller that needs
        ' to know the outcome must check Directory.Exists afterwards.
        Try
            If (System.IO.Directory.Exists(FolderName) = False) Then
                GoodCreateDirectory(FolderName, 0)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes the session settings list into the XML file at USERSSETTINGSPATH under the
    ''' upper-cased user name, replacing that user's earlier data. The list is flattened into
    ''' alternating name and value fields joined by "|".
    ''' </summary>
    Public Sub SaveSettings(ByRef SetArr As ArrayList, ByVal UserName As String)
        Dim UserSetsXMLDoc As New System.Xml.XmlDocument()
        Dim SettingsStr As String = ""
        Dim UserSetRow As System.Xml.XmlNode
        Dim CurSet As UserSetting
        For Each CurSet In SetArr
            Dim Name As String = CurSet.Name
            Dim Value As String
            ' A Nothing value is stored as an empty field, so the name/value alternation stays
            ' aligned.
            If (Not CurSet.Value Is Nothing) Then
                Value = CurSet.Value
            Else
                Value = ""
            End If
            ' Any "|" inside a name or value becomes "!" so it cannot split a field; reading does
            ' not turn it back. Example: A="1" and B="x|y" give "A|1|B|x!y|", and the step below
            ' trims this to "A|1|B|x!y".
            SettingsStr = SettingsStr & Name.Replace("|", "!") & "|" & Value.Replace("|", "!") & "|"
        Next
        If SettingsStr.EndsWith("|") Then
            SettingsStr = Left(SettingsStr, SettingsStr.Length - 1)
        End If
        ' An empty list writes nothing, leaving the file and the user's stored row as they were.
        If (SettingsStr <> "") Then
            UserSetsXMLDoc.Load(USERSSETTINGSPATH)
            UserSetRow = Nothing
            ' Candidates are every user element under the root, the blank template row included.
            For Each CandidateRow As System.Xml.XmlNode In UserSetsXMLDoc.DocumentElement.SelectNodes("descendant::user")
                ' Stored names are upper case, so the comparison is exact against
                ' UserName.ToUpper.
                If CandidateRow.Item("name").InnerText = UserName.ToUpper Then
                    UserSetRow = CandidateRow
                    Exit For
                End If
            Next
            If Not UserSetRow Is Nothing Then
                ' Only the data text is replaced; the row keeps its place in the document.
                UserSetRow.Item("data").InnerText = SettingsStr
            Else
                ' A new user's row is a deep copy of the template row with an empty name, so the
                ' file must keep that row for this branch to work.
                UserSetRow = UserSetsXMLDoc.DocumentElement.SelectSingleNode("descendant::user[name='']").CloneNode(True)
                UserSetRow.Item("name").InnerText = UserName.ToUpper
                UserSetRow.Item("data").InnerText = SettingsStr
                UserSetsXMLDoc.DocumentElement.AppendChild(UserSetRow)
            End If
            ' The whole document is written back in one save.
            UserSetsXMLDoc.Save(USERSSETTINGSPATH)
        End If

    End Sub

    ''' <summary>
    ''' Each ImageExt.Ext holds a "|"-delimited list with pipes at both ends, so wrapping Ext in
    ''' pipes matches whole entries only: "JP" does not match "|JPG|GIF|". The match is
    ''' case-sensitive and the first matching entry wins. Declared without a type, so the function
    ''' returns Object.
    ''' </summary>
    Public Function GetImageExt(ByVal Ext As String)
        For Each img As ImageExt In IMAGEEXTS
            If (img.Ext.IndexOf("|" & Ext & "|") <> -1) Then
                Return (img)
            End If
        Next
        Return (IMAGEEXTSDEF)
    End Function

    ''' <summary>
    ''' Size in bytes: a file's length, or for a folder the sum of its files plus every subfolder
    ''' found by recursion. Example: two files of 10 and 20 bytes and a subfolder holding 5 bytes
    ''' give 35.
    ''' </summary>
    Public Function GetItemSize(ByRef path As String) As Long
        Try
            ' An error while reading a file falls through to the folder logic. There GetFiles on a
            ' file path throws and is swallowed, so an unreadable file reports 0.
            If (System.IO.File.Exists(path)) Then
                Dim fi As New System.IO.FileInfo(path)
                Return fi.Length
            End If
        Catch ex As Exception
        End Try
        ' The function's own name serves as the running total. It starts at 0, so a folder that
        ' cannot be listed reports 0.
        GetItemSize = 0
        Dim filewhole As String
        Dim dirwhole As String
        Try
            Dim files() As String
            ' Files and subfolders are counted in separate Try blocks, so an error while listing
            ' one still lets the other be counted.
            files = System.IO.Directory.GetFiles(path)
            Dim fi As System.IO.FileInfo
            For Each filewhole In files
                fi = New System.IO.FileInfo(filewhole)
                GetItemSize += fi.Length
            Next
        Catch ex As Exception
        End Try
        Try
            Dim dirs() As String
            dirs = System.IO.Directory.GetDirectories(path)
            For Each dirwhole In dirs
                ' The child path is rebuilt from path and the last name segment, rather than taken
                ' from dirwhole as listed.
                GetItemSize += GetItemSize(path & "\" & GetName(dirwhole))
            Next
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Picks a decoding from the pattern at the start of Arr, which must not be Nothing.
    ''' </summary>
    Public Function GetEncodingForTextFile(ByVal Arr() As Byte) As Text.Encoding
        ' Checks run longest first. The UTF-32 little-endian mark FF FE 00 00 begins with the
        ' UTF-16 mark FF FE, so testing the two-byte mark first would read such files as UTF-16.
        If Arr.Length >= 4 AndAlso Arr(0) = &HFF AndAlso Arr(1) = &HFE AndAlso Arr(2) = 0 AndAlso Arr(3) = 0 Then
            Return System.Text.Encoding.GetEncoding("UTF-32")
        End If
        If Arr.Length >= 4 AndAlso Arr(0) = 0 AndAlso Arr(1) = 0 AndAlso Arr(2) = &HFE AndAlso Arr(3) = &HFF Then
            Return System.Text.Encoding.GetEncoding("UTF-32BE")
        End If
        ' A first byte of 41 followed by three zero bytes, with no mark, is also taken as UTF-32
        ' little-endian. The next test is its big-endian mirror.
        If Arr.Length >= 4 AndAlso Arr(0) = 41 AndAlso Arr(1) = 0 AndAlso Arr(2) = 0 AndAlso Arr(3) = 0 Then
            Return System.Text.Encoding.GetEncoding("UTF-32")
        End If
        If Arr.Length >= 4 AndAlso Arr(0) = 0 AndAlso Arr(1) = 0 AndAlso Arr(2) = 0 AndAlso Arr(3) = 41 Then
            Return System.Text.Encoding.GetEncoding("UTF-32BE")
        End If
        ' The UTF-8 byte-order mark EF BB BF.
        If Arr.Length >= 3 AndAlso Arr(0) = &HEF AndAlso Arr(1) = &HBB AndAlso Arr(2) = &HBF Then
            Return System.Text.Encoding.GetEncoding("UTF-8")
        End If
        ' Once the UTF-32 tests have failed, FF FE alone means UTF-16 little-endian and FE FF
        ' means big-endian.
        If Arr.Length >= 2 AndAlso Arr(0) = &HFF AndAlso Arr(1) = &HFE Then
            Return System.Text.Encoding.GetEncoding("UTF-16")
        End If
        If Arr.Length >= 2 AndAlso Arr(0) = &HFE AndAlso Arr(1) = &HFF Then
            Return System.Text.Encoding.BigEndianUnicode
        End If
        ' A leading byte 41 followed by a zero, with no mark, is likewise read as UTF-16
        ' little-endian. The next test is its big-endian mirror.
        If Arr.Length >= 2 AndAlso Arr(0) = 41 AndAlso Arr(1) = 0 Then
            Return System.Text.Encoding.GetEncoding("UTF-16")
        End If
        If Arr.Length >= 2 AndAlso Arr(0) = 0 AndAlso Arr(1) = 41 Then
            Return System.Text.Encoding.BigEndianUnicode
        End If
        ' Anything without a recognised pattern falls back to Windows code page 1251; so does an
        ' array shorter than two bytes.
        Return (System.Text.Encoding.GetEncoding(1251))
    End Function

    ''' <summary>
    ''' Sets (positive AttrValue) or clears (negative AttrValue) one attribute flag. It acts on path
    ''' itself when path is a file, then on the files directly inside path, then on each subfolder
    ''' and, by recursion, on its contents. AttrValue is added to the current attributes rather than
    ''' combined bitwise, so the guards decide whether the addition happens at all.
    ''' </summary>
    Public Sub SetAttrib(ByRef path As String, ByVal AttrValue As Integer)
        Dim filewhole As String
        If (System.IO.File.Exists(path)) Then
            Dim fi As New System.IO.FileInfo(path)
            ' Adding a positive flag only when none of its bits is set, and adding a negative one
            ' only when its bits are set, makes the arithmetic act as a bit set or clear. Example:
            ' ReadOnly (1) on attributes 33 (ReadOnly and Archive) with AttrValue -1 gives 33 + -1
            ' = 32, Archive only.
            If (AttrValue > 0) Then
                If ((fi.Attributes And AttrValue) = 0) Then
                    fi.Attributes = fi.Attributes + AttrValue
                End If
            Else
                If ((fi.Attributes And (AttrValue * -1)) <> 0) Then
                    fi.Attributes = fi.Attributes + AttrValue
                End If
            End If
        End If
        ' When path is a file, GetFiles and GetDirectories throw, and both blocks end in their
        ' empty Catch handlers.
        Try
            Dim files() As String
            files = System.IO.Directory.GetFiles(path)
            Dim fi As System.IO.FileInfo
            For Each filewhole In files
                fi = New System.IO.FileInfo(filewhole)
                If (AttrValue > 0) Then
                    If ((fi.Attributes And AttrValue) = 0) Then
                        fi.Attributes = fi.Attributes + AttrValue
                    End If
                Else
                    If ((fi.Attributes And (AttrValue * -1)) <> 0) Then
                        fi.Attributes = fi.Attributes + AttrValue
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        ' An exception while setting a subfolder's attributes ends this loop for the remaining
        ' subfolders.
        Dim dirwhole As String
        Try
            Dim di As System.IO.DirectoryInfo
            Dim dirs() As String
            dirs = System.IO.Directory.GetDirectories(path)
            For Each dirwhole In dirs
                di = New System.IO.DirectoryInfo(dirwhole)
                If (AttrValue > 0) Then
                    If ((di.Attributes And AttrValue) = 0) Then
                        di.Attributes = di.Attributes + AttrValue
                    End If
                Else
                    If ((di.Attributes And (AttrValue * -1)) <> 0) Then
                        di.Attributes = di.Attributes + AttrValue
                    End If
                End If
                SetAttrib(path & "\" & GetName(dirwhole), AttrValue)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Empties a folder but keeps the folder itself; a missing folder is a no-op. Errors are not
    ''' caught here, so the first failed delete stops the loop and reaches the caller.
    ''' </summary>
    Public Sub ClearFolder(ByRef Path As String)
        If (System.IO.Directory.Exists(Path)) Then
            Dim files() As String = System.IO.Directory.GetFiles(Path)
            For Each filewhole As String In files
                DeleteFile(filewhole)
            Next
            Dim dirs() As String = System.IO.Directory.GetDirectories(Path)
            For Each dirwhole As String In dirs
                DeleteFolder(dirwhole)
            Next
        End If
    End Sub

    ''' <summary>
    ''' First clears FileAttributes.ReadOnly (value 1) through the whole tree, because
    ''' Directory.Delete and File.Delete throw on read-only items.
    ''' </summary>
    Public Sub DeleteFolder(ByRef Path As String)
        SetAttrib(Path, -1)
        System.IO.Directory.Delete(Path, True)
    End Sub

    ''' <summary>
    ''' Same order as DeleteFolder. SetAttrib handles a file path by changing the file itself.
    ''' </summary>
    Public Sub DeleteFile(ByRef Path As String)
        SetAttrib(Path, -1)
        System.IO.File.Delete(Path)
    End Sub

    ''' <summary>
    ''' Copies a folder tree. Only when destPath does not exist yet is it created and given copies
    ''' of the streams that NTFS.FileStreams lists for the source folder itself; an existing
    ''' destination keeps its own. Files are then copied with OverWrite passed to File.Copy, which
    ''' throws when a target exists and OverWrite is False. Each subfolder is then copied by
    ''' recursion.
    ''' </summary>
    Public Sub CopyFolder(ByRef sourcePath As String, ByRef destPath As String, ByVal OverWrite As Boolean)
        Dim fDest2 As System.IO.FileStream
        Dim fss As System.IO.FileStream
        Dim sourceFile As String
        If Not System.IO.Directory.Exists(destPath) Then
            GoodCreateDirectory(destPath, 0)
            Try
                ' Stream copying is best effort: any failure here is swallowed, and the file copy
                ' below still runs.
                Dim f As New NTFS.FileStreams(sourcePath)
                If f.Count > 0 Then
                    Dim f2 As New NTFS.FileStreams(destPath)
                    For Each strm As NTFS.StreamInfo In f
                        Try
                            fss = f(strm.Name).Open(System.IO.FileMode.Open, System.IO.FileAccess.Read)
                            ' Each stream is read whole into memory. The array spans Length bytes
                            ' and is empty for an empty stream.
                            Dim data(fss.Length - 1) As Byte
                            fss.Read(data, 0, fss.Length)
                            Try
                                f2.Add(strm.Name)
                                fDest2 = f2(strm.Name).Open(System.IO.FileMode.Create, System.IO.FileAccess.Write)
                                fDest2.Write(data, 0, data.Length)
                                fDest2.SetLength(data.Length)
                            Catch ex As Exception
                            Finally
                                If Not fDest2 Is Nothing Then fDest2.Close()
                            End Try
                        Catch ex As Exception
                        Finally
                            If Not fss Is Nothing Then fss.Close()
                        End Try
                    Next
                End If
            Catch ex As Exception
            End Try
        End If
        Dim files() As String = System.IO.Directory.GetFiles(sourcePath)
        If files.Length <> 0 Then
            For Each sourceFile In files
                Dim destFile As String
                destFile = System.IO.Path.Combine(destPath, System.IO.Path.GetFileName(sourceFile))
                ' Files are copied before subfolders are visited. An exception from File.Copy is
                ' not caught, so it stops the copy partway through.
                System.IO.File.Copy(sourceFile, destFile, OverWrite)
            Next
        End If
        Dim dirs() As String = System.IO.Directory.GetDirectories(sourcePath)
        If dirs.Length <> 0 Then
            For Each sourceDir As String In dirs
                Dim destDir As String
                destDir = System.IO.Path.Combine(destPath, System.IO.Path.GetFileName(sourceDir))
                CopyFolder(sourceDir, destDir, OverWrite)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps a local file path to a direct download path using two "|"-separated lists paired by
    ''' position: LOCALPATHS holds prefixes and VIRTUALPATHS their replacements. DIRECTInd reports
    ''' whether a mapping was found and the mapped path is returned; "" with False means none
    ''' applies.
    ''' </summary>
    Public Function AnalysDownloadType(ByVal LocalPath As String, ByVal Type As String, ByVal LOCALPATHS As String, ByVal VIRTUALPATHS As String, ByVal ReplaceBackSlash As Boolean, ByRef DIRECTInd As Boolean) As String
        ' Type "SCRIPT" turns mapping off, whatever the lists hold.
        If (Type = "SCRIPT") Then
            DIRECTInd = False
            Return ("")
        End If

        ' VIRTUALPATHS needs an entry at the same index as each LOCALPATHS entry that can match.
        Dim localpathsAr() As String = Split(LOCALPATHS, "|")
        Dim virtualpathsAr() As String = Split(VIRTUALPATHS, "|")
        Dim upper As Integer = UBound(localpathsAr, 1)
        Dim tempname As String
        Dim count As Integer
        tempname = (LocalPath.ToUpper())
        For count = 0 To upper
            ' Prefixes are compared ignoring case and the first match in list order wins, so a
            ' longer prefix must come before a shorter one it begins with. An empty entry matches
            ' every path, and an empty LOCALPATHS yields exactly such an entry.
            If (tempname.StartsWith(localpathsAr(count).ToUpper())) Then
                DIRECTInd = True
                ' Example: LOCALPATHS "D:\Files", VIRTUALPATHS "/files", path "d:\files\a\b.txt".
                ' Removing 8 characters leaves "\a\b.txt", inserting gives "/files\a\b.txt", and
                ' the replace gives "/files/a/b.txt". The remainder keeps the original case of
                ' LocalPath.
                If (ReplaceBackSlash) Then
                    Return (LocalPath.Remove(0, localpathsAr(count).Length).Insert(0, virtualpathsAr(count)).Replace("\", "/"))
                Else
                    Return (LocalPath.Remove(0, localpathsAr(count).Length).Insert(0, virtualpathsAr(count)))
                End If
            End If
        Next
        DIRECTInd = False
        Return ("")
    End Function

    ''' <summary>
    ''' True when the session holds the administrator's name and password, as the administration
    ''' pages store them. Their postback handlers check it too: a postback runs them whatever
    ''' Page_Load showed.
    ''' </summary>
    Public Function AdminLoggedOn(ByVal Session As System.Web.SessionState.HttpSessionState) As Boolean
        ' VB string comparison treats a missing session value (Nothing) as "", so a session
        ' without a stored name fails the first test. Name and password are each compared ignoring
        ' case.
        Return Session("SK_ADMIN_PANEL_NAME") <> "" And UCase(Session("SK_ADMIN_PANEL_NAME")) = UCase(ADMINNAME) And UCase(Session("SK_ADMIN_PANEL_PASSWORD")) = UCase(ADMINPASSWORD)
    End Function

    ''' <summary>
    ''' Strips parent-directory sequences from a relative path. The passes repeat until the text
    ''' stops changing, so sequences that form only after an earlier removal are removed too.
    ''' Example: in "..\..\x", removing "\.." gives "..\x", and removing "..\" then gives "x".
    ''' </summary>
    Public Function DeleteDangerouseRoots(ByVal path As String) As String
        If (path <> "") Then
            Dim sb As New System.Text.StringBuilder(path)
            Dim prev As String
            Do
                prev = sb.ToString()
                sb.Replace("\..", "")
                sb.Replace("../", "")
                sb.Replace("..\", "")
                sb.Replace("/..", "")
                ' A path that is exactly ".." is cleared. A ".." inside a name, as in "a..b", is
                ' kept, since only the four separator forms are removed.
                If sb.ToString() = ".." Then sb.Length = 0
            Loop While sb.ToString() <> prev
            Return (sb.ToString())
        End If
        Return ("")
    End Function

    ''' <summary>
    ''' Appends one trailing backslash when missing: "c:\x" gives "c:\x\". A path already ending in
    ''' one is returned as is.
    ''' </summary>
    Public Function CorrectPath(ByVal path As String) As String
        If Not path.EndsWith("\") Then
            Return (path + "\")
        End If
        Return (path)
    End Function

    ''' <summary>
    ''' Removes exactly one trailing backslash: "c:\" gives "c:", and a path ending in two
    ''' backslashes keeps one.
    ''' </summary>
    Public Function DisCorrectPath(ByVal path As String) As String
        If path.EndsWith("\") Then
            Return (path.Substring(0, path.Length - 1))
        End If
        Return (path)
    End Function

    ''' <summary>
    ''' The CorrectPath and DisCorrectPath pair again, for URL paths ending in "/".
    ''' </summary>
    Public Function HTTPCorrectPath(ByVal path As String) As String
        If Not path.EndsWith("/") Then
            Return (path + "/")
        End If
        Return (path)
    End Function

    Public Function HTTPDisCorrectPath(ByVal path As String) As String
        If path.EndsWith("/") Then
            Return (path.Substring(0, path.Length - 1))
        End If
        Return (path)
    End Function

    ''' <summary>
    ''' Renders a Boolean as a lower-case JavaScript literal for embedding in script markup.
    ''' </summary>
    Public Function ASPBooleantoJava(ByVal value As Boolean) As String
        If (value) Then
            Return ("true")
        Else
            Return ("false")
        End If
    End Function

    ''' <summary>
    ''' CBool accepts "True" or "False" in any case and numeric text, where any nonzero number is
    ''' true. Other text throws InvalidCastException.
    ''' </summary>
    Public Function ASPBooleantoJava(ByVal value As String) As String
        If (CBool(value)) Then
            Return ("true")
        Else
            Return ("false")
        End If
    End Function

    ''' <summary>
    ''' Splits str into pieces of partlength characters joined by delimeter, the last piece holding
    ''' the remainder. Example: ("abcdefg", 3, "-") gives "abc-def-g", and ("abcdef", 3, "-") gives
    ''' "abc-def" with no trailing delimiter. A str no longer than partlength comes back unchanged.
    ''' </summary>
    Public Function PartsString(ByVal str As String, ByVal partlength As Integer, ByVal delimeter As String) As String
        If (str Is Nothing) Then Return ("")
        Dim len As Integer = str.Length
        If (partlength >= len) Then
            Return (str)
        End If
        Dim i As Integer
        ' The bound is len/partlength - 1 rounded to an Integer. The break below stops before the
        ' piece that reaches the end, and the final Substring then takes that piece from i. For
        ' "abcdef" and 3: i=0 adds "abc-", and at i=1 3+3 reaches 6, so the loop breaks and "def"
        ' is appended.
        For i = 0 To CType(len / partlength - 1, Integer)
            If (i * partlength + partlength >= len) Then
                Exit For
            End If
            ' PartsString starts as Nothing, which concatenation treats as an empty string.
            PartsString = PartsString & str.Substring(i * partlength, partlength) & delimeter
        Next
        PartsString = PartsString + str.Substring(i * partlength, len - i * partlength)
    End Function

    Public Function IsTrialNumber(ByVal key As String) As Boolean
        'returns true if key is licence (trial)

        If (key = "") Then
            Return (True)
        End If
        Dim tmp As String = ""
        Dim key2 As Long
        Dim ind As Boolean
        Dim count As Integer
        Dim cind As String = ""
        count = 0
        ind = False
        Try
            ' Each pass reads one digit d at count, skips d+1 characters, appends the character
            ' found there to tmp and moves one past it. The walk ends only when count lands
            ' exactly on the key's length.
            While ind = False
                ' A jump past the end makes Substring throw ArgumentOutOfRangeException, and a
                ' non-digit makes the Integer conversion throw. Both reach the Catch, which
                ' returns True.
                cind = key.Substring(count, 1)
                count += (CType(cind, Integer) + 1)
                tmp = tmp + key.Substring(count, 1)
                count += 1
                If (count = key.Length) Then
                    ind = True
                End If
            End While
            ' The picked characters must parse as a number in Long range; otherwise CType throws,
            ' which also ends in True.
            key2 = CType(tmp, Long)
            ' Only multiples of 536 go on. The arithmetic below splits the value into the parts
            ' held in i, mon and day, and a part outside its range returns True.
            If ((key2 Mod 536) <> 0) Then
                Return (True)
            End If
            key2 = key2 / 536
            Dim i As Integer = Int(key2 / 536) + 2005
            key2 = key2 - (i - 2005) * 536
            Dim mon As Integer = Int(key2 / 32)
            key2 = key2 - mon * 32
            Dim day As Integer = key2
            If (day > 31) Then
                Return (True)
            End If
            If (mon > 12) Then
                Return (True)
            End If
            If ((i < 2000) Or (i > 2050)) Then
                Return (True)
            End If
            ' False results only when every check above has passed.
            Return (False)
        Catch ex As Exception
            Return (True)
        End Try
    End Function

    ''' <summary>
    ''' True only for keys of at least four characters that begin with "AD" in any case: "ad12"
    ''' gives True and "AD1" gives False.
    ''' </summary>
    Public Function IsAD(ByVal key As String) As Boolean
        If key = "" Then Return False
        If key.Length < 4 Then Return False
        If String.Compare(key.Substring(0, 2), "AD", True) = 0 Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Accepts "TRUE", "YES" or "1" in any case. Any other text, "" and Nothing included, gives
    ''' False.
    ''' </summary>
    Public Function StrToBln(ByVal str As String) As Boolean
        If (String.Compare(str, "TRUE", True) = 0) Then
            Return True
        End If
        If (String.Compare(str, "YES", True) = 0) Then
            Return True
        End If
        If (String.Compare(str, "1", True) = 0) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lists the FileAttributes names whose bits are set in attrib, each preceded by a space. For
    ''' example, 33 yields the names ReadOnly and Archive, as " ReadOnly Archive". An attrib of 0
    ''' gives "".
    ''' </summary>
    Public Function GetAttribStr(ByVal attrib As Integer) As String
        Dim fie As System.Reflection.FieldInfo
        Dim fis() As System.Reflection.FieldInfo = GetType(System.IO.FileAttributes).GetFields()
        Dim name As String
        Dim attribValue As Integer
        Dim res As String = ""
        For Each fie In fis
            ' IsLiteral keeps the enum's named constants and skips its instance field value__,
            ' which is no flag.
            If (fie.IsLiteral) Then
                name = fie.Name
                ' The boxed enum constant converts to Integer so it can be tested against attrib
                ' with And.
                attribValue = fie.GetValue(Nothing)
                If ((attrib And attribValue) <> 0) Then
                    res += " " + name
                End If
            End If
        Next
        Return (res)
    End Function

    ''' <summary>
    ''' The part after the last backslash or slash (Mono joins listed names to "c:\x\" with a slash:
    ''' "c:\x\/y.txt"). Example: "c:\x\y.txt" gives "y.txt". With no separator the whole string is
    ''' returned.
    ''' </summary>
    Public Function GetName(ByVal Path As String) As String
        If (Path.IndexOf("\") <> -1) Then
            ' With mixed separators, whichever of the last backslash and the last slash comes
            ' later decides where the name starts. InStrRev positions are 1-based, so Mid starts
            ' just after that separator.
            Return (Mid(Path, Math.Max(InStrRev(Path, "\", -1, CompareMethod.Binary), InStrRev(Path, "/", -1, CompareMethod.Binary)) + 1))
        Else
            ' Only forward slashes: "a/b/c" gives "c".
            If (Path.IndexOf("/") <> -1) Then
                Return (Mid(Path, InStrRev(Path, "/", -1, CompareMethod.Binary) + 1))
            Else
                Return (Path)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the text up to and including the last separator: "c:\x\y.txt" gives "c:\x\". Any
    ''' backslash takes precedence over slashes. With no separator InStrRev gives 0 and the result
    ''' is "".
    ''' </summary>
    Public Function GetDir(ByVal Path As String) As String
        If (Path.IndexOf("\") <> -1) Then
            Return (Left(Path, InStrRev(Path, "\", -1, CompareMethod.Binary)))
        Else
            Return (Left(Path, InStrRev(Path, "/", -1, CompareMethod.Binary)))
        End If
    End Function

    ''' <summary>
    ''' Upper-cased text after the last dot: "a.tar.gz" gives "GZ". A name ending in a dot and a
    ''' name with no dot both give "".
    ''' </summary>
    Public Function GetExt(ByVal Name As String) As String
        If (Name.IndexOf(".") <> -1) Then
            Return (UCase(Mid(Name, InStrRev(Name, ".", -1, CompareMethod.Binary) + 1)))
        End If
        Return ("")
    End Function

    ''' <summary>
    ''' Escapes text for a quoted JavaScript string. Nothing and "" both give "", since VB compares
    ''' Nothing equal to "".
    ''' </summary>
    Public Function JavaFormat(ByVal str As String) As String
        If (str <> "") Then
            Dim sb As New System.Text.StringBuilder(str)
            ' Backslashes are doubled first, so the backslashes added by the later escapes are not
            ' doubled again: "a'b" becomes "a\'b".
            sb.Replace("\", "\\")
            sb.Replace("'", "\'")
            sb.Replace("(", "\(")
            sb.Replace(")", "\)")
            sb.Replace("""", "\""")
            sb.Replace("+", "\+")
            ' CRLF is replaced before lone LF and CR, so a Windows line break becomes one \n
            ' rather than two.
            sb.Replace(ChrW(13) & ChrW(10), "\n")
            sb.Replace(ChrW(10), "\n")
            sb.Replace(ChrW(13), "\n")
            Return (sb.ToString())
        Else
            Return ("")
        End If
    End Function

    ''' <summary>
    ''' Formats a byte count as HTML text with a non-breaking space before the unit. Examples: 500
    ''' gives "500&amp;nbsp;b", 2048 gives "2&amp;nbsp;KB", 2000000 gives "1.91&amp;nbsp;MB",
    ''' 5000000 gives "4.8&amp;nbsp;MB" and 20000000 gives "19&amp;nbsp;MB". A negative size gives
    ''' "Unknown".
    ''' </summary>
    Public Function FormatSize(ByVal size As Double) As String
        ' The switch to MB uses 1024*1024, while the decimal-place steps use 3 and 10 million in
        ' decimal units. The value printed is always divided by 1024*1024.
        If (size > (1024 * 1024)) Then
            If (size > (1000 * 1000 * 10)) Then
                Return (FormatNumber(size / (1024.0 * 1024.0), 0, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) + "&nbsp;MB")
            Else
                If (size > (1000 * 1000 * 3)) Then
                    Return (FormatNumber(size / (1024.0 * 1024.0), 1, TriState.False, TriState.UseDefault, TriState.UseDefault) + "&nbsp;MB")
                Else
                    Return (FormatNumber(size / (1024.0 * 1024.0), 2, TriState.False, TriState.UseDefault, TriState.UseDefault) + "&nbsp;MB")
                End If
            End If
        Else
            ' Between 1 KB and 1 MB, whole kilobytes rounded down: 2047 gives "1&nbsp;KB". Exactly
            ' 1048576 also lands here, as "1024&nbsp;KB".
            If (size > 1024) Then
                Return (CStr(Int(size / 1024)) + "&nbsp;KB")
            Else
                ' Sizes up to 1024 print in bytes as they are, so 1024 itself gives "1024&nbsp;b".
                If (size >= 0) Then
                    Return (CStr(size) + "&nbsp;b")
                Else
                    Return ("Unknown")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Separator to place between a folder path and a name: joining "" and "a" gives "a", while "x"
    ''' and "a" give "x\a".
    ''' </summary>
    Public Function SlForDir(ByVal Dir As String) As String
        If (Dir = "") Then
            Return ("")
        Else
            Return ("\")
        End If
    End Function

    ''' <summary>
    ''' True when the file's extension appears in the semicolon-separated list, ignoring case:
    ''' "exe;bat" with "run.EXE" gives True. Entries must be bare extensions, with no dot or spaces,
    ''' because each is compared whole. A file without an extension, or an empty list, gives False.
    ''' </summary>
    Public Function IsUnuploaded(ByVal file As String, ByVal UNUPLOADEDstr As String) As Boolean
        Dim ext As String = GetExt(file)
        If (ext = "" Or UNUPLOADEDstr = "") Then
            Return (False)
        End If
        Dim item As String
        Dim BadExts() As String = Split(UNUPLOADEDstr, ";")
        For Each item In BadExts
            If (UCase(item) = ext) Then
                Return (True)
            End If
        Next
        Return (False)
    End Function

    ''' <summary>
    ''' Converts a size setting to bytes. "NO", "NONE", "NOT", "" and "0" mean 0.
    ''' </summary>
    Public Function StrSizetoDouble(ByVal value As String) As Double
        If (String.Compare(value, "NO", True) = 0) Then
            Return 0
        End If
        If (String.Compare(value, "NONE", True) = 0) Then
            Return 0
        End If
        If (String.Compare(value, "NOT", True) = 0) Then
            Return 0
        End If
        If (String.Compare(value, "", True) = 0) Then
            Return 0
        End If
        If (String.Compare(value, "0", True) = 0) Then
            Return 0
        End If
        ' Any other value needs a number followed by a two-letter unit, so at least three
        ' characters.
        If (value.Length < 3) Then
            Throw New SystemException("Wrong format of value '" + value + "'")
        End If
        ' The last two characters name the unit, matched ignoring case: "10MB" gives 10485760,
        ' "512kb" gives 524288 and "300BY" gives 300. Double.Parse follows the current culture, so
        ' the decimal separator depends on the server's locale.
        Dim ext As String = value.Substring(value.Length - 2, 2).ToUpper
        Dim sizestr As String = value.Substring(0, value.Length - 2)
        Select Case ext
            Case "MB"
                Return (Double.Parse(sizestr) * 1024 * 1024)
            Case "KB"
                Return (Double.Parse(sizestr) * 1024)
            Case "BY"
                Return (Double.Parse(sizestr))
            Case Else
                Throw New SystemException("Wrong format of value '" + value + "'")
        End Select
    End Function

    ''' <summary>
    ''' Says whether a listing entry is a file or a folder.
    ''' </summary>
    Public Enum FileFoldType
        FILE_TYPE = 0
        FOLDER_TYPE = 1
    End Enum

    ''' <summary>
    ''' READ and WRITE are separate bits tested with And, so an Access of 3 grants both.
    ''' </summary>
    Public Enum AccessType
        NONE = 0
        READ = 1
        WRITE = 2
    End Enum

    Public Enum DirectAccessType
        DonUseDirectAccess = 0
        ByLocation = 1
        ByName = 2
        ByIndex = 3
    End Enum

    ''' <summary>
    ''' One name/value pair of a user's settings list. It is held by reference, so changes made
    ''' through SaveSettingsValue show in the list.
    ''' </summary>
    Public Class UserSetting
        Public Name As String = ""
        Public Value As String = ""
        Public Sub New(ByRef InpName As String, ByRef InpValue As String)
            Name = InpName
            Value = InpValue
        End Sub
    End Class

    ''' <summary>
    ''' One log entry whose fields match the columns of the XMLLogsData template.
    ''' </summary>
    Public Class Log
        Sub New(ByVal inpTime As String, ByVal inpUser As String, ByVal inpAction As String, ByVal inpParameters As String)
            Time = inpTime
            User = inpUser
            Action = inpAction
            Parameters = inpParameters
        End Sub
        Public Time As String
        Public User As String
        Public Action As String
        Public Parameters As String
    End Class

    Public Class WindowSettings
        Public ShowMenubar As String = "yes"
        Public ShowToolbar As String = "yes"
        Public ShowLocation As String = "yes"
        Public ShowStatus As String = "yes"
    End Class

    Public Class SessionInfo
        Public [User] As String
        Public Time As Date
        Public SessionID As String
    End Class

    Public Class ImageExt
        Public Ext As String
        Public Image As String
        Public Type As String
    End Class

    Public Class Theme
        Public Name As String
        Public Folder As String
    End Class

    ''' <summary>
    ''' One root folder with its permission flags. SetColumns sets CanReadProperties and
    ''' CanAddProperties to True on the session's current folder from its Properties entries, but
    ''' never sets them back to False.
    ''' </summary>
    Public Class folder
        Public Location As String
        Public folderName As String
        Public Description As String = ""
        Public Quota As Double = 0
        Public CanModify As Boolean = True
        Public CanUpload As Boolean = True
        Public CanZip As Boolean = True
        Public CanUnzip As Boolean = True
        Public CanSetAttrib As Boolean = True
        Public CanAddProperties As Boolean = False
        Public CanReadProperties As Boolean = False
        Public Maxfilesize As Double = 0
        Public Unuploaded As String = ""
        Public Properties As New ArrayList()
    End Class

    ''' <summary>
    ''' A column of the file list: header text, visibility, width, colour and alignment.
    ''' </summary>
    Public Class ShowColumn
        Sub New()
        End Sub
        Sub New(ByVal nm As String)
            Name = nm
        End Sub
        ''' <summary>
        ''' Columns are equal when their names match ignoring case. obj is read late-bound, so it
        ''' must have a Name member.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Return (String.Compare(Name, obj.Name, True) = 0)
        End Function
        Public Overloads Function Equals(ByVal obj As String) As Boolean
            If (obj.GetType Is GetType(String)) Then
                Return (String.Compare(Name, obj, True) = 0)
            End If
        End Function
        Public Name As String
        Public Show As Boolean
        Public Width As Integer
        Public Color As String
        Public Align As String
    End Class

    Public Class FileFoldInfo
        Public Ext As String
        Public Name As String
        Public Columns As New ArrayList()
        Public Itemtype As Main.FileFoldType
        Public Attribs As Integer
    End Class

    ''' <summary>
    ''' A folder's access to one custom property. Access holds AccessType bits and starts at NONE
    ''' (0) with the name-only constructor. Equality is by name ignoring case, as in ShowColumn.
    ''' </summary>
    Public Class PropertyAccess
        Sub New()
        End Sub
        Sub New(ByVal nm As String)
            Name = nm
            Access = 0
        End Sub
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Return (String.Compare(Name, obj.Name, True) = 0)
        End Function
        Public Access As Integer
        Public Name As String = ""
    End Class

    ''' <summary>
    ''' Definition of a custom property. SetColumns reads ColumnWidth as numeric text, ColumnDisplay
    ''' through StrToBln, and Color and Align as given.
    ''' </summary>
    Public Class CustomProperty
        Public Name As String = ""
        Public Description As String = ""
        Public Type As String = ""
        Public Maxlength As Integer = 0
        Public Items As String() = Nothing
        Public RegularExpression As String = ""
        Public Color As String
        Public Align As String
        Public ColumnWidth As String
        Public ColumnDisplay As String
    End Class

    ''' <summary>
    ''' A named property value held as a string, a date or a number, whichever constructor filled
    ''' it.
    ''' </summary>
    Public Class PropertyItem
        Public Name As String = ""
        Private _Int As Long
        Private _Date As DateTime
        Private _String As String
        Public Property Value() As Object
            Get
                ' Precedence is string, then date, then number. The default Date and a Long of 0
                ' count as unset, so an item built with 0 or with Date's default value yields
                ' Nothing.
                If _String IsNot Nothing Then
                    Return _String
                End If
                If _Date <> CType(Nothing, Date) Then
                    Return _Date
                End If
                If _Int <> Nothing Then
                    Return _Int
                End If
                Return Nothing
            End Get
            Set(ByVal value As Object)

            End Set
        End Property

        Public Sub New(ByRef ItemName As String, ByRef Value As String)
            Name = ItemName
            _String = Value
        End Sub

        Public Sub New(ByRef ItemName As String, ByVal Value As Long)
            Name = ItemName
            _Int = Value
        End Sub

        Public Sub New(ByRef ItemName As String, ByVal Value As Date)
            Name = ItemName
            _Date = Value
        End Sub
    End Class

    ''' <summary>
    ''' Builds the file-list columns for the session. It reads saved widths and visibility and
    ''' stores defaults through AddColumn, and it may set the current folder's property flags. The
    ''' language object in the session supplies header text, and the current folder object supplies
    ''' the property list.
    ''' </summary>
    Public Function SetColumns(ByRef Session As System.Web.SessionState.HttpSessionState) As ArrayList
        Dim col As ArrayList = New ArrayList
        ' The four system columns and their defaults: size and modified date shown, created and
        ' accessed dates hidden. The values 1 and 0 convert to Boolean.
        col.Add(AddColumn(Session, Session(SK_LANGUAGE).GetText("COMMON", "SIZE"), "SystemSize", 46, "#CC3333", 1, "right"))
        col.Add(AddColumn(Session, Session(SK_LANGUAGE).GetText("COMMON", "DATE_MODIFIED"), "SystemDM", 100, "#666600", 1, "left"))
        col.Add(AddColumn(Session, Session(SK_LANGUAGE).GetText("COMMON", "DATE_CREATED"), "SystemDC", 100, "#291C18", 0, "left"))
        col.Add(AddColumn(Session, Session(SK_LANGUAGE).GetText("COMMON", "DATE_ACCESSED"), "SystemDA", 100, "#291C18", 0, "left"))
        If USE_ADVANCED_PROPERTIES Then
            Dim prop As Main.PropertyAccess
            For Each prop In Session(SK_CURRENT_FOLDER).Properties()
                ' One "all properties" column is added if any property is readable. The GoTo
                ' leaves the loop after the first such property, so the column appears once.
                If (prop.Access And Main.AccessType.READ) Then
                    Session(SK_CURRENT_FOLDER).CanReadProperties = True
                    col.Add(AddColumn(Session, Session(SK_LANGUAGE).GetText("COMMON", "ALL_PROPERTIES"), "SystemCP", 100, "#291C18", 1, "left"))
                    GoTo lbl
                End If
            Next
lbl:
            ' CanAddProperties becomes True when any property grants WRITE.
            For Each prop In Session(SK_CURRENT_FOLDER).Properties()
                If (prop.Access And Main.AccessType.WRITE) Then
                    Session(SK_CURRENT_FOLDER).CanAddProperties = True
                    Exit For
                End If
            Next
            ' One column per folder property, named by the property itself. Display defaults come
            ' from the matching CustomProperty, otherwise width 100, black, left-aligned and
            ' hidden.
            For Each prop In Session(SK_CURRENT_FOLDER).Properties()
                Dim width As Integer = 100
                Dim color As String = "#000000"
                Dim align As String = "left"
                Dim display As Boolean = False
                Dim pr As Main.CustomProperty
                ' The scan does not stop on a match, so with duplicate names the last definition
                ' wins.
                For Each pr In Main.CustomProperties
                    If (pr.Name = prop.Name) Then
                        If IsNumeric(pr.ColumnWidth) Then
                            width = CInt(pr.ColumnWidth)
                        End If
                        color = pr.Color
                        align = pr.Align
                        display = Main.StrToBln(pr.ColumnDisplay)
                    End If

                Next
                col.Add(AddColumn(Session, prop.Name, prop.Name, width, color, display, align))
            Next
        End If
        Return (col)
    End Function

    ''' <summary>
    ''' Builds one column. Name is the header text and SettingsName is the key under which width and
    ''' visibility persist in the session settings, so a change of language keeps the saved values.
    ''' </summary>
    Public Function AddColumn(ByRef Session As System.Web.SessionState.HttpSessionState, ByRef Name As String, ByRef SettingsName As String, ByVal DefWidth As Integer, ByVal DefColor As String, ByVal DefShow As Boolean, ByVal DefAlign As String) As Main.ShowColumn
        Dim col As New Main.ShowColumn(Name)
        Dim tempValueStr As String
        tempValueStr = GetSettingsValue(Session(SK_SETTINGS), SettingsName + "_width")
        ' A missing or non-numeric stored width falls back to the default, which is written back
        ' so the next read finds it. SystemSize with nothing stored gets 46 and stores "46".
        If (IsNumeric(tempValueStr) = False) Then
            col.Width = DefWidth
            SaveSettingsValue(Session(SK_SETTINGS), SettingsName + "_width", DefWidth)
        Else
            col.Width = CInt(tempValueStr)
        End If
        col.Color = DefColor
        ' Visibility is stored as exactly "0" or "1". Any other value, "" included, is replaced by
        ' the default and that default is stored.
        tempValueStr = GetSettingsValue(Session(SK_SETTINGS), SettingsName + "_checked")
        If (tempValueStr <> "0" And tempValueStr <> "1") Then
            col.Show = DefShow
            SaveSettingsValue(Session(SK_SETTINGS), SettingsName + "_checked", IIf(DefShow, "1", "0"))
        Else
            col.Show = Main.StrToBln(tempValueStr)
        End If
        ' Colour and alignment always come from the defaults passed in; only width and visibility
        ' persist.
        col.Align = DefAlign
        Return (col)
    End Function

    ''' <summary>
    ''' Maps a zip library's extraction result code to a message. 0 gives "", and a code with no
    ''' case returns Nothing, the default value of a String function.
    ''' </summary>
    Public Function UnZipErrorMessage(ByVal code As Integer) As String
        Select Case code
            Case 0
                Return ("")
            Case 2
                Return ("Unexpected end of ZIP file - The ZIP file may be corrupted, you tried to extract more data than was found for the specified item in the ZIP file. ")
            Case 3
                Return ("ZIP file structure invalid - The internal organization of the ZIP file has been damaged. Try fixing the ZIP file. Be sure to make a backup copy first. ")
            Case 4
                Return ("Out of memory - Too many Applications running. Close some Applications and try again. ")
            Case 5
                Return ("Out of memory - Too many Applications running, Close some Applications and try again. ")
            Case 9
                Return ("File not found - You may have forgotten to provide a full path with drive letter, path, etc. or the ZIP file could not be opened because it is locked by another Application or the directory permissions are too restrictive. ")
            Case 11
                Return ("No files to test, extract, etc. - The filespec does not match precisely any items that are in the ZIP file. This may be because you forgot to set the RecurseFlag property to True or you made an error in specifying the list of items in the Filespec property. ")
            Case 12
                Return ("This error occurs when you specify a Destination that is the same as the drive on which the ZIP file is located. Since you may be removing the media, you can't extract to the same volume. This may also be caused when you set the current directory to the same drive as the one containing the ZIP file and you try to extract to a UNC based path which has no corresponding drive letter. ")
            Case 25
                Return ("The index value you specified does not fall within the range of expected values. Remember, the range of index values can change based on the UnZipSubOptions setting for USO_IGNORELONGNAMES. ")
            Case 28          'dynazip.net 2.5.1
                Return ("Access is denied. May be you have no permissions or trying to everwrite file that has Read-only attribute.")
            Case 29
                Return ("Error opening archive - The ZIP file that you specified could be found but is locked or unavailable. Perhaps the SECURITY permissions are restricting access to the ZIP file, or the directory that contains the file is locked or restricted. ")
            Case 39
                Return ("Bad CRC - When a file is zipped, an internal CRC calculation is made for the file's data. When the item is extracted, the same CRC calculation is performed. If the data hAs changed or become corrupted Then the original CRC value will not match the currently calculated CRC value. This indicates a data problem and the extracted file should be suspect. ")
            Case 40
                Return ("Application canceled operation - The user has canceled the extraction operation or there is a coding error in the MajorStatus, MinorStatus or MessageCallback Event Procedures. ")
            Case 41
                Return ("File skipped, encrypted - The file you are attempting to extract is encrypted. Either the password is incorrect or was not provided. Recheck the password. ")
            Case 42
                Return ("File skipped, unknown compression method - The ZIP file is incompatible with the PKWARE 2.04g standard. ")
            Case 44
                Return ("Bad or missing decrypt code - The file you are attempting to extract is encrypted. Either the password is incorrect or was not provided. Recheck the password. ")
            Case 45
                Return ("Busy, can't enter now - You tried to initiate another unzip action within the same thread of execution before the last operation completes. This could happen if your program tries to unzip from within one of the event handlers. ")
            Case 46
                Return ("Can't extract a Volume label item - The ZIP file contains a Volume label, however when an extraction of the Volume label occurred it could not written to the media. ")
            Case 47
                Return ("Bad command structure - You have specified an inappropriate combination of properties or have omitted a property setting that is required for a particular operation. ")
            Case 48
                Return ("Operation canceled - User canceled through one of DynaZIP's internal operations. ")
            Case 49
                Return ("Some of items was not extracted. Check ""Overwrite existing files""")
            Case 50
                Return ("Disk full - The extraction process hAs filled the destination volume to capacity. You will need to remove some files on the target volume and unzip again. ")
        End Select
    End Function


    ''' <summary>
    ''' The same mapping for compression result codes, with the same behaviour for 0 and for
    ''' unlisted codes.
    ''' </summary>
    Public Function ZipErrorMessage(ByVal code As Integer) As String
        Select Case code
            Case 0
                Return ("")
            Case 1
                Return ("Busy, can't enter now - You tried to initiate another zip action within the same thread of execution before the last operation completes. This could happen if your program tries to zip from within one of the event handlers. ")
            Case 2
                Return ("Unexpected end of ZIP file - When you add to an existing ZIP file, the original ZIP file contents are tested AND intersecting item entries are removed so they can be replaced with new data. If the existing ZIP file is corrupted, Then the process of copying existing entries could fail As DynaZIP tries to extract more data than was found for the specified item in the ZIP file. ")
            Case 3
                Return ("ZIP file structure invalid - The internal organization of the existing ZIP file has been damaged. Try fixing the ZIP file. Be sure to make a backup copy first. ")
            Case 4
                Return ("Out of memory - Too many Applications running. Close some Applications AND try again. ")
            Case 5
                Return ("Internal logic error – Contact Inner Media Technical Support immediately if this error occurs. ")
            Case 6
                Return ("Entry too big to split - This error will never occur. It is documented for backward compatibility only. ")
            Case 7
                Return ("Invalid comment format - The comment size is too large or not properly formatted for use in a ZIP file. Comments must be less than 64K in length. ")
            Case 8
                Return ("ZIP file invalid or insufficient memory - While testing the ZIP file, an internal error occurred. Try fixing the ZIP file. Be sure to make a backup copy first. ")
            Case 9
                Return ("Application canceled operation - The user has canceled the zip operation. This can also be caused by a coding error in the MajorStatus, MinorStatus or MessageCallback events. If your event handlers return cancel then you may abort prematurely. ")
            Case 10
                Return ("Temporary file failure - When DynaZIP attempted to create a temporary copy of an existing ZIP file an error occurred. This error could be caused by specifying a non existant path or drive letter in the ZIPFile property. It can also be caused If the ZIPFile is target to a locked or restricted directory or to a file by the same name that is locked or restricted. Check ReadOnly attributes and the possibility of other Applications accessing the ZIP file or the directory that contains the ZIP file. ")
            Case 11
                Return ("Input file read failure - This error occurs when a file read operation is performed on a ZIP file that is locked or restricted by another process. ")
            Case 12
                Return ("Nothing to do - The ItemList that you specified doesn't match any files to be zipped. This error may be encountered If you are freshening or updating items in the ZIP file and none of the items are actually refreshed. This error may also occur if you specify the ZSO_JUST_ARCHIVED setting and none of the files to be zipped have changed. You may also get this error If you specify a date range for zipping and none of the files to be zipped are within that range. ")
            Case 13
                Return ("Missing or empty ZIP file - You have specified a ZIPFile name that does not exist. Be sure to use full paths with drive letters or UNC paths when specifying the ZIPFile name. ")
            Case 14
                Return ("Output file write failure, possible disk full - This error can occur when a file write operation is performed on a ZIP file that is locked or restricted by another process. ")
            Case 15
                Return ("Could not create ZIP file - This error can occur when the target ZIP file or the directory to contain the ZIP file is locked or restricted by another. ")
            Case 16
                Return ("Invalid combination of control parameters - You have specified an inappropriate combination of properties or have omitted a property setting that is required for a particular operation. ")
            Case 17
                Return ("Could not complete operation - At a critical point within a zip operation, the process could not complete. You should retry the same zip operation and If the problem persists contact Inner Media Technical Support immediately. ")
            Case 18
                Return ("File not found or no read permission - The ZIP file that you specified could be found but is locked or unavailable. Perhaps the SECURITY permissions are restricting access to the ZIP file or the directory that contains the file is locked or restricted. ")
            Case 19
                Return ("Media error, disk not ready, or hardware error -During a multi-volume operation, the media was found to be corrupted beyond repair or perhaps the user simply opened the drive door during a format or wipe operation. Try replacing the media. ")
            Case 20
                Return ("Invalid combination of multi-volume control parameters - Some of the Multi-Volume options are exclusive and can only be specified in certain combinations. For example you can not format and Wipe at the same time. Please refer to the DynaZIP manual for the restrictions that apply to the MultiVolumeControl property settings. ")
            Case 21
                Return ("Improper use of a multi-volume ZIP file - You tried to use a Multi-Volume ZIP file like a non-multi-volume ZIP file. For example, you can not grow an existing multi-volume ZIP file. ")
        End Select
    End Function

    ''' <summary>
    ''' Returns fixed text whose wording says it is put in a file so that a zip archive is not
    ''' empty.
    ''' </summary>
    Public Function reklama() As String
        Return ("This file was created by web file manager as file needed for emty zip archive. You can delete it.")
    End Function


End Module
