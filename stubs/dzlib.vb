' STAND-IN: a small replacement for the zip component (dzlib.CDZIPLib.CDZipNET / CDUnZipNET) that
' SELBERIO's zip pages drive. The real component can't be had here; this one keeps only the
' members those pages call. Archives are read with System.IO.Compression and written with
' SharpZipLib, because Mono's System.IO.Compression compresses every entry and can't store one.
Imports System.IO
Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib.Zip
Imports ZipFile = ICSharpCode.SharpZipLib.Zip.ZipFile
Imports System.Text.RegularExpressions

Namespace dzlib.CDZIPLib

    ''' <summary>Shared helpers of the two classes.</summary>
    Friend Module ZipNames
        ''' <summary>Splits a list of quoted ("a b" with "" for a quote) or bare items.</summary>
        Function SplitItems(ByVal list As String) As List(Of String)
            Dim items As New List(Of String)
            If list Is Nothing Then Return items
            For Each m As Match In Regex.Matches(list, """((?:[^""]|"""")*)""|(\S+)")
                If m.Groups(1).Success Then items.Add(m.Groups(1).Value.Replace("""""", """")) Else items.Add(m.Groups(2).Value)
            Next
            Return items
        End Function

        ''' <summary>Zip entry names use "/"; paths given with "\" are turned round.</summary>
        Function EntryName(ByVal name As String) As String
            Return name.Replace("\", "/")
        End Function

        ''' <summary>DOS wildcards: "*.*" and "*" match every name.</summary>
        Function MatchesWildcard(ByVal name As String, ByVal pattern As String) As Boolean
            If pattern = "*.*" OrElse pattern = "*" Then Return True
            Dim re As String = "^" & Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$"
            Return Regex.IsMatch(name, re, RegexOptions.IgnoreCase)
        End Function
    End Module

    Public Class CDZipNET
        Public Enum DZACTION
            DZACTION_ADD = 1
            ACTION_ADD = 1
            ZIP_DELETE = 3
        End Enum

        Public Enum ZIPSUBOPTION
            NoEndSlashes = 1
        End Enum

        Public ZIPFile As String = ""
        Public ItemList As String = ""
        Public RecurseFlag As Boolean
        Public IncludeOnlyFollowingFlag As Boolean
        Public IncludeFollowing As String = ""
        Public NoDirectoryNamesFlag As Boolean
        Public NoDirectoryEntriesFlag As Boolean
        Public CompressionFactor As Integer = 5
        Public StoreSuffixes As String = ""
        Public DontCompressTheseSuffixesFlag As Boolean
        ' These only quiet the component's own windows; nothing here shows any.
        Public QuietFlag As Boolean
        Public AllQuiet As Boolean
        Public WaitSeconds As Integer
        Public IncludeSysandHiddenFlag As Boolean
        Public ZipSubOptions As Integer
        Public ErrorCode As Integer

        ''' <summary>Setting the action runs it; ErrorCode then holds its result.</summary>
        Public WriteOnly Property ActionDZ() As DZACTION
            Set(ByVal value As DZACTION)
                ErrorCode = 0
                If value = DZACTION.ZIP_DELETE Then DeleteItems() Else AddItems()
            End Set
        End Property

        ''' <summary>Files and (unless NoDirectoryEntriesFlag) folders that the ItemList names,
        ''' keyed by entry name; a value of Nothing is a folder entry.</summary>
        Private Function Collect() As SortedDictionary(Of String, String)
            Dim found As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim filterDir As String = Nothing, filterName As String = Nothing
            If IncludeOnlyFollowingFlag AndAlso IncludeFollowing <> "" Then
                Dim f As String = EntryName(SplitItems(IncludeFollowing)(0))
                filterDir = If(f.Contains("/"), f.Substring(0, f.LastIndexOf("/") + 1), "")
                filterName = f.Substring(filterDir.Length)
            End If
            ' The archive being written is never taken into itself.
            Dim self As String = If(ZIPFile = "", "", Path.GetFullPath(ZIPFile.Replace("\", "/")))
            For Each item As String In SplitItems(ItemList)
                Dim folder As String = Path.GetDirectoryName(item.Replace("\", "/"))
                Dim pattern As String = Path.GetFileName(item.Replace("\", "/"))
                If Not Directory.Exists(folder) Then Continue For
                Dim options As SearchOption = If(RecurseFlag, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
                For Each file As String In Directory.GetFiles(folder, "*", options)
                    Dim rel As String = EntryName(file.Substring(folder.Length).TrimStart("/"c, "\"c))
                    If Not MatchesWildcard(Path.GetFileName(file), pattern) OrElse Path.GetFullPath(file) = self Then Continue For
                    If filterDir IsNot Nothing AndAlso Not (rel.StartsWith(filterDir, StringComparison.OrdinalIgnoreCase) AndAlso MatchesWildcard(Path.GetFileName(rel), filterName)) Then Continue For
                    found(If(NoDirectoryNamesFlag, Path.GetFileName(rel), rel)) = file
                Next
                If RecurseFlag AndAlso Not NoDirectoryEntriesFlag AndAlso Not NoDirectoryNamesFlag Then
                    For Each dir As String In Directory.GetDirectories(folder, "*", options)
                        Dim rel As String = EntryName(dir.Substring(folder.Length).TrimStart("/"c, "\"c)) & "/"
                        If filterDir IsNot Nothing AndAlso Not rel.StartsWith(filterDir, StringComparison.OrdinalIgnoreCase) Then Continue For
                        found(rel) = Nothing
                    Next
                End If
            Next
            Return found
        End Function

        Private Function IsStored(ByVal file As String) As Boolean
            If CompressionFactor = 0 Then Return True
            If Not DontCompressTheseSuffixesFlag OrElse StoreSuffixes = "" Then Return False
            Dim ext As String = Path.GetExtension(file).TrimStart("."c)
            For Each suffix As String In StoreSuffixes.Split(New Char() {":"c, ";"c, ","c, "|"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                If String.Compare(suffix.TrimStart("."c), ext, True) = 0 Then Return True
            Next
            Return False
        End Function

        Private Function OpenArchive(ByVal create As Boolean) As ZipFile
            Try
                If create Then Return ICSharpCode.SharpZipLib.Zip.ZipFile.Create(ZIPFile.Replace("\", "/"))
                Return New ZipFile(ZIPFile.Replace("\", "/"))
            Catch ex As ZipException
                ErrorCode = 3
            Catch ex As Exception
                ' A missing, locked or unnamed archive file.
                ErrorCode = If(create, 15, 18)
            End Try
            Return Nothing
        End Function

        Private Sub AddItems()
            Dim items As SortedDictionary(Of String, String) = Collect()
            If items.Count = 0 Then ErrorCode = 12 : Return
            Dim archive As ZipFile = OpenArchive(Not File.Exists(ZIPFile))
            If archive Is Nothing Then Return
            Try
                CType(archive.EntryFactory, ZipEntryFactory).IsUnicodeText = True
                archive.BeginUpdate()
                For Each item As KeyValuePair(Of String, String) In items
                    ' An entry of the same name is replaced.
                    If item.Value Is Nothing Then
                        archive.AddDirectory(item.Key)
                    Else
                        Dim entry As ZipEntry = archive.EntryFactory.MakeFileEntry(item.Value, item.Key, True)
                        entry.CompressionMethod = If(IsStored(item.Value), CompressionMethod.Stored, CompressionMethod.Deflated)
                        archive.Add(New StaticDiskDataSource(item.Value), entry)
                    End If
                Next
                archive.CommitUpdate()
            Catch ex As Exception
                ErrorCode = 11
            Finally
                archive.Close()
            End Try
        End Sub

        Private Sub DeleteItems()
            If Not File.Exists(ZIPFile) Then ErrorCode = 13 : Return
            Dim archive As ZipFile = OpenArchive(False)
            If archive Is Nothing Then Return
            Dim removed As Boolean = False
            Try
                archive.BeginUpdate()
                For Each name As String In SplitItems(ItemList)
                    For Each entry As ZipEntry In archive
                        If String.Compare(EntryName(entry.Name), EntryName(name), True) = 0 Then archive.Delete(entry) : removed = True
                    Next
                Next
                archive.CommitUpdate()
            Catch ex As Exception
                ErrorCode = 14
            Finally
                archive.Close()
            End Try
            If Not removed AndAlso ErrorCode = 0 Then ErrorCode = 12
        End Sub
    End Class

    Public Class CDUnZipNET
        Public Enum DUZACTION
            UNZIP_COUNTALLZIPMEMBERS = 1
            action_getDIRList2 = 1
            UNZIP_GETINDEXEDZIPINFO = 2
            action_getDIRListData2 = 2
            UNZIP_EXTRACT = 3
            action_extract = 3
        End Enum

        Public Enum UNZIPSUBOPTION
            option_extract_with_subdirs = 2
        End Enum

        Public ZIPFile As String = ""
        Public Filespec As String = ""
        Public Destination As String = ""
        Public OverwriteFlag As Boolean
        Public UnZIPIndex As Integer
        Public ReturnCount As Integer
        Public zi_FileName As String = ""
        Public zi_oSize As Long
        ' These only quiet or tune the component's own windows and options.
        Public RecurseFlag As Boolean
        Public NoDirectoryItemsFlag As Boolean
        Public QuietFlag As Boolean
        Public AllQuiet As Boolean
        Public WaitSeconds As Integer
        Public UnzipSubOptions As Integer
        Public ErrorCode As Integer

        ''' <summary>Setting the action runs it; ErrorCode then holds its result.</summary>
        Public WriteOnly Property ActionDZ() As DUZACTION
            Set(ByVal value As DUZACTION)
                ErrorCode = 0
                If Not File.Exists(ZIPFile) Then ErrorCode = 9 : Return
                Try
                    Using archive As New ZipArchive(File.OpenRead(ZIPFile), ZipArchiveMode.Read)
                        Select Case value
                            Case DUZACTION.UNZIP_COUNTALLZIPMEMBERS
                                ReturnCount = archive.Entries.Count
                            Case DUZACTION.UNZIP_GETINDEXEDZIPINFO
                                If UnZIPIndex < 0 OrElse UnZIPIndex >= archive.Entries.Count Then ErrorCode = 25 : Return
                                zi_FileName = EntryName(archive.Entries(UnZIPIndex).FullName)
                                zi_oSize = archive.Entries(UnZIPIndex).Length
                            Case DUZACTION.UNZIP_EXTRACT
                                Extract(archive)
                        End Select
                    End Using
                Catch ex As InvalidDataException
                    ErrorCode = 3
                Catch ex As IOException
                    ErrorCode = 29
                End Try
            End Set
        End Property

        Private Sub Extract(ByVal archive As ZipArchive)
            Dim names As List(Of String) = SplitItems(Filespec)
            Dim matched As Boolean = False, skipped As Boolean = False
            Dim folder As String = Path.GetFullPath(Destination.Replace("\", "/")).TrimEnd("/"c) & "/"
            For Each entry As ZipArchiveEntry In archive.Entries
                Dim entryPath As String = EntryName(entry.FullName)
                Dim wanted As Boolean = False
                For Each name As String In names
                    If MatchesWildcard(entryPath, EntryName(name)) Then wanted = True
                Next
                If Not wanted Then Continue For
                matched = True
                ' Entries are taken relative to Destination; one that would land outside it is
                ' left out.
                Dim target As String = Path.GetFullPath(folder & entryPath.TrimStart("/"c))
                If Not (target & "/").StartsWith(folder) Then skipped = True : Continue For
                If entryPath.EndsWith("/") Then
                    Directory.CreateDirectory(target)
                    Continue For
                End If
                If File.Exists(target) AndAlso Not OverwriteFlag Then skipped = True : Continue For
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                Try
                    If File.Exists(target) Then File.SetAttributes(target, FileAttributes.Normal)
                    entry.ExtractToFile(target, True)
                Catch ex As UnauthorizedAccessException
                    ErrorCode = 28
                    Return
                End Try
            Next
            If Not matched Then ErrorCode = 11 Else If skipped Then ErrorCode = 49
        End Sub
    End Class

End Namespace
