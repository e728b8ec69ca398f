Module cmdZIP
    ''' <summary>
    ''' Unpacks a datafeed file in the LZMA "alone" layout: 5 property bytes, the unpacked size as
    ''' an 8-byte little-endian integer, then the compressed stream.
    ''' </summary>
    Public Function unZip(ByRef strFile As String) As Byte()
        Dim filStream As New IO.FileStream(strFile, IO.FileMode.Open, IO.FileAccess.Read)
        Dim bytProps(4) As Byte, bytSize(7) As Byte
        filStream.Read(bytProps, 0, 5)
        filStream.Read(bytSize, 0, 8)
        Dim lzmStream As New SharpCompress.Compressors.LZMA.LzmaStream(bytProps, filStream, filStream.Length - 13, BitConverter.ToInt64(bytSize, 0))
        Dim memUnzipped As New IO.MemoryStream()
        lzmStream.CopyTo(memUnzipped)
        filStream.Close()
        Return memUnzipped.ToArray()
    End Function
End Module
