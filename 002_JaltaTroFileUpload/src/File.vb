''' <summary>
''' Describes one uploaded file held in a temporary file: SaveAs moves it to Path, and Delete
''' removes it.
''' </summary>
Public Class File

    Public GUID As String
    Public FileName As String
    Public ContentLength As Long
    Public TempPath As String
    Public ContentType As String

    Public Sub SaveAs(ByRef Path As String)
        System.IO.File.Move(Me.TempPath, Path)
    End Sub

    Public Sub Delete()
        System.IO.File.Delete(Me.TempPath)
    End Sub

End Class
