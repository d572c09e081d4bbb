' Runs directory and IIS FTP administration calls, optionally under a Windows account named in
' appSettings instead of the process identity. Each public function first calls LogOn, which may
' impersonate that account on the current thread, then does its ADSI work and calls LogOff to undo
' it. ADGetInfo reads user and group data through the WinNT provider. FTPOperation and
' FTPUploadDownload create, test or delete IIsFtpVirtualDir entries under an IIS path. Names that
' go into ADSI paths are first stripped of separator characters by DeleteDangerouseSymbols.
' Failures are reported by appending text to the ByRef RetError argument rather than by throwing.
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Configuration

Module Module1
    '*************************************************************************************************************
    'Common parts


    Private LOGON32_LOGON_INTERACTIVE As Integer = 2
    Private LOGON32_PROVIDER_DEFAULT As Integer = 0
    Private LOGON32_LOGON_NETWORK_CLEARTEXT As Integer = 8
    ''' <summary>
    ''' mWIC and LogOnUsed are kept per thread, as impersonation is, so each caller's LogOff undoes
    ''' only the context its own LogOn started.
    ''' </summary>
    <ThreadStatic> Public mWIC As WindowsImpersonationContext

    'Variable which is used in LogOff function
    <ThreadStatic> Public LogOnUsed As Boolean
    'Getting the last error code
    <DllImport("Kernel32.dll")> _
  Function GetLastError() As Integer
    End Function

    'LogonUserA function

    <DllImport("advapi32.dll")> Private Function LogonUserA(ByVal lpszUsername As String, _
  ByVal lpszDomain As String, _
  ByVal lpszPassword As String, _
  ByVal dwLogonType As Integer, _
  ByVal dwLogonProvider As Integer, _
  ByRef phToken As IntPtr) As Boolean
    End Function

    'DuplicateToken function

    <DllImport("advapi32.dll")> Private Function DuplicateToken(ByVal ExistingTokenHandle As IntPtr, _
  ByVal ImpersonationLevel As Integer, _
  ByRef DuplicateTokenHandle As IntPtr) As Integer
    End Function

    'CloseHandle function

    <DllImport("Kernel32.dll")> Private Function CloseHandle(ByVal handle As IntPtr) As Long
    End Function


    'Functions, which are common for FTP and Windows Networking
    'Helper function which delete dangerous symbols
    Private Function DeleteDangerouseSymbols(ByRef Str As String) As String
        ' Str is ByRef, so the caller's own variable is stripped as well as the result. For
        ' example, "CORP\jdoe" becomes "CORPjdoe" and "a/b:c" becomes "abc". VB compares Nothing
        ' equal to "", so a Nothing input returns "".
        If Str <> "" Then
            Str = Str.Replace("\", "")
            Str = Str.Replace("/", "")
            Str = Str.Replace("""", "")
            Str = Str.Replace("[", "")
            Str = Str.Replace("]", "")
            Str = Str.Replace(":", "")
            Str = Str.Replace("|", "")
            Str = Str.Replace("<", "")
            Str = Str.Replace(">", "")
            Str = Str.Replace("+", "")
            Str = Str.Replace("=", "")
            Str = Str.Replace(";", "")
            Str = Str.Replace(",", "")
            Str = Str.Replace("?", "")
            Str = Str.Replace("*", "")
            Str = Str.Replace("@", "")
            DeleteDangerouseSymbols = Str
        Else
            DeleteDangerouseSymbols = ""
        End If
    End Function
    'LogOn function
    Private Sub LogOn(Optional ByRef RetError As String = "")
        Dim GET_AD_INFO_TYPE As String
        Dim GARMETIX_USER_NAME As String
        Dim GARMETIX_DOMAIN_NAME As String
        Dim GARMETIX_ACCOUNT_NAME As String
        Dim GARMETIX_USER_PASSWORD As String

        Dim loggedOn As Boolean
        Dim val As Integer
        Dim token As IntPtr
        Dim tokenDuplicate As IntPtr


        ' Both are reset on every call, so a LogOff after any early exit below finds nothing to
        ' undo from an earlier call on this thread.
        LogOnUsed = False
        mWIC = Nothing

        ' The setting is upper-cased first, so "garmetix_user" also turns on the service account
        ' logon.
        GET_AD_INFO_TYPE = UCase(ConfigurationSettings.AppSettings("GET_AD_INFO_TYPE"))
        ' Any other value, including a missing setting, leaves the thread under the process
        ' identity with no error reported.
        If GET_AD_INFO_TYPE <> "GARMETIX_USER" Then
            Exit Sub
        End If
        GARMETIX_USER_NAME = ConfigurationSettings.AppSettings("GARMETIX_USER_NAME")
        If GARMETIX_USER_NAME <> "" Then
            ' A name without a backslash is rejected before any logon is tried. An empty name
            ' skips this check and the logon.
            If GARMETIX_USER_NAME.IndexOf("\") = -1 Then
                RetError = "No domain or computer name in GARMETIX_USER_NAME parameter. Please use format DOMAIN\Username or COMPUTERNAME\UserName"
                Exit Sub
            End If
        End If

        If GARMETIX_USER_NAME <> "" Then
            ' "CORP\svc" gives domain "CORP" and account "svc". With "A\B\C" the account is "B"
            ' and the rest is ignored.
            GARMETIX_DOMAIN_NAME = GARMETIX_USER_NAME.Split("\")(0)
            GARMETIX_ACCOUNT_NAME = GARMETIX_USER_NAME.Split("\")(1)
            GARMETIX_USER_PASSWORD = ConfigurationSettings.AppSettings("GARMETIX_USER_PASSWORD")
        End If

        ' When GARMETIX_USER_NAME is empty this stays unset, no logon happens and every call runs
        ' under the current process identity.
        If GARMETIX_ACCOUNT_NAME <> "" Then
            ' This is set before the logon is attempted, so LogOff will undo whatever context this
            ' call manages to set up.
            LogOnUsed = True
            token = IntPtr.Zero
            tokenDuplicate = IntPtr.Zero

            Try
                loggedOn = LogonUserA(GARMETIX_ACCOUNT_NAME, _
          GARMETIX_DOMAIN_NAME, _
          GARMETIX_USER_PASSWORD, _
          LOGON32_LOGON_NETWORK_CLEARTEXT, _
          LOGON32_PROVIDER_DEFAULT, _
          token)

                ' Read straight after LogonUserA so that the code describes that call. It goes
                ' into the error message only when the logon failed.
                val = GetLastError()
                ' A failed logon sets RetError but does not leave the method. Impersonation then
                ' happens only if DuplicateToken below returns nonzero.
                If Not loggedOn Then
                    RetError = "Can't log on GARMETIX_USER_NAME account, error code " & val & ". See Readme.htm, troubleshooting section. Or contact with developer, developer@support.example"
                End If
                ' A nonzero return means the duplicate token was made. The context from
                ' Impersonate is kept in the thread-static mWIC so that LogOff can undo it later.
                If (DuplicateToken(token, 2, tokenDuplicate) <> 0) Then
                    Dim tempWindowsIdentity As WindowsIdentity
                    tempWindowsIdentity = New WindowsIdentity(tokenDuplicate)
                    mWIC = tempWindowsIdentity.Impersonate()
                    If mWIC Is Nothing Then
                        RetError = "Can't impersonate token. See Readme.htm, troubleshooting section. Or contact with developer, developer@support.example"
                    End If
                End If
            Catch ex As Exception
                RetError = "Error in garmeTix module, LogOn function: " + ex.Message
            End Try
            ' Each handle is closed whenever it is nonzero, whether the steps above succeeded or
            ' threw.
            If Not token.Equals(IntPtr.Zero) Then
                Call CloseHandle(token)
            End If
            If Not tokenDuplicate.Equals(IntPtr.Zero) Then
                Call CloseHandle(tokenDuplicate)
            End If

        End If

    End Sub
    'LogOff function
    Private Sub LogOff()
        ' Undo runs only when this thread's last LogOn attempted a logon and got an impersonation
        ' context.
        If LogOnUsed Then
            If mWIC IsNot Nothing Then
                mWIC.Undo()
            End If
        End If
    End Sub


    'Types of operations with ADSI
    Public Enum ADSIOperationType
        'Functions which are used by alvaBex
        ENTRY_EXIST
        DELETE_ENTRY
        ADD_VIRTUAL_DIR
        'Functions which are used by fenleNex
        GET_HOME_DIR
        GET_GROUPS_OF_THE_DOMAIN
        GET_MEMBERS_OF_THE_DOMAIN
        GET_GROUPS_OF_THE_USER
        GET_FULL_NAME
    End Enum
    'This function uses to get some info from ADSI,
    ' in exchange and/or dedicated server mode
    Public Function ADGetInfo(ByVal ADSIOperationType As ADSIOperationType, _
    ByRef AuthDomain As String, _
    Optional ByRef UserName As String = "", _
    Optional ByRef RetError As String = "") As Object
        'UserName - user name
        'AuthDomain - authentication domain
        'RetError - error message if it will be
        Dim Entry As DirectoryEntry
        'If it is all users
        Dim Members() As Object = {}
        'If it is groups of one especific user
        Dim Member As DirectoryEntry
        Dim Groups() As Object = {}

        Dim Group As Object

        ' Errors from LogOn land in RetError, but the query still runs under whatever identity
        ' resulted. Errors caught below are appended to that text.
        LogOn(RetError)

        Try
            Dim AuthDomain2 As String
            Dim UserName2 As String
            ' Both arguments are ByRef, so the caller's AuthDomain and UserName are stripped too.
            AuthDomain2 = DeleteDangerouseSymbols(AuthDomain)
            UserName2 = DeleteDangerouseSymbols(UserName)
            Select Case ADSIOperationType
                Case ADSIOperationType.GET_HOME_DIR
                    Entry = New DirectoryEntry("WinNT://" + AuthDomain2 + "/" + UserName2)
                    Dim HomeDir As Object
                    HomeDir = Entry.Properties("HomeDirectory").Value
                    Entry.Close()
                    Entry.Dispose()
                    LogOff()
                    ADGetInfo = HomeDir
                    Exit Function

                Case ADSIOperationType.GET_FULL_NAME
                    Entry = New DirectoryEntry("WinNT://" + AuthDomain2 + "/" + UserName2)
                    Dim FullName As Object
                    FullName = Entry.Properties("displayName").Value
                    Entry.Close()
                    Entry.Dispose()
                    LogOff()
                    ADGetInfo = FullName
                    Exit Function
                Case ADSIOperationType.GET_GROUPS_OF_THE_DOMAIN
                    Dim Count As Integer
                    Count = 0
                    Entry = New DirectoryEntry("WinNT://" + AuthDomain2)
                    ' The filter limits enumeration of the domain's children to group objects. The
                    ' users case below uses "user" in the same way.
                    Entry.Children.SchemaFilter.Add("group")
                    For Each Member In Entry.Children
                        ' The array grows by one slot per child. With no children it stays
                        ' empty, so the caller gets an empty array.
                        ReDim Preserve Groups(Count)
                        Groups(Count) = Member.Name
                        Count = Count + 1
                        Member.Close()
                        Member.Dispose()
                    Next
                    Entry.Close()
                    Entry.Dispose()
                    LogOff()
                    ADGetInfo = Groups
                    Exit Function
                Case ADSIOperationType.GET_MEMBERS_OF_THE_DOMAIN
                    Dim Count As Integer
                    Count = 0
                    Entry = New DirectoryEntry("WinNT://" + AuthDomain2)
                    Entry.Children.SchemaFilter.Add("user")
                    For Each Member In Entry.Children
                        ReDim Preserve Members(Count)
                        Members(Count) = Member.Name
                        Count = Count + 1
                        Member.Close()
                        Member.Dispose()
                    Next
                    Entry.Close()
                    Entry.Dispose()
                    LogOff()
                    ADGetInfo = Members
                    Exit Function
                Case ADSIOperationType.GET_GROUPS_OF_THE_USER
                    Dim Count As Integer
                    Count = 0
                    Entry = New DirectoryEntry("WinNT://" + AuthDomain2 + "/" + UserName2)
                    Dim Groups2 As Object
                    ' Invoke calls the native ADSI Groups method. The returned collection and each
                    ' item's Name are accessed late-bound.
                    Groups2 = Entry.Invoke("Groups")
                    For Each Group In Groups2
                        ReDim Preserve Groups(Count)
                        Groups(Count) = Group.Name
                        Count = Count + 1
                    Next
                    Entry.Close()
                    Entry.Dispose()
                    LogOff()
                    ADGetInfo = Groups
                    Exit Function
            End Select
        Catch ex As Exception
            If Not Entry Is Nothing Then Entry.Dispose()
            LogOff()
            RetError = RetError + "Error in garmeTix module, ADGetInfo function: " + ex.Message + ". See Readme.htm, Troubleshooting section or contact with developer, developer@support.example"
        End Try
        ' Reached only after an exception or when no Case matched. In both cases the caller gets
        ' Nothing.
        LogOff()
        Return Nothing
    End Function

    'Proccedures which are used in FTP module

    Public Function FTPOperation(ByVal ADSIOperationType As ADSIOperationType, _
    Optional ByRef RetError As String = "", _
    Optional ByRef Path As String = "", _
    Optional ByRef VDirName As String = "", _
    Optional ByRef VDirPath As String = "", _
    Optional ByVal AccessCanRead As Boolean = True, _
    Optional ByVal AccessCanWrite As Boolean = True) As Object
        '--Path - path to the domain object (IIS://Server/MSFTPSVC/Site) or to the user object

        LogOn(RetError)
        Dim Entry As DirectoryEntry
        Dim NewVDir As DirectoryEntry
        Try
            Dim VDirName2 As Object
            VDirName2 = DeleteDangerouseSymbols(VDirName)
            Select Case ADSIOperationType
                Case ADSIOperationType.ENTRY_EXIST
                    Dim retVal As Boolean
                    ' ENTRY_EXIST is the only operation here with a value result. The others
                    ' return Nothing.
                    retVal = DirectoryEntry.Exists(Path)
                    LogOff()
                    FTPOperation = retVal
                    Exit Function
                Case ADSIOperationType.DELETE_ENTRY
                    Entry = New DirectoryEntry(Path)
                    ' DeleteTree removes the entry together with every child below it. This case
                    ' then falls through to the final LogOff and returns Nothing.
                    Entry.DeleteTree()
                    Entry.Close()
                    Entry.Dispose()
                Case ADSIOperationType.ADD_VIRTUAL_DIR
                    Entry = New DirectoryEntry(Path)
                    ' The parent's cache is loaded before the child is added under it.
                    Entry.RefreshCache()
                    NewVDir = Entry.Children.Add(VDirName2, "IIsFtpVirtualDir")
                    NewVDir.Properties("Path")(0) = VDirPath
                    NewVDir.Properties("AccessRead")(0) = AccessCanRead
                    NewVDir.Properties("AccessWrite")(0) = AccessCanWrite
                    NewVDir.Properties("DontLog")(0) = True

                    ' The new child is committed before its parent.
                    NewVDir.CommitChanges()
                    Entry.CommitChanges()

                    NewVDir.Close()
                    Entry.Close()
                    Entry.Dispose()
                    NewVDir.Dispose()
                    LogOff()
            End Select
        Catch ex As Exception
            If Not NewVDir Is Nothing Then NewVDir.Dispose()
            If Not Entry Is Nothing Then Entry.Dispose()
            LogOff()

            ' For an existence test, any exception means "does not exist": it returns False and
            ' adds nothing to RetError.
            If ADSIOperationType = ADSIOperationType.ENTRY_EXIST Then
                FTPOperation = False
                Exit Function
            End If
            RetError = RetError + "Error in garmeTix module: " + ex.Message + ". See Readme.htm, Troubleshooting section or contact with developer, developer@support.example"

        End Try
        LogOff()
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the two-level virtual directory RootPath/FirstFolderName/SecondFolderName. The inner
    ''' entry points at VDirPath. isUpload decides whether it can be written.
    ''' </summary>
    Public Function FTPUploadDownload(ByRef isUpload As Boolean, ByRef RootPath As String, _
    ByRef FirstFolderName As String, ByRef SecondFolderName As String, ByRef VDirPath As String, Optional ByRef RetError As String = "") As Object
        Dim Entry As DirectoryEntry
        Dim NewVDir As DirectoryEntry
        LogOn(RetError)
        Try
            Dim FirstFolderName2, SecondFolderName2 As String

            FirstFolderName2 = DeleteDangerouseSymbols(FirstFolderName)
            SecondFolderName2 = DeleteDangerouseSymbols(SecondFolderName)

            ' Any existing first-level tree is removed first so that it can be rebuilt. Errors
            ' here, such as the entry not existing yet, are ignored.
            Try
                Entry = New DirectoryEntry(RootPath & "/" & FirstFolderName2)
                Entry.DeleteTree()
                Entry.Close()
                Entry.Dispose()
            Catch ex As Exception
            End Try
            Entry = New DirectoryEntry(RootPath)
            Entry.RefreshCache()

            ' The outer directory gets an empty path with no read or write access, so it serves
            ' only as a container for the inner one.
            NewVDir = Entry.Children.Add(FirstFolderName2, "IIsFtpVirtualDir")
            NewVDir.Properties("Path")(0) = ""
            NewVDir.Properties("AccessRead")(0) = False
            NewVDir.Properties("AccessWrite")(0) = False
            NewVDir.Properties("DontLog")(0) = True

            NewVDir.CommitChanges()
            Entry.CommitChanges()

            NewVDir.Close()
            Entry.Close()
            Entry.Dispose()
            NewVDir.Dispose()

            ' The outer entry is reopened after its commit so that the inner directory can be
            ' added beneath it.
            Entry = New DirectoryEntry(RootPath & "/" & FirstFolderName2)
            Entry.RefreshCache()
            NewVDir = Entry.Children.Add(SecondFolderName2, "IIsFtpVirtualDir")
            NewVDir.Properties("Path")(0) = VDirPath
            ' Upload gives read and write. Download gives read only.
            If isUpload = True Then
                NewVDir.Properties("AccessRead")(0) = True
                NewVDir.Properties("AccessWrite")(0) = True
            Else
                NewVDir.Properties("AccessRead")(0) = True
                NewVDir.Properties("AccessWrite")(0) = False

            End If
            NewVDir.Properties("DontLog")(0) = True

            NewVDir.CommitChanges()
            Entry.CommitChanges()

            NewVDir.Close()
            Entry.Close()
            Entry.Dispose()
            NewVDir.Dispose()

        Catch ex As Exception
            If Not NewVDir Is Nothing Then NewVDir.Dispose()
            If Not Entry Is Nothing Then Entry.Dispose()
            LogOff()
            RetError = RetError + "Error in garmeTix module, FTPDownload function: " + ex.Message + ". See Readme.htm, Troubleshooting section or contact with developer, developer@support.example"

        End Try
        ' Runs after success and after an exception. The function always returns Nothing, so
        ' callers look only at RetError.
        LogOff()
        Return Nothing
    End Function

End Module
