' Takes over multipart POSTs to the upload page in BeginRequest: the body is read from the
' HttpWorkerRequest in slices, each file part is streamed into its own temp file, and part headers
' and text fields are copied into a replacement body. Slices collect in a scan buffer where the
' delimiter searches run, while position variables follow each part from delimiter to header end
' to next delimiter. Progress figures, any error and the finished File objects go to Application
' state under keys built from the guid query value, read back by the Shared getters. Reflection
' makes the rebuilt body what Request.Form parses.
Imports System.Globalization
Imports System.Reflection

Public Class UploadModule
    Implements System.Web.IHttpModule

    ''' <summary>
    ''' BeginRequest and IsUploadPage read both keys from Application state, so the values must be
    ''' there before the first upload request: the first gives the byte count asked of each
    ''' ReadEntityBody call, the second the path fragment that selects the upload page.
    ''' </summary>
    Private Const bufferSizeKey As String = "UPLOAD_BUFFER_SIZE" ' из web.config
    Private Const PageUploadPathKey As String = "UPLOAD_PAGE" ' из web.config

    ''' <summary>
    ''' Replaced by a new lock at the start of each upload handled in BeginRequest and taken by
    ''' every set* writer; each writer waits up to TIMEOUT, and AcquireWriterLock throws
    ''' ApplicationException when that time runs out.
    ''' </summary>
    Private rwl As System.Threading.ReaderWriterLock ' для синхронизации потоков при записи в Application
    Private Const TIMEOUT As Integer = 1000 ' таймаут для ожидания блокировки, мсек

    ''' <summary>
    ''' Byte value of '-', used to count and skip the leading dashes of an encoded delimiter.
    ''' </summary>
    Private Defis As Byte = 45 '"-"

    Public Sub Dispose() Implements System.Web.IHttpModule.Dispose

    End Sub

    Public Sub Init(ByVal app As System.Web.HttpApplication) Implements System.Web.IHttpModule.Init
        ' BeginRequest runs before the page handler, so the body is read and replaced before page
        ' code reads Request.Form.
        AddHandler app.BeginRequest, New EventHandler(AddressOf context_BeginRequest)
        AddHandler app.Error, New EventHandler(AddressOf context_Error)
        AddHandler app.EndRequest, New EventHandler(AddressOf context_EndRequest)
    End Sub

    ''' <summary>
    ''' Stores the request's ContentLength under the total-size key for GetTotalSize; a Nothing
    ''' value removes the entry first.
    ''' </summary>
    Private Sub setTotalSize(ByRef contentLengthKey As String, ByVal size As Object)
        rwl.AcquireWriterLock(TIMEOUT)
        Try
            If size Is Nothing Then System.Web.HttpContext.Current.Application.Remove(contentLengthKey)
            System.Web.HttpContext.Current.Application(contentLengthKey) = size
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Records the exception caught in BeginRequest under the error key, replacing any earlier one,
    ''' so GetError returns the latest failure.
    ''' </summary>
    Private Sub setError(ByRef errorKey As String, ByRef ex As Exception)
        rwl.AcquireWriterLock(TIMEOUT)
        Try
            System.Web.HttpContext.Current.Application.Remove(errorKey)
            System.Web.HttpContext.Current.Application(errorKey) = ex
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Stores bytes received so far, the preloaded count plus every read, once before the read loop
    ''' and again after each read.
    ''' </summary>
    Private Sub SetCurrentSize(ByRef uploadKey As String, ByVal size As Object)
        rwl.AcquireWriterLock(TIMEOUT)
        Try
            If size Is Nothing Then System.Web.HttpContext.Current.Application.Remove(uploadKey)
            System.Web.HttpContext.Current.Application(uploadKey) = size
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the ContentLength stored for the upload with this guid, or Nothing before
    ''' BeginRequest stores it; the uploadlength suffix must match the key BeginRequest builds.
    ''' </summary>
    Public Shared Function GetTotalSize(ByVal guid As String) As Object
        Dim rwl As New System.Threading.ReaderWriterLock
        Try
            rwl.AcquireReaderLock(TIMEOUT)
            Return System.Web.HttpContext.Current.Application(guid & "uploadlength")
        Finally
            rwl.ReleaseReaderLock()
        End Try
    End Function
    ''' <summary>
    ''' Returns bytes received so far for this guid; with GetTotalSize it gives the share done, e.g.
    ''' 250000 of 1000000 is 25%.
    ''' </summary>
    Public Shared Function GetCurrentSize(ByVal guid As String) As Object
        Dim rwl As New System.Threading.ReaderWriterLock
        Try
            rwl.AcquireReaderLock(TIMEOUT)
            Return System.Web.HttpContext.Current.Application(guid & "uploadprogress")
        Finally
            rwl.ReleaseReaderLock()
        End Try
    End Function

    ''' <summary>
    ''' Stores seconds elapsed in the current rate window: the Integer 0 before the loop, then a
    ''' Double after each read.
    ''' </summary>
    Private Sub setSecondsDone(ByRef secondsDoneKey As String, ByVal val As Object)
        rwl.AcquireWriterLock(TIMEOUT)
        Try
            If val Is Nothing Then System.Web.HttpContext.Current.Application.Remove(secondsDoneKey)
            System.Web.HttpContext.Current.Application(secondsDoneKey) = val
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value from setSecondsDone, which falls back toward 0 each time the rate window
    ''' restarts.
    ''' </summary>
    Public Shared Function GetSecondsDone(ByVal guid As String) As Object
        Dim rwl As New System.Threading.ReaderWriterLock
        Try
            rwl.AcquireReaderLock(TIMEOUT)
            Return System.Web.HttpContext.Current.Application(guid & "secondsdone")
        Finally
            rwl.ReleaseReaderLock()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Exception stored by setError for this guid, or Nothing when the upload has
    ''' raised none.
    ''' </summary>
    Public Shared Function GetError(ByVal guid As String) As Object
        Dim rwl As New System.Threading.ReaderWriterLock
        Try
            rwl.AcquireReaderLock(TIMEOUT)
            Return System.Web.HttpContext.Current.Application(guid & "error")
        Finally
            rwl.ReleaseReaderLock()
        End Try
    End Function

    ''' <summary>
    ''' Stores the estimated seconds until the whole body has arrived, computed from the last closed
    ''' rate window.
    ''' </summary>
    Private Sub setSecondsLeft(ByRef secondsLeftKey As String, ByVal val As Object)
        rwl.AcquireWriterLock(TIMEOUT)
        Try
            If val Is Nothing Then System.Web.HttpContext.Current.Application.Remove(secondsLeftKey)
            System.Web.HttpContext.Current.Application(secondsLeftKey) = val
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the last seconds-left estimate; the entry is absent until some read lands at least
    ''' one second into a window.
    ''' </summary>
    Public Shared Function GetSecondsLeft(ByVal guid As String) As Object
        Dim rwl As New System.Threading.ReaderWriterLock
        Try
            rwl.AcquireReaderLock(TIMEOUT)
            Return System.Web.HttpContext.Current.Application(guid & "secondsleft")
        Finally
            rwl.ReleaseReaderLock()
        End Try
    End Function

    ''' <summary>
    ''' Stores the rate of the last closed window in bytes per second as a Double.
    ''' </summary>
    Private Sub setBytesPerSecond(ByRef bytesPerSecondKey As String, ByVal val As Object)
        rwl.AcquireWriterLock(TIMEOUT)
        Try
            If val Is Nothing Then System.Web.HttpContext.Current.Application.Remove(bytesPerSecondKey)
            System.Web.HttpContext.Current.Application(bytesPerSecondKey) = val
        Finally
            rwl.ReleaseWriterLock()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the last rate; like the seconds-left value, it is absent until the first window of
    ''' one second or more closes.
    ''' </summary>
    Public Shared Function GetBytesPerSecond(ByVal guid As String) As Object
        Dim rwl As New System.Threading.ReaderWriterLock
        Try
            rwl.AcquireReaderLock(TIMEOUT)
            Return System.Web.HttpContext.Current.Application(guid & "bytespersecond")
        Finally
            rwl.ReleaseReaderLock()
        End Try
    End Function

    ''' <summary>
    ''' Decides whether BeginRequest takes over: a request with a non-empty flash8 query value is
    ''' left alone, otherwise any path containing the UPLOAD_PAGE value, both lowered, qualifies.
    ''' For example, /upload.aspx matches the path /Site/Upload.aspx.
    ''' </summary>
    Private Function IsUploadPage() As Boolean
        Dim app As System.Web.HttpApplication = System.Web.HttpContext.Current.ApplicationInstance

        'Флеш 8 не умеет passeThrow. Его запрос оставляем IIS-у, иначе разбираемся
        If app.Request.QueryString("flash8") <> "" Then Return False

        Dim currentPath As String = app.Request.Path.ToLower()
        ' Request.Path excludes the query string, so only the file path is matched.
        If currentPath.IndexOf(app.Application(PageUploadPathKey).tolower) <> -1 Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Function GetBoundary(ByRef Request As System.Web.HttpRequest) As String
        If Request.ServerVariables("REQUEST_METHOD").ToUpper <> "POST" Then Return ""
        Dim Boundary As String
        Dim ContentType As String
        Dim I As Integer
        ContentType = Request.ServerVariables("HTTP_Content_Type")
        ' Falls back to the CONTENT_TYPE server variable when the header variable is empty.
        If ContentType.Length = 0 Then ContentType = Request.ServerVariables("CONTENT_TYPE")
        If ContentType.ToLower().StartsWith("multipart/form-data") = False Then Return ""
        I = ContentType.ToLower().IndexOf("boundary=")
        If I = -1 Then Return ""
        ' The content type was checked to start with multipart/form-data, so boundary= cannot sit
        ' at index 0 and I > 0 holds whenever it was found.
        If I > 0 Then Boundary = ContentType.Substring(I + 9, ContentType.Length - (I + 9))
        I = ContentType.ToLower().IndexOf("boundary=")
        If I > 0 Then
            ' Keeps only the part of the token before a comma.
            I = Boundary.IndexOf(",")
            If I <> -1 Then
                Boundary = Left(Boundary, I)
            End If
        End If
        Return Boundary
    End Function

    ''' <summary>
    ''' Grows buffer so used + extra bytes fit, at least doubling it; ReDim Preserve keeps the bytes
    ''' and ByRef hands the new array back to the caller. With length 80961, used 80000 and extra
    ''' 2000, the new length is max(161922, 82000) = 161922.
    ''' </summary>
    Private Sub EnsureCapacity(ByRef buffer() As Byte, ByVal used As Long, ByVal extra As Long)
        If used + extra <= buffer.Length Then Exit Sub
        Dim newSize As Long = Math.Max(buffer.Length * 2L, used + extra)
        ReDim Preserve buffer(CInt(newSize) - 1)
    End Sub

    ''' <summary>
    ''' Encodes text with the request's chosen encoding, the same one that decodes part headers, so
    ''' delimiters and inserted markers compare and write as matching bytes.
    ''' </summary>
    Private Function StrToByteArray(ByRef _encoding As System.Text.Encoding, ByVal str As String) As Byte()
        Return _encoding.GetBytes(str)
    End Function

    ' Новая процедура, которая возвращает смещение не символов, а байт.
    Public Function InStrB(ByVal StartPos As Long, ByRef targetarr() As Byte, ByRef searcharr() As Byte, Optional ByRef EndPos As Long = -1) As Integer
        ' Brute-force byte search: returns the first index from StartPos to EndPosition where all
        ' of searcharr matches, else -1. A given EndPos limits where a match may start, not where
        ' it ends, so compared bytes may lie up to searcharr.Length - 1 past it. StartPos below 0
        ' or too near the end returns -1 at once.
        Dim cnt As Integer
        Dim ii As Long
        Dim kk As Long
        Dim EndPosition As Long
        Dim MaxPos As Integer

        If ((StartPos < 0) Or (StartPos > targetarr.Length - searcharr.Length)) Then Return -1

        If EndPos <> -1 Then
            EndPosition = EndPos
        Else
            EndPosition = targetarr.Length - searcharr.Length
        End If

        MaxPos = searcharr.Length - 1

        For ii = StartPos To EndPosition
            cnt = 0
            For kk = 0 To MaxPos
                If targetarr(ii + kk) <> searcharr(kk) Then Exit For
                cnt += 1
            Next
            If cnt = searcharr.Length Then Return ii
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Быстрый поиск boundary.
    ''' </summary>
    Public Function InStrB_Boundary(ByRef Boundary() As Byte, ByRef CloseBoundary() As Byte, ByVal DeficesInBoundary As Integer, ByVal StartPos As Long, ByRef TargetArr() As Byte, Optional ByRef isCloseBoundary As Boolean = False, Optional ByRef EndPos As Long = -1) As Integer
        ' Finds the next delimiter from StartPos by comparing the closing form at each candidate;
        ' the plain form is reported when exactly Boundary.Length bytes matched before the first
        ' mismatch. isCloseBoundary says which was found and reaches the caller through ByRef. For
        ' --abc, bytes --abc followed by CRLF stop at 5 and give a plain delimiter, while --abc--
        ' matches all 7 and gives the closing one.
        Dim cnt As Integer
        Dim ii As Long
        Dim kk As Long
        Dim EndPosition As Long
        Dim CloseBoundaryLen As Integer = CloseBoundary.Length
        Dim DefisCOunt As Boolean = False

        ' A StartPos past the array or an EndPos before StartPos throws; too little room for a
        ' closing delimiter is only a miss and returns -1.
        If StartPos < 0 Or StartPos > TargetArr.Length Then Throw New System.ArgumentOutOfRangeException
        If EndPos <> -1 AndAlso EndPos < StartPos Then Throw New System.ArgumentException("StartPos is greater than EndPos")
        If StartPos > TargetArr.Length - CloseBoundaryLen Then Return -1 ' в массиве поиска недостаточно элементов
        If EndPos <> -1 AndAlso EndPos - StartPos < CloseBoundaryLen Then Return -1

        ' The last candidate lies CloseBoundaryLen bytes before the end, e.g. EndPos 5000 and a
        ' 44-byte closing form give 4956, so a plain delimiter in the final bytes is found only
        ' after more data extends the buffer.
        If EndPos <> -1 Then
            EndPosition = EndPos - CloseBoundaryLen
        Else
            EndPosition = TargetArr.Length - CloseBoundaryLen
        End If

        ii = StartPos
        Do While (ii <= EndPosition)
            cnt = 0
            ' Skip step: a delimiter starting anywhere from ii to ii + DeficesInBoundary - 1 needs
            ' a '-' at ii + DeficesInBoundary - 1, so any other byte there lets ii jump by
            ' DeficesInBoundary - 1. With token ----abc the delimiter opens with 6 dashes and ii
            ' advances 5 at a time.
            If DeficesInBoundary >= 2 AndAlso _
                   DefisCOunt = False AndAlso TargetArr(ii + DeficesInBoundary - 1) <> Defis Then ' первые символы --------.. не -, ни разу не было - . Причем в инициаторе !
                ii += DeficesInBoundary - 1
            Else
                ' A mismatch turns DefisCOunt back to False and a full match returns, so the skip
                ' test applies again on the next step.
                DefisCOunt = True
                For kk = 0 To CloseBoundaryLen - 1
                    If TargetArr(ii + kk) = CloseBoundary(kk) Then
                        cnt += 1
                    Else
                        DefisCOunt = False
                        Exit For
                    End If
                Next

                If cnt = CloseBoundaryLen Then
                    isCloseBoundary = True
                    Return ii
                End If
                ' The closing form is the plain form plus --, so a compare that stops right after
                ' Boundary.Length bytes has matched the plain delimiter.
                If cnt = Boundary.Length Then
                    isCloseBoundary = False
                    Return ii
                End If
                ii += 1
            End If

        Loop
        Return -1
    End Function


    ''' <summary>
    ''' Scans Head from StartPos through EndPos for the next LF; when a CR precedes it the LF's own
    ''' index is returned, so a slice from StartPos to the result is the line ending in its CR, and
    ''' result + 1 is the first byte past the LF. Returns -1 when no LF is in range.
    ''' </summary>
    Private Function GetNextLine(ByRef Head() As Byte, ByRef StartPos As Long, ByRef EndPos As Long) As Long
        Dim currentPos As Long = StartPos
        Dim nextLinePos As Long = -1
        While (currentPos <= EndPos)
            If Head(currentPos) = &HA Then
                nextLinePos = currentPos + 1
                If currentPos <> 0 AndAlso Head(currentPos - 1) = &HD Then
                    nextLinePos = currentPos
                End If
                Exit While
            End If
            currentPos += 1
        End While
        Return nextLinePos
    End Function

    ''' <summary>
    ''' Finds name=" case-insensitively (invariant culture) in l from pos and returns the text up to
    ''' the next quote. Nothing means the attribute is absent or its quote never closes; empty
    ''' quotes give an empty string. From form-data; name="doc"; filename="a.txt" it returns doc for
    ''' name and a.txt for filename.
    ''' </summary>
    Private Function ExtractValueFromContentDispositionHeader(ByRef l As String, ByVal pos As Integer, ByRef name As String) As String
        Dim strToLookFor As String
        Dim valueStartPos As Integer
        Dim valueEndPos As Long

        strToLookFor = name + "=""" ' note that we expect a quote right after the = sign. This will cover most cases ...
        valueStartPos = CultureInfo.InvariantCulture.CompareInfo.IndexOf(l, strToLookFor, pos, CompareOptions.IgnoreCase)
        If (valueStartPos < 0) Then Return Nothing

        valueStartPos += strToLookFor.Length
        valueEndPos = l.IndexOf("""", valueStartPos) ' expecting an ending quote

        If (valueEndPos < 0) Then Return Nothing
        If (valueEndPos = valueStartPos) Then Return ""

        Return l.Substring(valueStartPos, CInt(valueEndPos - valueStartPos))
    End Function

    ''' <summary>
    ''' Decodes each CRLF-ended line between StartPos and EndPos, splits it at its first colon and
    ''' keeps only Content-Disposition (name and filename) and Content-Type (trimmed), matched
    ''' case-insensitively; lines without a colon are skipped. A field the part lacks stays Nothing,
    ''' which BeginRequest uses to tell file parts from text fields.
    ''' </summary>
    Private Function GetPartHeader(ByRef _encoding As System.Text.Encoding, ByRef Head() As Byte, ByRef StartPos As Long, ByRef EndPos As Long) As PartHeader
        Dim header As New PartHeader
        Dim currentPos As Long = StartPos
        Dim nextPos As Long
        header._partName = Nothing
        header._partFilename = Nothing
        header._partContentType = Nothing

        nextPos = GetNextLine(Head, currentPos, EndPos)
        Do Until nextPos = -1
            Dim Line As String = _encoding.GetString(Head, CInt(currentPos), CInt(nextPos - currentPos))

            Dim ptr As Integer = Line.IndexOf(":")
            If ptr >= 0 Then
                Dim str As String = Line.Substring(0, ptr)
                If (String.Compare(str, "Content-Disposition", True, CultureInfo.InvariantCulture) = 0) Then
                    header._partName = ExtractValueFromContentDispositionHeader(Line, ptr + 1, "name")
                    header._partFilename = ExtractValueFromContentDispositionHeader(Line, ptr + 1, "filename")
                Else
                    If (String.Compare(str, "Content-Type", True, CultureInfo.InvariantCulture) = 0) Then
                        header._partContentType = Line.Substring(ptr + 1).Trim()
                    End If
                End If
            End If
            ' Steps past the LF that ends the line.
            currentPos = nextPos + 1
            nextPos = GetNextLine(Head, currentPos, EndPos)
        Loop

        Return header
    End Function

    ''' <summary>
    ''' Counts the '-' bytes at the start of the encoded delimiter, stopping at the first other
    ''' byte: --abc gives 2 and ------abc gives 6. InStrB_Boundary uses the count for its skip step.
    ''' </summary>
    Private Function CountDefisesinBoundary(ByRef Boundary() As Byte)
        Dim ind As Integer
        Dim cnt As Integer = 0
        For ind = 0 To Boundary.Length - 1
            If Boundary(ind) = Defis Then
                cnt += 1
            Else
                Return cnt
            End If
        Next
        Return cnt
    End Function

    ' получаем ArrayList загруженных файлов
    Public Shared Function Files(ByVal guid As String) As System.Collections.ArrayList
        ' Returns the list BeginRequest creates for this guid and fills with one File per
        ' completed file part, or Nothing if no upload with this guid has started.
        Return System.Web.HttpContext.Current.Application(guid & "filesarraylist")
    End Function

    ''' <summary>
    ''' Works only when IsUploadPage agrees and the body is non-empty. The uploads' Application
    ''' entries are told apart solely by the guid query value the client sends.
    ''' </summary>
    Private Sub context_BeginRequest(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim currentPos As Long ' Сколько байт запроса уже прочитано
        '''''''
        Dim Boundary As String ' Уникальная последовательность разделения частей потока
        Dim CloseBoundary() As Byte ' Завершающий разделитель (--Boundary--)
        '''''''
        Dim bufferSize As Integer ' Размер читаемого под обработку блока из Request
        Dim encoding As System.Text.Encoding
        Dim stream As System.IO.FileStream
        Dim writer As System.IO.BinaryWriter
        Dim Form_Buffer() As Byte ' Порция, прочитанная из запроса
        Dim boundary_first As Byte()
        Dim cntDefis As Integer
        Dim new_boundary As Boolean
        Dim file_start As Boolean
        Dim readFromRequest As Boolean ' Нужно прочитать следующую порцию из запроса
        Dim SecondsDoneKey As String

        ''''''''''''''''''''''''''''''''''''''''''''
        Dim decodedFormBuffer() As Byte ' Текстовые части запроса, которые будут переданы IIS
        Dim decodedBufferLen As Long
        Dim part_start As Long
        Dim file_end As Long
        Dim data_start As Long

        Dim f_found_part_start As Boolean
        Dim f_found_boundary_first As Boolean
        Dim f_found_boundary_last As Boolean
        Dim buf_size As Long ' Количество байт в Form_Buffer
        Dim readPos As Long ' Сколько байт из Form_Buffer уже перенесено в scanBuffer
        Dim copyCount As Long
        Dim closeBoundaryFound As Boolean ' Найден завершающий разделитель
        Dim scanBuffer() As Byte ' Рабочий буфер поиска разделителей
        Dim scanBufferEnd As Long ' Количество байт в scanBuffer
        Dim scanBufferMax As Long
        Dim searchPos As Long ' Позиция в scanBuffer, с которой ищем
        Dim chunk_start As Long
        Dim chunk_end As Long
        Dim view_max As Integer ' Размер порции, переносимой в scanBuffer
        Dim readNext As Boolean ' Нужно перенести следующую порцию в scanBuffer
        Dim headerParsed As Boolean
        Dim bufferResized As Boolean
        Dim fileslistkey As String
        Dim path As String
        Dim uploadedFile As File
        Dim tempGuid As String
        Dim tempPath As String

        Dim header As PartHeader
        Dim parsingheader As Boolean

        Dim totalsizekey As String
        Dim currentsizekey As String
        Dim errorkey As String
        Dim secondsleftkey As String
        Dim bytespersecondkey As String

        Dim startTime As Date
        Dim secondsBegin As Date
        Dim elapsed As TimeSpan
        Dim bytesPerMs As Double
        Dim bytesDone As Long

        Dim request As System.Web.HttpWorkerRequest

        If IsUploadPage() Then
            Try
                rwl = New System.Threading.ReaderWriterLock

                Dim app As System.Web.HttpApplication = CType(sender, System.Web.HttpApplication)

                ' A zero-length body skips all processing, so ASP.NET reads the request as usual.
                If app.Context.Request.ContentLength > 0 Then
                    ' получаем переменные, связанные с ключами, служащие для хранения статистики текущей закачки участка потока в Application.
                    currentsizekey = app.Context.Request.QueryString("guid") & "uploadprogress"
                    errorkey = app.Context.Request.QueryString("guid") & "error"
                    totalsizekey = app.Context.Request.QueryString("guid") & "uploadlength"
                    SecondsDoneKey = app.Context.Request.QueryString("guid") & "secondsdone"
                    secondsleftkey = app.Context.Request.QueryString("guid") & "secondsleft"
                    bytespersecondkey = app.Context.Request.QueryString("guid") & "bytespersecond"
                    fileslistkey = app.Context.Request.QueryString("guid") & "filesarraylist"
                    ' Temp files go into this folder; an empty value ends the upload with an
                    ' exception stored under the error key, while a missing folder is detected
                    ' only when the first file part appears.
                    path = app.Application("UPLOAD_TEMP_PATH")
                    If path = "" Then Throw New Exception("Application(""UPLOAD_TEMP_PATH"") is empty")
                    If Not path.EndsWith("\") Then path &= "\"

                    ' Read late-bound from Application state and used as the byte count for each
                    ' ReadEntityBody call.
                    bufferSize = app.Application(bufferSizeKey) ' получаем размер буфера

                    ' The worker request gives raw access to the body: GetPreloadedEntityBody
                    ' returns what the host has already read and ReadEntityBody reads the rest.
                    request = CType(System.Web.HttpContext.Current, System.IServiceProvider).GetService(GetType(System.Web.HttpWorkerRequest))

                    ' Created before any part is parsed, so Files(guid) returns an empty list
                    ' rather than Nothing while the upload is under way.
                    app.Application(fileslistkey) = New System.Collections.ArrayList
                    setTotalSize(totalsizekey, app.Context.Request.ContentLength)

                    'charset
                    Dim rcharset As String = ""
                    Dim AllKeys() As String = app.Context.Request.Headers.AllKeys

                    ' Looks for a request header literally named charset, not the charset
                    ' parameter of Content-Type; if it repeats, the last value wins. An unknown
                    ' name makes GetEncoding throw and UTF-8 is used instead.
                    For i As Integer = 0 To AllKeys.GetUpperBound(0)
                        If AllKeys(i).ToLower = "charset" Then
                            Dim s_ As String()
                            s_ = app.Context.Request.Headers.GetValues(i)
                            For n As Integer = 0 To s_.GetUpperBound(0)
                                rcharset = s_(n)
                            Next
                        End If
                    Next
                    If rcharset <> "" Then
                        Try
                            encoding = System.Text.Encoding.GetEncoding(rcharset)
                        Catch ex As Exception
                            encoding = System.Text.Encoding.UTF8
                        End Try
                    Else
                        encoding = System.Text.Encoding.UTF8
                    End If

                    Boundary = Me.GetBoundary(app.Context.Request)

                    closeBoundaryFound = False
                    ' Both delimiters use the same encoding as the part headers, and the closing
                    ' form is the plain form plus --, which InStrB_Boundary relies on.
                    boundary_first = Me.StrToByteArray(encoding, "--" & Boundary)
                    CloseBoundary = Me.StrToByteArray(encoding, "--" & Boundary & "--")
                    cntDefis = CountDefisesinBoundary(boundary_first)

                    ' Начальные флаги ...............................
                    bufferResized = False
                    readFromRequest = False
                    buf_size = 0
                    ReDim Form_Buffer(bufferSize)

                    ' первое считывание - то, что IIS уже прочитал
                    ' Starts with the bytes IIS has already read; currentPos counts them as
                    ' received. A host that has read nothing yet returns Nothing.
                    Form_Buffer = request.GetPreloadedEntityBody
                    If Form_Buffer Is Nothing Then Form_Buffer = New Byte() {}
                    buf_size = Form_Buffer.Length
                    currentPos = Form_Buffer.Length

                    ' Значение возвратное: местоположение, в котором найдена требуемая последовательность (номер позиции)
                    part_start = -1
                    ' part_start, data_start and file_end index into scanBuffer: the current
                    ' part's delimiter, first body byte and next delimiter; -1 means not yet
                    ' found.
                    file_end = -1
                    data_start = -1

                    ' Начальные флаги 2............................
                    f_found_boundary_first = False
                    ' The three flags mark the current part's stages in order: delimiter found,
                    ' header ended, next delimiter found; they are reset together when a part
                    ' ends.
                    f_found_part_start = False
                    f_found_boundary_last = False

                    ' scanBuffer holds scanBufferMax + 1 bytes. At most view_max bytes are copied into it per
                    ' step when the rest does not fit.
                    view_max = 1000
                    ' Also the starting size of decodedFormBuffer, which EnsureCapacity grows;
                    ' scanBuffer keeps its size and stays in bounds through the compaction in the
                    ' loop.
                    scanBufferMax = 80960
                    ReDim decodedFormBuffer(80960)
                    decodedBufferLen = 0
                    ReDim scanBuffer(scanBufferMax)
                    scanBufferEnd = 0
                    ' searchPos is where the next delimiter or header search begins; chunk_start
                    ' and chunk_end mark the bytes last copied into scanBuffer, the only ones not
                    ' yet written out.
                    searchPos = 0
                    readNext = True
                    file_start = False
                    new_boundary = False
                    chunk_start = 0
                    chunk_end = 0
                    headerParsed = False
                    header = New PartHeader
                    parsingheader = False

                    startTime = Date.Now ' время начала обработки порции данных
                    secondsBegin = startTime
                    bytesDone = 0
                    SetCurrentSize(currentsizekey, currentPos)
                    ' The first rate window also counts the preloaded bytes.
                    bytesDone = currentPos
                    setSecondsDone(SecondsDoneKey, 0)

                    ' Основной цикл - пока другие аргументы не поступят - прочесываем считанный буфер
                    Do While 1 = 1

                        ' Set once scanBuffer holds nothing unprocessed, so the next chunk must come from
                        ' the request.
                        If readFromRequest Then ' Забираем следующую порцию из потока
                            ' On the first read Form_Buffer still holds the preloaded body; from
                            ' then on one array of the configured size is reused for every read.
                            If Not bufferResized Then
                                ReDim Form_Buffer(bufferSize - 1)
                                bufferResized = True
                            End If

                            ' The last read asks only for what remains: with ContentLength 10000,
                            ' currentPos 9000 and bufferSize 4096, bufferSize becomes 1000 and
                            ' stays so, as the body ends there.
                            If currentPos + bufferSize > app.Context.Request.ContentLength Then
                                bufferSize = app.Context.Request.ContentLength - currentPos
                            End If
                            ' Nothing is asked for once all is in (mod_mono fails on a read of 0
                            ' bytes). No more data ends the loop, and whatever was collected is
                            ' still pushed.
                            buf_size = If(bufferSize > 0, request.ReadEntityBody(Form_Buffer, bufferSize), 0)
                            If buf_size = 0 Then Exit Do
                            ' The fresh bytes are copied into scanBuffer next, starting at readPos
                            ' 0.
                            readNext = True
                            readFromRequest = False

                            currentPos = currentPos + buf_size
                            bytesDone = bytesDone + buf_size

                            SetCurrentSize(currentsizekey, currentPos)

                            ' подсчитываем секунды
                            elapsed = Date.Now.Subtract(secondsBegin)
                            ' Measured from the current window start, so this value falls back
                            ' toward 0 after each rate update.
                            setSecondsDone(SecondsDoneKey, elapsed.TotalSeconds)
                            ' Rate and time left are updated only once the window spans at least
                            ' one second, then the window restarts. With 200000 bytes in 1250 ms,
                            ' bytesPerMs is 160 and the rate 160000 bytes/s; with 800000 bytes
                            ' left the estimate is 5 seconds.
                            If elapsed.TotalSeconds >= 1 Then
                                bytesPerMs = bytesDone / elapsed.TotalMilliseconds
                                setBytesPerSecond(bytespersecondkey, bytesPerMs * 1000)

                                setSecondsLeft(secondsleftkey, (app.Context.Request.ContentLength - currentPos) / (bytesPerMs * 1000))

                                secondsBegin = Date.Now
                                bytesDone = 0
                            End If

                            readPos = 0
                        End If

                        ' Переносим очередную порцию из Form_Buffer в scanBuffer
                        If readNext Then
                            readNext = False
                            ' Once scanBuffer nears full, only its last 2 * view_max bytes are kept at the
                            ' front. With scanBufferEnd 79500, bytes 77500..79499 move to 0..1999, and
                            ' saved positions shift down by 77500.
                            If scanBufferEnd >= scanBufferMax - view_max * 2 Then
                                ' scanBuffer заполнен - оставляем в начале только последние байты
                                Array.Copy(scanBuffer, scanBufferEnd - view_max * 2, scanBuffer, 0, view_max * 2)
                                Array.Clear(scanBuffer, view_max * 2, scanBuffer.Length - view_max * 2)
                                ' Positions that fall before the kept tail are lost: searchPos
                                ' restarts at 0, and part_start or data_start become -1.
                                If searchPos > scanBufferEnd - view_max * 2 Then
                                    searchPos = searchPos - (scanBufferEnd - view_max * 2)
                                Else
                                    searchPos = 0
                                End If
                                If part_start > scanBufferEnd - view_max * 2 Then
                                    part_start = part_start - (scanBufferEnd - view_max * 2)
                                Else
                                    part_start = -1
                                End If
                                If data_start > scanBufferEnd - view_max * 2 Then
                                    data_start = data_start - (scanBufferEnd - view_max * 2)
                                Else
                                    data_start = -1
                                End If
                                scanBufferEnd = view_max * 2
                            End If
                            ' Copies all that remains in Form_Buffer when it fits in scanBuffer's
                            ' free space, else a view_max slice, leaving the rest for later
                            ' passes. With buf_size 4096, readPos 0 and scanBufferEnd 0, all 4096
                            ' bytes go in and the chunk spans 0 to 4096.
                            If buf_size - readPos < scanBufferMax - scanBufferEnd Then
                                copyCount = buf_size - readPos
                            Else
                                copyCount = view_max
                            End If
                            Array.Copy(Form_Buffer, readPos, scanBuffer, scanBufferEnd, copyCount)
                            readPos = readPos + copyCount
                            chunk_start = scanBufferEnd
                            scanBufferEnd = scanBufferEnd + copyCount
                            chunk_end = scanBufferEnd
                        End If

                        ' Тут ищем первый Boundary
                        If Not f_found_boundary_first Then
                            ' Searches from searchPos to the end of the data; if the first
                            ' delimiter found is already the closing one, closeBoundaryFound is
                            ' set through ByRef and the loop ends further down.
                            part_start = InStrB_Boundary(boundary_first, _
                                CloseBoundary, _
                                cntDefis, _
                                searchPos, _
                                scanBuffer, _
                                closeBoundaryFound, _
                                scanBufferEnd)
                            If part_start <> -1 Then ' нашли
                                f_found_boundary_first = True
                                ' The header search starts at the delimiter.
                                searchPos = part_start
                            End If
                        End If

                        ' Если часть началась, то ищем конец заголовка ....
                        If f_found_boundary_first And Not f_found_part_start Then
                            ' The header ends at the first blank line. data_start moves 4 bytes
                            ' past its CRLFCRLF, onto the first body byte. If the blank line is
                            ' not in scanBuffer yet, the search repeats after more bytes arrive.
                            data_start = Me.InStrB(searchPos, scanBuffer, StrToByteArray(encoding, vbCrLf), scanBufferEnd)
                            If data_start <> -1 Then
                                ' Starting one byte past the first CRLF keeps the delimiter line's
                                ' own CRLF from opening the blank-line match. With part_start 0
                                ' and a 5-byte delimiter, the first CRLF is at 5; if CRLFCRLF is
                                ' then found at 60, data_start becomes 64.
                                data_start = Me.InStrB(data_start + 1, scanBuffer, StrToByteArray(encoding, vbCrLf & vbCrLf), scanBufferEnd)
                                If data_start <> -1 Then
                                    f_found_part_start = True
                                    data_start = data_start + 4
                                    searchPos = data_start
                                End If
                            End If
                            ' Not found yet: both the next copy and, when Form_Buffer is spent,
                            ' the next read are requested.
                            If data_start = -1 Then
                                readNext = True
                                readFromRequest = True
                            End If
                        End If

                        ' Поиск конечного Boundary
                        If f_found_boundary_first And f_found_part_start And Not f_found_boundary_last Then
                            ' The part's header is handled once, in the pass where its body start
                            ' first becomes known; parsingheader stays True until the part's
                            ' ending delimiter is found.
                            If Not parsingheader Then
                                ' Заголовок части переписываем в текстовую часть запроса
                                EnsureCapacity(decodedFormBuffer, decodedBufferLen, data_start - part_start)
                                ' Delimiter line, header lines and blank line go into the output
                                ' unchanged, so the rebuilt body keeps its multipart structure.
                                Array.Copy(scanBuffer, part_start, decodedFormBuffer, decodedBufferLen, data_start - part_start)
                                decodedBufferLen = decodedBufferLen + (data_start - part_start)
                                header = GetPartHeader(encoding, scanBuffer, part_start, data_start)
                                ' A filename attribute, even an empty one, makes this a file part;
                                ' otherwise a name attribute makes it a text field.
                                If Not header._partFilename Is Nothing Then
                                    ' Файл - пишем во временный файл
                                    uploadedFile = New File
                                    uploadedFile.FileName = header._partFilename
                                    uploadedFile.ContentType = header._partContentType
                                    If Not System.IO.Directory.Exists(path) Then Throw New Exception("Folder " & path & " not exists!")
                                    ' Draws GUID names until none exists in the folder; the GUID
                                    ' and full path are kept on the File so the temp file can be
                                    ' found later.
                                    Do
                                        tempGuid = System.Guid.NewGuid.ToString
                                        tempPath = path & tempGuid & ".tmp"
                                    Loop While System.IO.File.Exists(tempPath)
                                    uploadedFile.GUID = tempGuid
                                    uploadedFile.TempPath = tempPath
                                    ' Body bytes already in the chunk after data_start go straight
                                    ' into the file, and headerParsed records that the chunk
                                    ' through chunk_end has been written.
                                    stream = New System.IO.FileStream(tempPath, System.IO.FileMode.OpenOrCreate)
                                    writer = New System.IO.BinaryWriter(stream)
                                    writer.BaseStream.Position = 0
                                    writer.Write(scanBuffer, data_start, chunk_end - data_start)
                                    headerParsed = True
                                    ' In the output the file body becomes a marker line; the 14
                                    ' bytes are the text file in temp plus CRLF in an encoding
                                    ' with one byte per ASCII character, such as UTF-8.
                                    EnsureCapacity(decodedFormBuffer, decodedBufferLen, 14)
                                    Array.Copy(StrToByteArray(encoding, "file in temp" & vbCrLf), 0, decodedFormBuffer, decodedBufferLen, 14)
                                    decodedBufferLen = decodedBufferLen + 14
                                ElseIf Not header._partName Is Nothing Then
                                    ' Текстовое поле - в текстовую часть запроса
                                    EnsureCapacity(decodedFormBuffer, decodedBufferLen, chunk_end - data_start)
                                    ' The field value bytes in this chunk go into the output
                                    ' unchanged.
                                    Array.Copy(scanBuffer, data_start, decodedFormBuffer, decodedBufferLen, chunk_end - data_start)
                                    decodedBufferLen = decodedBufferLen + (chunk_end - data_start)
                                    headerParsed = True
                                End If
                                parsingheader = True
                            End If

                            ' Looks for the delimiter ending this part, starting at searchPos,
                            ' which stays at data_start (shifted only by compaction) until the
                            ' part ends.
                            file_end = InStrB_Boundary(boundary_first, _
                                CloseBoundary, _
                                cntDefis, _
                                searchPos, _
                                scanBuffer, _
                                closeBoundaryFound, _
                                scanBufferEnd)
                            If file_end <> -1 Then ' Нашли
                                ' When headerParsed is True, output through chunk_end already
                                ' exists, so bytes from file_end on are taken back; a file also
                                ' loses the 2 CRLF bytes before the delimiter. With chunk_end 4096
                                ' and file_end 3000, the file loses 1098 bytes and a text field
                                ' 1096, keeping the CRLF that must precede the next delimiter in
                                ' the rebuilt body.
                                If headerParsed Then
                                    ' Обрезаем лишнее, записанное после Boundary
                                    If Not header._partFilename Is Nothing Then
                                        writer.BaseStream.SetLength(writer.BaseStream.Length - (chunk_end - file_end + 2))
                                    Else
                                        Array.Clear(decodedFormBuffer, decodedBufferLen - (chunk_end - file_end), chunk_end - file_end)
                                        decodedBufferLen = decodedBufferLen - (chunk_end - file_end)
                                    End If
                                ElseIf file_end > chunk_start Then
                                    If Not header._partFilename Is Nothing Then
                                        writer.Write(scanBuffer, chunk_start, file_end - chunk_start)
                                        writer.BaseStream.SetLength(writer.BaseStream.Length - 2)
                                    Else
                                        EnsureCapacity(decodedFormBuffer, decodedBufferLen, file_end - chunk_start)
                                        Array.Copy(scanBuffer, chunk_start, decodedFormBuffer, decodedBufferLen, file_end - chunk_start)
                                        decodedBufferLen = decodedBufferLen + (file_end - chunk_start)
                                    End If
                                ElseIf Not header._partFilename Is Nothing Then
                                    writer.BaseStream.SetLength(writer.BaseStream.Length - (chunk_start - file_end + 2))
                                Else
                                    Array.Clear(decodedFormBuffer, decodedBufferLen - (chunk_start - file_end), chunk_start - file_end)
                                    decodedBufferLen = decodedBufferLen - (chunk_start - file_end)
                                End If

                                ' The finished File takes its size from the stream and joins the
                                ' guid's list before the stream is closed.
                                If Not header._partFilename Is Nothing Then
                                    ' Закрываем файл и добавляем его в список загруженных
                                    uploadedFile.ContentLength = writer.BaseStream.Length
                                    app.Application(fileslistkey).Add(uploadedFile)
                                    writer.Close()
                                    stream.Close()
                                End If
                                header._partFilename = Nothing
                                parsingheader = False
                                ' The delimiter just found becomes the start of the next part
                                ' through the reset below.
                                searchPos = file_end
                                f_found_boundary_last = True
                            Else ' Не нашли Boundary - пишем то, что получили
                                ' No delimiter yet: the new chunk is body data of the current
                                ' part, unless it was already written in this pass along with the
                                ' header.
                                If Not headerParsed And parsingheader Then
                                    If Not header._partFilename Is Nothing Then
                                        writer.Write(scanBuffer, chunk_start, chunk_end - chunk_start)
                                    Else
                                        EnsureCapacity(decodedFormBuffer, decodedBufferLen, chunk_end - chunk_start)
                                        Array.Copy(scanBuffer, chunk_start, decodedFormBuffer, decodedBufferLen, chunk_end - chunk_start)
                                        decodedBufferLen = decodedBufferLen + (chunk_end - chunk_start)
                                    End If
                                End If
                                readNext = True
                                readFromRequest = True
                            End If
                        Else
                            ' The part has not reached the delimiter-search stage, so more data is
                            ' needed.
                            readFromRequest = True
                        End If

                        ' headerParsed describes only the pass that handled a header, so it is
                        ' cleared before the next pass.
                        headerParsed = False

                        ' В Form_Buffer еще остались данные - сначала обрабатываем их
                        If readFromRequest And buf_size - readPos > 0 Then
                            readFromRequest = False
                        End If

                        ' When too few bytes follow searchPos to hold a delimiter and its CRLF,
                        ' another slice is copied in. With searchPos 4000, a 40-byte delimiter and
                        ' chunk_end 4030, 4042 >= 4030 asks for more.
                        If searchPos + boundary_first.Length + 2 >= chunk_end Then
                            readNext = True
                        End If

                        ' Найден завершающий Boundary - запрос закончен
                        If closeBoundaryFound Then
                            ' Ends the output with the closing delimiter and a CRLF; the loop then
                            ' exits, so no further body bytes are read.
                            EnsureCapacity(decodedFormBuffer, decodedBufferLen, CloseBoundary.Length + 2)
                            Array.Copy(CloseBoundary, 0, decodedFormBuffer, decodedBufferLen, CloseBoundary.Length)
                            decodedBufferLen = decodedBufferLen + CloseBoundary.Length
                            Array.Copy(StrToByteArray(encoding, vbCrLf), 0, decodedFormBuffer, decodedBufferLen, 2)
                            decodedBufferLen = decodedBufferLen + 2
                            Exit Do
                        End If

                        ' Конец части - начало следующей
                        If f_found_boundary_last Then
                            ' f_found_boundary_first stays True because part_start already points
                            ' at the found delimiter, so the next pass goes straight to the header
                            ' search.
                            headerParsed = False
                            f_found_boundary_first = True
                            part_start = file_end
                            f_found_part_start = False
                            f_found_boundary_last = False
                            data_start = -1
                            file_end = -1
                        End If

                    Loop

                    ' Closes a temp file left open when the body ends before the closing delimiter.
                    If Not writer Is Nothing Then writer.Close()
                    If Not stream Is Nothing Then stream.Close()
                    ' Закрываем поток
                    ReDim Preserve decodedFormBuffer(decodedBufferLen - 1)
                    ' Trimming to decodedBufferLen drops the spare capacity, and a length of 0
                    ' yields an empty array.
                    PushRequestToIIS(request, decodedFormBuffer)
                End If

            Catch ex As Exception
                ' На случай ошибки сохраняем ее в app.Application("error")
                setError(errorkey, ex)
                ' What was collected replaces the body here too, since part of it may have been read.
                If Not decodedFormBuffer Is Nothing Then ReDim Preserve decodedFormBuffer(decodedBufferLen - 1) : PushRequestToIIS(request, decodedFormBuffer)

                ' Closes a temp file that the failure left open.
                If Not writer Is Nothing Then writer.Close()
                If Not stream Is Nothing Then stream.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles the application's Error event; for upload-page requests it only casts the sender,
    ''' and any exception from IsUploadPage or the cast is swallowed so this handler raises none of
    ''' its own.
    ''' </summary>
    Private Sub context_Error(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim app As System.Web.HttpApplication
        Try
            If IsUploadPage() Then
                app = CType(sender, System.Web.HttpApplication)
            End If
        Catch ex As Exception
            ' прерывание выполнения запроса разрывом соединения
        End Try
    End Sub

    Private Sub context_EndRequest(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Заменяет поток запроса в IIS байтами textParts. Эти байты не будут использованы в дальнейшей обработке, т.к. они уже обработаны в context_BeginRequest
    ''' </summary>
    ''' <param name="request">Объект HttpWorkerRequest</param>
    ''' <param name="textParts">Поток, переданный IIS</param>
    ''' <remarks></remarks>
    Private Sub PushRequestToIIS(ByRef request As System.Web.HttpWorkerRequest, ByRef textParts() As Byte)
        ' НЕДОКУМЕНТИРОВАННАЯ ВОЗМОЖНОСТЬ - http://www.codeproject.com/KB/aspnet/asp20fileuploadprogress.aspx
        ' Задаём поля _contentAvailLength, _contentTotalLength и _preloadedContent внутреннего класса Request.
        ' Аргумент textParts содержит обработанные текстовые части запроса. В _contentAvailLength количество байт, доступных для чтения из потока запроса
        ' В _contentTotalLength – содержит полную длину Request потока в байтах. 
        ' _preloadedContent – место для хранения текстовых полей запроса.
        ' Чтобы IIS начал использовать эти значения, переменной _preloadedContentRead присваиваем значение True.
        ' Только так Request.Form узнает, что запрос закончен, и сможет вытащить все текстовые значения.
        ' Таким образом, задача - получить ссылку (указатель) на объект HttpWorkerRequest (который лежит в HttpContext) и исследовать его внутреннюю структуру.

        Dim flags As System.Reflection.BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

        ' Walks base types to ISAPIWorkerRequest. Under a host without it in the chain (Mono), the
        ' text parts become the input stream that Request.Form reads.
        Dim workerType As System.Type = request.[GetType]
        ' Compares the full type name case-insensitively at each level; passing the top of the
        ' chain leaves workerType Nothing and selects the other branch.
        While Not workerType Is Nothing AndAlso Not (String.Compare(workerType.FullName, "System.Web.Hosting.ISAPIWorkerRequest", True) = 0)
            workerType = workerType.BaseType
        End While

        ' Both lengths are set to the rebuilt size so the whole body counts as preloaded with
        ' nothing left to read; each named field must exist on that type, or GetField returns
        ' Nothing and SetValue throws.
        If Not workerType Is Nothing Then
            workerType.GetField("_contentAvailLength", flags).SetValue(request, textParts.Length)
            workerType.GetField("_contentTotalLength", flags).SetValue(request, textParts.Length)
            workerType.GetField("_preloadedContent", flags).SetValue(request, textParts)
            workerType.GetField("_preloadedContentRead", flags).SetValue(request, True)
        Else
            ' Mono's multipart reader calls GetBuffer, so the buffer is left visible.
            Dim httpRequest As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
            ' The request's private input_stream becomes a non-writable MemoryStream over
            ' textParts and content_length its size, so later reads of the body see only the
            ' rebuilt bytes.
            GetType(System.Web.HttpRequest).GetField("input_stream", flags).SetValue(httpRequest, New System.IO.MemoryStream(textParts, 0, textParts.Length, False, True))
            GetType(System.Web.HttpRequest).GetField("content_length", flags).SetValue(httpRequest, textParts.Length)
        End If
    End Sub

End Class
