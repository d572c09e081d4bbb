' STAND-IN: a small replacement for the NTFS alternate-data-streams library (NTFS.FileStreams,
' NTFS.StreamInfo) that SELBERIO uses for custom properties. This file system has no named
' streams, so each stream of a file or folder is kept as an ordinary file under one store folder
' outside the users' folders: <temp>/ntfs-streams/<escaped full path>/<escaped stream name>.
Imports System.IO

Namespace NTFS

    Public Class StreamInfo
        Private Store As String
        Public Name As String

        Friend Sub New(ByVal storeFolder As String, ByVal streamName As String)
            Store = storeFolder
            Name = streamName
        End Sub

        Private ReadOnly Property DataPath() As String
            Get
                Return Path.Combine(Store, Uri.EscapeDataString(Name))
            End Get
        End Property

        Public Function Open(ByVal mode As FileMode, ByVal access As FileAccess) As FileStream
            Directory.CreateDirectory(Store)
            Return New FileStream(DataPath, mode, access)
        End Function

        Public Sub Delete()
            File.Delete(DataPath)
        End Sub
    End Class

    Public Class FileStreams
        Implements IEnumerable

        Private Store As String

        Public Sub New(ByVal filePath As String)
            Dim full As String = Path.GetFullPath(filePath.Replace("\", "/")).TrimEnd("/"c)
            Store = Path.Combine(Path.GetTempPath(), "ntfs-streams", Uri.EscapeDataString(full))
        End Sub

        Private Function Names() As List(Of String)
            Dim list As New List(Of String)
            If Directory.Exists(Store) Then
                For Each f As String In Directory.GetFiles(Store)
                    list.Add(Uri.UnescapeDataString(Path.GetFileName(f)))
                Next
                list.Sort(StringComparer.OrdinalIgnoreCase)
            End If
            Return list
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return Names().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As StreamInfo
            Get
                ' Stream names don't tell case: an existing stream keeps the case it was made with.
                Dim i As Integer = IndexOf(name)
                If i <> -1 Then name = Names()(i)
                Return New StreamInfo(Store, name)
            End Get
        End Property

        Public Function IndexOf(ByVal name As String) As Integer
            Return Names().FindIndex(Function(n) String.Compare(n, name, True) = 0)
        End Function

        ''' <summary>Creates the stream empty when it is not there yet.</summary>
        Public Function Add(ByVal name As String) As Integer
            If IndexOf(name) = -1 Then Item(name).Open(FileMode.OpenOrCreate, FileAccess.Write).Close()
            Return IndexOf(name)
        End Function

        Public Function GetEnumerator() As StreamEnumerator
            Return New StreamEnumerator(Me)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Class StreamEnumerator
            Implements IEnumerator
            Private Owner As FileStreams
            Private List As List(Of String)
            Private Index As Integer = -1

            Friend Sub New(ByVal streams As FileStreams)
                Owner = streams
                List = streams.Names()
            End Sub

            Public ReadOnly Property Current() As Object Implements IEnumerator.Current
                Get
                    Return Owner(List(Index))
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Index += 1
                Return Index < List.Count
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                Index = -1
            End Sub
        End Class
    End Class

End Namespace
