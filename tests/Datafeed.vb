''' <summary>
''' Test helper: a small HTTP server on 127.0.0.1 that serves a new temporary folder, with 404 for
''' a missing file.
''' </summary>
Friend Class Datafeed
    Implements IDisposable
    ''' <summary>
    ''' Creates a new random folder in temp when the server is built. Served files and test output
    ''' both live under it, so Dispose removes everything.
    ''' </summary>
    Public ReadOnly strRoot As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
    Public ReadOnly strURL As String
    Private ReadOnly lsnHTTP As New Net.HttpListener

    Public Sub New()
        ' Port 0 lets the system pick a free port, which is read and released before HttpListener
        ' binds it.
        Dim tcpFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        tcpFree.Start()
        ' The URL ends in a slash, matching how Form1 appends paths.
        strURL = "http://127.0.0.1:" & CType(tcpFree.LocalEndpoint, Net.IPEndPoint).Port & "/"
        tcpFree.Stop()
        lsnHTTP.Prefixes.Add(strURL)
        lsnHTTP.Start()
        ' A background thread does not keep the test process alive.
        Call New Threading.Thread(AddressOf doServe) With {.IsBackground = True}.Start()
    End Sub

    Private Sub doServe()
        Try
            While True
                Dim ctxHTTP As Net.HttpListenerContext = lsnHTTP.GetContext()
                ' AbsolutePath starts with a slash, so /empty.bi5 maps to strRoot & "/empty.bi5".
                Dim strFile As String = strRoot & ctxHTTP.Request.Url.AbsolutePath
                If IO.File.Exists(strFile) Then
                    Dim bytData() As Byte = IO.File.ReadAllBytes(strFile)
                    ' An empty file gives a response of length 0, not a 404.
                    ctxHTTP.Response.ContentLength64 = bytData.Length
                    ctxHTTP.Response.OutputStream.Write(bytData, 0, bytData.Length)
                Else
                    ctxHTTP.Response.StatusCode = 404
                End If
                ' Each response is closed so the client's request ends.
                ctxHTTP.Response.Close()
            End While
        Catch ' GetContext throws once Dispose has stopped the listener.
        End Try
    End Sub

    ''' <summary>
    ''' Writes records (a time in ms since 1970, then doubles) as a datafeed file: big-endian
    ''' fields, LZMA in the "alone" layout.
    ''' </summary>
    Public Sub makeBi5(strPath As String, ParamArray dblRecords()() As Double)
        Dim memRaw As New IO.MemoryStream(), memLZMA As New IO.MemoryStream()
        For Each dblRecord() As Double In dblRecords
            For i As Integer = 0 To dblRecord.Length - 1
                ' The first field is written as an Int64 in milliseconds and the rest as doubles,
                ' 8 bytes each. A six-field candle record is 48 bytes.
                Dim bytField() As Byte = If(i = 0, BitConverter.GetBytes(CLng(dblRecord(i))), BitConverter.GetBytes(dblRecord(i)))
                ' Reversing the bytes turns little-endian machine order into big-endian.
                Array.Reverse(bytField)
                memRaw.Write(bytField, 0, 8)
            Next
        Next
        Dim lzmStream As New SharpCompress.Compressors.LZMA.LzmaStream(New SharpCompress.Compressors.LZMA.LzmaEncoderProperties(False), False, memLZMA)
        lzmStream.Write(memRaw.ToArray(), 0, memRaw.Length)
        ' Closing flushes the encoder before its output and properties are read.
        lzmStream.Close()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strRoot & strPath))
        ' The header is 5 property bytes, then the raw length as an 8-byte little-endian Long,
        ' then the compressed data, the layout unZip reads.
        IO.File.WriteAllBytes(strRoot & strPath, lzmStream.Properties.Concat(BitConverter.GetBytes(memRaw.Length)).Concat(memLZMA.ToArray()).ToArray())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener makes GetContext throw, which ends the serving thread. The folder
        ' is deleted after that.
        lsnHTTP.Stop()
        IO.Directory.Delete(strRoot, True)
    End Sub
End Class
