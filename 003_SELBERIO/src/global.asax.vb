' Sets up and maintains the web application's shared state in the shared fields of Main, driven by
' the ASP.NET application and session events. Application_Start must run first: it copies
' web.config settings into Main, checks them, creates the working folders, writes template XML
' files that do not exist yet, and loads icons, custom properties, themes and viewable types from
' Data\properties.xml. Session_Start and Session_End keep the shared Main.Sessions list under its
' lock and trim the temp folder. At session end, the session's log entries are appended to a daily
' XML file and its settings are saved. Application_Error sends unhandled errors to an error page
' unless detailed errors are enabled.
Imports System
Imports System.Xml
Imports System.Web
Imports System.Web.SessionState
Imports System.IO
Imports System.DirectoryServices
Imports System.Configuration
Imports garmeTix.Module1

''' <summary>
''' Every value read or written here is a shared field of Main, so one instance's work is seen by
''' all requests and sessions.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Component Designer Generated Code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        Dim curpath As String = Server.MapPath("")
        ' MapPath of the empty virtual path gives a physical folder; it is kept in Main and reused
        ' below to locate Data\properties.xml.
        Main.CURPATH = curpath
        Dim mydoc As System.Xml.XmlDocument
        Dim oNodeCur As System.Xml.XmlNode
        Dim i As Integer
        Dim adcol As XmlNodeList, adcol2 As XmlNodeList
        Dim oFi As XmlNode
        Try
            ' Settings are read in order, and the first one that fails to read or convert ends the
            ' block, so the settings after it stay unset and the application does not start.
            Main.SERIALNUMBER = ConfigurationSettings.AppSettings("SERIAL_NUMBER")
            Main.ISTRIAL = Main.IsTrialNumber(Main.SERIALNUMBER)
            Main.ISADVERSION = Main.IsAD(ConfigurationSettings.AppSettings("VERSION_TYPE"))
            Main.ISPERSONAL = Main.StrToBln(ConfigurationSettings.AppSettings("IS_PERSONAL"))
            Main.ADMIN_PASSWORD_FORMAT = ConfigurationSettings.AppSettings("ADMIN_PASSWORD_FORMAT")
            ' TEMPDIR is set before the upload entries below because UPLOAD_TEMP_PATH copies its
            ' value.
            Main.TEMPDIR = Main.CorrectPath(ConfigurationSettings.AppSettings("TEMP_DIR"))
            Me.Application("UPLOAD_BUFFER_SIZE") = CInt(ConfigurationSettings.AppSettings("UPLOAD_BUFFER_SIZE"))
            Me.Application("UPLOAD_PAGE") = "/netupload.aspx"
            Me.Application("UPLOAD_TEMP_PATH") = Main.TEMPDIR
            ' DATABASES_DIR must be set before the properties, settings, folders and log paths,
            ' which are all built by appending a name to it.
            Main.DATABASES_DIR = Main.CorrectPath(ConfigurationSettings.AppSettings("DATABASES_DIR"))
            Main.PROPERTIESFILE = Main.DATABASES_DIR & "Properties.xml"
            Main.USERSSETTINGSPATH = Main.DATABASES_DIR & "UsersSettings.xml"
            Main.ZIPCOMPRESSIONFACTOR = CInt(ConfigurationSettings.AppSettings("ZIP_COMPRESSION_FACTOR"))
            Main.SAVE_SETTINGS_BY = ConfigurationSettings.AppSettings("SAVE_SETTINGS_BY")
            ' The version flag chooses between two folders files, and only the non-AD branch sets
            ' a users-and-groups file, which is seeded later only in that case.
            If Main.ISADVERSION Then
                Main.FOLDERSINFOFILE = Main.DATABASES_DIR & "FoldersAD.xml"
                Main.GET_AD_INFO_TYPE = ConfigurationSettings.AppSettings("GET_AD_INFO_TYPE")
            Else
                Main.FOLDERSINFOFILE = Main.DATABASES_DIR & "FoldersST.xml"
                Main.USERSANDGROUPSINFOFILE = Main.DATABASES_DIR & "UsersAndGroupsST.xml"
            End If
            Main.LOGPATH = Main.DATABASES_DIR & "LOGS"
            Main.ADMINNAME = ConfigurationSettings.AppSettings("ADMIN_NAME")
            Main.ADMINPASSWORD = ConfigurationSettings.AppSettings("ADMIN_PASSWORD")
            Main.AUTO_CREATE_ROOT_FOLDERS = Main.StrToBln(ConfigurationSettings.AppSettings("AUTO_CREATE_ROOT_FOLDERS"))
            Main.DOWNLOAD_TYPE = UCase(ConfigurationSettings.AppSettings("DOWNLOAD_TYPE"))

            Main.REPLACELOCALPATHS = ConfigurationSettings.AppSettings("REPLACE_LOCAL_PATHS")
            Main.WITHVIRTUALPATHS = ConfigurationSettings.AppSettings("WITH_VIRTUAL_PATHS")
            Main.REPLACE_BACKSLASH_WITH_SLASH = Main.StrToBln(ConfigurationSettings.AppSettings("REPLACE_BACKSLASH_WITH_SLASH"))
            Main.SHOW_FOLDERS_TREE = Main.StrToBln(ConfigurationSettings.AppSettings("SHOW_FOLDERS_TREE"))
            Main.DONT_COMPRESS_SUFFIXES = ConfigurationSettings.AppSettings("DONT_COMPRESS_SUFFIXES")
            ' CInt and CLng throw on a missing or non-numeric value, and that failure goes to the
            ' catch below.
            Main.MAX_SESSIONS_COUNT_FOR_SINGLE_USERNAME = CInt(ConfigurationSettings.AppSettings("MAX_SESSIONS_COUNT_FOR_SINGLE_USERNAME"))
            Main.TEMP_DIR_QUOTA = CLng(ConfigurationSettings.AppSettings("TEMP_DIR_QUOTA"))
            Main.DEFAULT_THEME = ConfigurationSettings.AppSettings("DEFAULT_THEME")
            Main.SHOW_DETAILED_ERRORS = Main.StrToBln(ConfigurationSettings.AppSettings("SHOW_DETAILED_ERRORS"))
            Main.JS_CSS_VERSION = ConfigurationSettings.AppSettings("JS_CSS_VERSION")
            Main.DEFAULT_LANGUAGE = ConfigurationSettings.AppSettings("DEFAULT_LANGUAGE")

            Main.USE_FTP_UPLOAD_DOWNLOAD = Main.StrToBln(ConfigurationSettings.AppSettings("USE_FTP_UPLOAD_DOWNLOAD"))
            Main.FTP_SITE_INDEX = ConfigurationSettings.AppSettings("FTP_SITE_INDEX")
            Main.FTP_FOLDER_NAME = ConfigurationSettings.AppSettings("FTP_FOLDER_NAME")
            Main.FTP_SERVER_LOCAL_NAME = ConfigurationSettings.AppSettings("FTP_SERVER_NAME")
            Main.FTP_SERVER_GLOBAL_NAME = ConfigurationSettings.AppSettings("FTP_SERVER_GLOBAL_NAME")
            Main.USE_SYSTEM_NET_UPLOAD = Main.StrToBln(ConfigurationSettings.AppSettings("USE_SYSTEM_NET_UPLOAD"))
            ' Outside the AD version the flag comes from config; in the AD version it is always
            ' False.
            If Not Main.ISADVERSION Then Main.USE_FLASH8_UPLOAD = Main.StrToBln(ConfigurationSettings.AppSettings("USE_FLASH8_UPLOAD")) Else Main.USE_FLASH8_UPLOAD = False
            Main.USE_ADVANCED_PROPERTIES = Main.StrToBln(ConfigurationSettings.AppSettings("USE_ADVANCED_PROPERTIES"))

        Catch myerror As Exception
            ' The original message is appended so the failing setting or conversion can still be
            ' traced.
            Throw New System.SystemException("Something wrong in web.config file. Contact with developer, and if possible attach web.config file. Returned error's description: " & myerror.Message)
        End Try

        ' The comparison ignores case, so paths that differ only in letter case are also treated
        ' as equal.
        If String.Compare(Main.TEMPDIR, Main.DATABASES_DIR, True) = 0 Then
            Throw New System.SystemException("Error in web.config file. TEMP_DIR and DATABASES_DIR are equal. You need to use different folders.")
        End If

        ' UBound of each split is its entry count minus one, so "C:\a|D:\b" and "/a|/b" both give
        ' 1 and pass, while one entry against two does not.
        If UBound(Split(Main.REPLACELOCALPATHS, "|"), 1) <> UBound(Split(Main.WITHVIRTUALPATHS, "|"), 1) Then
            Throw New System.SystemException("Error in web.config file. Size of REPLACELOCALPATHS list not equal to the WITHVIRTUALPATHS list")
        End If

        Try
            ' Each folder is created only when it is missing, and each gets its own error message
            ' naming the path that failed.
            If Not Directory.Exists(Main.TEMPDIR) Then Main.GoodCreateDirectory(Main.TEMPDIR, 0)
        Catch ex As Exception
            Throw New System.SystemException("Can't create " & Main.TEMPDIR & " folder. Try to do that manualy and Set NTFS ""Modify"", ""Read and execute"", ""List folder contents"", ""Read"", ""Write"" permissions for ASPNET user, IUSR_MACHINENAME user and your Domain users(for HTTP Commander Active Directory Only) to this folder. Returned error's description: " & ex.Message)
        End Try
        Try
            If Not Directory.Exists(Main.DATABASES_DIR) Then Main.GoodCreateDirectory(Main.DATABASES_DIR, 0)
        Catch ex As Exception
            Throw New System.SystemException("Can't create " & Main.DATABASES_DIR & " folder. Try to do that manualy and Set NTFS ""Modify"", ""Read and execute"", ""List folder contents"", ""Read"", ""Write"" permissions for ASPNET user, IUSR_MACHINENAME user and your Domain users(for HTTP Commander Active Directory Only) to this folder. Returned error's description: " & ex.Message)
        End Try
        Try
            ' LOGPATH sits inside DATABASES_DIR, so it is created after that folder.
            If Not Directory.Exists(Main.LOGPATH) Then Main.GoodCreateDirectory(Main.LOGPATH, 0)
        Catch ex As Exception
            Throw New System.SystemException("Can't create " & Main.LOGPATH & " folder. Try to do that manualy and Set NTFS ""Modify"", ""Read and execute"", ""List folder contents"", ""Read"", ""Write"" permissions for ASPNET user, IUSR_MACHINENAME user and your Domain users(for HTTP Commander Active Directory Only) to this folder. Returned error's description: " & ex.Message)
        End Try
        Try
            ' A template is written only when the file is absent, so an existing file is never
            ' overwritten at startup.
            If Not System.IO.File.Exists(Main.FOLDERSINFOFILE) Then
                Dim myfs As FileStream = New FileStream(Main.FOLDERSINFOFILE, FileMode.Create, FileAccess.Write)
                Dim mysw As StreamWriter = New StreamWriter(myfs)
                ' The template matches the version flag, which chose the file name above.
                If Main.ISADVERSION Then mysw.Write(Main.XMLFoldersADData) Else mysw.Write(Main.XMLFoldersSTData)
                mysw.Close()
                myfs.Close()
            End If
        Catch ex As Exception
            Throw New System.SystemException("Can't create " & Main.FOLDERSINFOFILE & " file. Returned error's description: " & ex.Message)
        End Try
        Try
            If Not System.IO.File.Exists(Main.USERSSETTINGSPATH) Then
                Dim myfs As FileStream = New FileStream(Main.USERSSETTINGSPATH, FileMode.Create, FileAccess.Write)
                Dim mysw As StreamWriter = New StreamWriter(myfs)
                mysw.Write(Main.XMLUsersSettings)
                mysw.Close()
                myfs.Close()
            End If
        Catch ex As Exception
            Throw New System.SystemException("Can't create " & Main.USERSSETTINGSPATH & " file. Returned error's description: " & ex.Message)
        End Try
        ' The users-and-groups file exists only outside the AD version, and in the AD version its
        ' path is not set.
        If Not Main.ISADVERSION Then
            Try
                If Not System.IO.File.Exists(Main.USERSANDGROUPSINFOFILE) Then
                    Dim myfs As FileStream = New FileStream(Main.USERSANDGROUPSINFOFILE, FileMode.Create, FileAccess.Write)
                    Dim mysw As StreamWriter = New StreamWriter(myfs)
                    mysw.Write(Main.XMLUsersAndGroupsST)
                    mysw.Close()
                    myfs.Close()
                End If
            Catch ex As Exception
                Throw New System.SystemException("Can't create " & Main.USERSANDGROUPSINFOFILE & " file. Returned error's description: " & ex.Message)
            End Try
        End If

        mydoc = New System.Xml.XmlDocument
        i = 0
        Try
            ' This properties file is loaded from Data under the mapped application folder, not
            ' from the PROPERTIESFILE path set in DATABASES_DIR.
            mydoc.Load(curpath & "\Data\properties.xml")
            oFi = mydoc.DocumentElement
        Catch myerror As Exception
            Throw New System.SystemException("Can't load XML data from SELBERIO\Data\properties.xml file. May be file edited not correctly. Also check NTFS ""Read and execute"", ""List folder contents"", ""Read"" permissions for ASPNET user, IUSR_MACHINENAME user and your Domain users(for HTTP Commander Active Directory Only) to the SELBERIO\Data folder. Or contact with developer to get help. Returned error's description: " & myerror.Message)
        End Try
        Dim eEditable As String
        Try
            ' The extensions are joined with ";" before and after each one; for example "txt" and
            ' "htm" give ";txt;htm;". With no entries, the variable never gets a value and no
            ' closing ";" is added.
            adcol = oFi.SelectNodes("editable/ext")
            For Each oNodeCur In adcol
                ' eEditable starts unset, and Visual Basic concatenation treats that as empty, so
                ' the first pass gives ";" followed by the extension.
                eEditable = eEditable & ";" & oNodeCur.InnerText
            Next
            If eEditable <> "" Then eEditable = eEditable + ";"
            Main.EDITABLE = eEditable
        Catch myerror As Exception
            Throw New System.SystemException("Can't load XML elements 'editable/ext' from SELBERIO\Data\properties.xml file. May be file edited not correctly. Returned error's description: " & myerror.Message)
        End Try
        Dim myimgs() As Main.ImageExt
        Dim oFil As XmlNode
        Try
            i = 0
            adcol = oFi.SelectNodes("fileicons/file")
            For Each oNodeCur In adcol
                adcol2 = oNodeCur.ChildNodes
                ' The array grows by one slot for each file element. If there are none, it stays
                ' unset and IMAGEEXTS is set to Nothing.
                ReDim Preserve myimgs(i)
                myimgs(i) = New Main.ImageExt
                For Each oFil In adcol2
                    Select Case oFil.LocalName
                        Case "ext"
                            ' Commas and semicolons both become "|" and the list is upper-cased
                            ' and wrapped in pipes; for example "jpg,png;gif" gives
                            ' "|JPG|PNG|GIF|". A search for "|PNG|" then matches whole entries
                            ' only.
                            myimgs(i).Ext = "|" & oFil.InnerText.Replace(",", "|").Replace(";", "|").ToUpper & "|"
                        Case "image"
                            myimgs(i).Image = oFil.InnerText
                        Case "type"
                            myimgs(i).Type = oFil.InnerText
                    End Select
                Next
                i = i + 1
            Next
            Main.IMAGEEXTS = myimgs
            ' A separate entry with Ext "DEFAULT" and image non.gif is stored next to the list,
            ' not inside it.
            Main.IMAGEEXTSDEF = New Main.ImageExt
            Main.IMAGEEXTSDEF.Ext = "DEFAULT"
            Main.IMAGEEXTSDEF.Image = "non.gif"
        Catch myerror As Exception
            Throw New System.SystemException("Can't load XML elements 'fileicons/file' from SELBERIO\Data\properties.xml file. May be file edited not correctly. Returned error's description: " & myerror.Message)
        End Try

        Dim mcust As Main.CustomProperty

        Try
            ' The list is replaced on every start, so properties from an earlier load are not
            ' kept.
            Main.CustomProperties = New ArrayList
            adcol = oFi.SelectNodes("custom_properties/property")
            For Each oNodeCur In adcol
                adcol2 = oNodeCur.ChildNodes
                mcust = New Main.CustomProperty
                For Each oFil In adcol2
                    Select Case oFil.LocalName
                        Case "name"
                            mcust.Name = oFil.InnerText
                        Case "description"
                            mcust.Description = oFil.InnerText
                        Case "type"
                            ' A type such as "text_50" splits into Type "TEXT" and Maxlength 50.
                            ' Only the first two parts are used, and a non-numeric second part
                            ' makes CInt throw, which the catch below reports.
                            If oFil.InnerText.IndexOf("_") <> -1 Then
                                mcust.Type = oFil.InnerText.ToUpper.Split("_")(0)
                                mcust.Maxlength = CInt(oFil.InnerText.ToUpper.Split("_")(1))
                            Else
                                mcust.Type = oFil.InnerText.ToUpper
                            End If
                        Case "items"
                            ' Items are kept only when the text is not blank, so a property
                            ' without choices leaves Items unset rather than a one-element empty
                            ' array.
                            If oFil.InnerText.Trim <> "" Then mcust.Items = Split(oFil.InnerText, "|")
                        Case "regularexpression"
                            mcust.RegularExpression = oFil.InnerText
                        Case "align"
                            mcust.Align = oFil.InnerText
                        Case "color"
                            mcust.Color = oFil.InnerText
                        Case "columnwidth"
                            mcust.ColumnWidth = oFil.InnerText
                        Case "columndisplay"
                            mcust.ColumnDisplay = oFil.InnerText
                    End Select
                Next
                Main.CustomProperties.Add(mcust)
            Next
        Catch myerror As Exception
            Throw New System.SystemException("Can't load XML elements 'custom_properties/property' from SELBERIO\Data\properties.xml file. May be file edited not correctly. Returned error's description: " & myerror.Message)
        End Try
        Dim mytheme() As Main.Theme
        Try
            i = 0
            adcol = oFi.SelectNodes("themes/theme")
            For Each oNodeCur In adcol
                adcol2 = oNodeCur.ChildNodes
                ' Themes grow their array the same way as the icons, in document order.
                ReDim Preserve mytheme(i)
                mytheme(i) = New Main.Theme
                For Each oFil In adcol2
                    Select Case oFil.LocalName
                        Case "name"
                            mytheme(i).Name = oFil.InnerText
                        Case "folder"
                            mytheme(i).Folder = oFil.InnerText
                    End Select
                Next
                i = i + 1
            Next
            Main.MYTHEMES = mytheme
        Catch myerror As Exception
            Throw New System.SystemException("Can't load XML elements 'themes/theme' from SELBERIO\Data\properties.xml file. May be file edited not correctly. Returned error's description: " & myerror.Message)
        End Try
        Try
            ' The node list is stored as it is and not copied into another structure.
            Main.MIMETYPESXMLLIST = oFi.SelectNodes("canviewtypes/type")
        Catch myerror As Exception
            Throw New System.SystemException("Can't load XML elements 'canviewtypes/type' from SELBERIO\Data\properties.xml file. May be file edited not correctly. Returned error's description: " & myerror.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Removes entries older than 10 hours, judged by creation time. Only files with extension
    ''' "tmp" and folders whose names are numeric are deleted. DateDiff counts hour boundaries
    ''' crossed, so an item created at 1:59 counts as 11 hours old at 12:00. Any exception ends the
    ''' whole sweep without a message.
    ''' </summary>
    Private Sub DeleteOldTEMP()
        Try
            Dim arrfiles(), arrfolders() As String
            Dim sfile, mfolder As String
            arrfiles = Directory.GetFiles(Main.TEMPDIR)
            For Each sfile In arrfiles
                Dim fInfor As New FileInfo(sfile)
                Dim lHours As Long
                lHours = DateDiff(DateInterval.Hour, fInfor.CreationTime, Date.Now)
                If lHours > 10 Then
                    If String.Compare(Main.GetExt(sfile), "tmp", True) = 0 Then Main.DeleteFile(sfile)
                End If
            Next
            arrfolders = Directory.GetDirectories(Main.TEMPDIR)
            For Each mfolder In arrfolders
                Dim fInfor As New DirectoryInfo(mfolder)
                Dim lHours As Long
                lHours = DateDiff(DateInterval.Hour, fInfor.CreationTime, Date.Now)
                If lHours > 10 Then
                    If IsNumeric(Main.GetName(mfolder)) Then Main.DeleteFolder(mfolder)
                End If
            Next
        Catch : End Try
    End Sub

    ''' <summary>
    ''' A quota of zero or less turns the check off. Otherwise each pass measures the whole temp
    ''' folder, finds the oldest file and the oldest subfolder, and deletes each one that passes the
    ''' same name rules as DeleteOldTEMP.
    ''' </summary>
    Private Sub CheckTEMPQuota()
        If Main.TEMP_DIR_QUOTA > 0 Then
            Dim arrfiles(), arrfolders() As String
            Dim bcont As Boolean = True
            While bcont
                If Main.GetItemSize(Main.TEMPDIR) > Main.TEMP_DIR_QUOTA Then
                    ' bcont is cleared first and set again only if something was deleted. If the
                    ' oldest items fail the name rules, the loop stops even though the folder is
                    ' still over quota, so it cannot loop forever.
                    bcont = False
                    Try
                        Dim mfileold As String = ""
                        ' Starting from Date.MaxValue means any real creation time is older, so
                        ' the first entry seen becomes the candidate.
                        Dim mcreationfileold As Date = Date.MaxValue
                        Dim mfolderold As String = ""
                        Dim mcreationfolderold As Date = Date.MaxValue
                        arrfiles = Directory.GetFiles(Main.TEMPDIR)
                        For Each sfile As String In arrfiles
                            Dim fInfor As New FileInfo(sfile)
                            If fInfor.CreationTime < mcreationfileold Then
                                mfileold = sfile
                                mcreationfileold = fInfor.CreationTime
                            End If
                        Next
                        arrfolders = Directory.GetDirectories(Main.TEMPDIR)
                        For Each mfolder As String In arrfolders
                            Dim fInfor As New DirectoryInfo(mfolder)
                            If fInfor.CreationTime < mcreationfolderold Then
                                mfolderold = mfolder
                                mcreationfolderold = fInfor.CreationTime
                            End If
                        Next
                        ' Only the oldest file is considered; a newer .tmp file is not removed in
                        ' this pass even if the oldest file is not a .tmp file.
                        If mfileold <> "" AndAlso String.Compare(Main.GetExt(mfileold), "tmp", True) = 0 Then
                            Main.DeleteFile(mfileold)
                            bcont = True
                        End If
                        If mfolderold <> "" AndAlso IsNumeric(Main.GetName(mfolderold)) Then
                            Main.DeleteFolder(mfolderold)
                            bcont = True
                        End If
                    Catch ex As Exception
                    End Try
                Else
                    bcont = False
                End If
            End While
        End If
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
        Dim i As Integer
        ' The limit applies only when ISPERSONAL is set.
        Dim iMaxSessions As Integer = 3
        Dim aSession As New Main.SessionInfo
        aSession.User = Session.SessionID
        aSession.SessionID = Session.SessionID
        aSession.Time = Now
        ' The new session is registered before the count, so it is included in it. Its User
        ' starts out equal to its SessionID.
        ' The list is shared by all requests' threads, so it is changed and read under its lock.
        SyncLock Main.Sessions
            Main.Sessions.Add(aSession)
            ' The count is rebuilt from scratch each time from the list: each User value counts
            ' once. For example, sessions for users A, A and B give 2.
            Main.ACTIVESESSIONS = 0

            ' Names are kept between pipes so that the IndexOf test matches whole names only, not
            ' parts of longer ones.
            Dim susers As String = "|"
            For i = 0 To Main.Sessions.Count - 1
                If susers.IndexOf("|" & Main.Sessions(i).User & "|") = -1 Then
                    susers = susers & Main.Sessions(i).User & "|"
                    Main.ACTIVESESSIONS = Main.ACTIVESESSIONS + 1
                End If
            Next
        End SyncLock
        ' The count is read after the lock is released, so another session starting at the same
        ' time may have changed it.
        If (Main.ACTIVESESSIONS > iMaxSessions) And Main.ISPERSONAL Then
            ' The new session is already in the list when the redirect happens; it is removed only
            ' when Session_End runs.
            Response.Redirect("logoff.aspx?personalend=true")
        End If
        ' Every new session trims the temp folder, first by age and then by quota.
        DeleteOldTEMP()
        CheckTEMPQuota()
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    ''' <summary>
    ''' A single shared object serializes every log write in the process, whatever the day's file
    ''' is.
    ''' </summary>
    Private Shared ReadOnly LogsLock As New Object

    ''' <summary>
    ''' Appends each Log in the session's SK_LOGS to the first table of a daily XML file. The file
    ''' is created from the template when missing, read into a DataSet, extended row by row and
    ''' written back whole. Failures are swallowed, so the entries are lost without notice.
    ''' </summary>
    Sub SaveLogs()
        ' The file name is built from month, day and year joined by underscores, without zero
        ' padding.
        Dim slogpath As String = Main.LOGPATH & "\HCLog" & Date.Now.Month & "_" & Date.Now.Day & "_" & Date.Now.Year & ".xml"
        Dim mdata As DataSet
        ' Sessions that end together append to the same day's file one after the other.
        SyncLock LogsLock
            Try
                If Not System.IO.File.Exists(slogpath) Then
                    Dim myfs As FileStream = New FileStream(slogpath, FileMode.Create)
                    Dim mysw As StreamWriter = New StreamWriter(myfs)
                    mysw.Write(Main.XMLLogsData)
                    mysw.Close()
                    myfs.Close()
                End If
                mdata = New DataSet
                ' Rows go into Tables(0), so the template must give the DataSet at least one table
                ' with time, user, action and parameters columns.
                mdata.ReadXml(slogpath)
                Dim mlog As Main.Log
                Dim newRow As DataRow
                ' SK_LOGS is late-bound: it must be enumerable and hold Main.Log items, or the
                ' loop throws and the catch drops the whole batch.
                For Each mlog In Session("SK_LOGS")
                    newRow = mdata.Tables(0).NewRow
                    newRow("time") = mlog.Time
                    newRow("user") = mlog.User
                    newRow("action") = mlog.Action
                    newRow("parameters") = mlog.Parameters
                    mdata.Tables(0).Rows.Add(newRow)
                Next
                mdata.WriteXml(slogpath)
            Catch : End Try
        End SyncLock
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is ended
        Session("SK_LOGS").Add(New Main.Log(Date.Now.ToLongTimeString, Session("SK_USER_NAME"), "LOG OFF", ""))
        Dim i As Integer
        SyncLock Main.Sessions
            ' Only the first entry with this SessionID is removed, and the loop exits right after
            ' RemoveAt, so it never reads past the shortened list.
            For i = 0 To Main.Sessions.Count - 1
                If Main.Sessions(i).SessionID = Session.SessionID Then
                    Main.Sessions.RemoveAt(i)
                    Exit For
                End If
            Next
        End SyncLock
        If Main.USE_FTP_UPLOAD_DOWNLOAD Then
            Try
                ' The session's FTP folder is named by its SK_TEMP_IND value under the FTP root; a
                ' failed delete is ignored so the rest of the cleanup still runs.
                garmeTix.Module1.FTPOperation(ADSIOperationType.DELETE_ENTRY, "", Main.FTPROOT & "/SELBERIO/" & Session("SK_TEMP_IND"), "", "", True, True)
            Catch ex As Exception
            End Try
        End If
        Try
            ' The session's temp folder is cleared; errors are ignored so logs and settings are
            ' still saved.
            Main.ClearFolder(Session("SK_TEMP_DIR_PATH"))
        Catch ex As Exception
        End Try

        SaveLogs()
        ' The settings key is the user name when SAVE_SETTINGS_BY is "name", in any letter case,
        ' and the client IP for any other value.
        If String.Compare(Main.SAVE_SETTINGS_BY, "name", True) = 0 Then
            Main.SaveSettings(Session("SK_SETTINGS"), Session("SK_USER_NAME"))
        Else
            Main.SaveSettings(Session("SK_SETTINGS"), Session("SK_USER_IP"))
        End If
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
        If Not Main.SHOW_DETAILED_ERRORS Then
            Dim theException As Exception
            ' The inner exception is preferred because it holds the underlying cause when the
            ' error is wrapped.
            If Not Server.GetLastError.InnerException Is Nothing Then
                theException = Server.GetLastError.InnerException
            Else
                theException = Server.GetLastError
            End If
            Dim request As HttpRequest = System.Web.HttpContext.Current.Request
            Dim errorPage As String = "~/error.aspx?"

            ' Angle brackets become parentheses and each value is URL-encoded before it is put
            ' into the query string.
            errorPage &= "error=" & Server.UrlEncode(theException.Message.Replace("<", "(").Replace(">", ")"))
            errorPage &= "&detail=" & Server.UrlEncode(theException.ToString.Replace("<", "(").Replace(">", ")"))
            errorPage &= "&stack=" & Server.UrlEncode(theException.StackTrace.Replace("<", "(").Replace(">", ")"))
            errorPage &= "&url=" & Server.UrlEncode(request.RawUrl)
            ' File-not-found errors are not redirected and fall through to the default handling.
            If Not TypeOf theException Is System.IO.FileNotFoundException Then
                Response.Redirect(errorPage)
            End If
        End If
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is ended
    End Sub
End Class
