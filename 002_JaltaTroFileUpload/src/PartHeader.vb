''' <summary>
''' Holds the name, filename and content type read from one part's header.
''' </summary>
Friend Class PartHeader
    Public _partName As String = Nothing
    Public _partFilename As String = Nothing
    Public _partContentType As String = Nothing

End Class
