''' <summary>
''' Converts a zipped binary price file into comma-separated text lines. doCSV unzips the file
''' through cmdZIP.unZip, chooses the candle or tick layout from the file name, and passes the bytes
''' to binConvert. binConvert decodes the fixed-size records into strings, and doCSV writes them one
''' per line to the caller's writer.
''' </summary>
Module cmdCSV
    Public Sub doCSV(ByRef filInfo As IO.FileInfo, ByRef filCSV As IO.TextWriter)
        Dim bytUnzipped() As Byte = cmdZIP.unZip(filInfo.FullName)
        Dim oscCSV As New Specialized.StringCollection()
        ' InStr returns the match position, so any nonzero position converts to True and selects
        ' the candle layout.
        Dim bolIsCandle As Boolean = InStr(filInfo.Name, "candles")
        oscCSV = binConvert(bytUnzipped, bolIsCandle)
        For Each strRecord As String In oscCSV
            filCSV.WriteLine(strRecord)
            filCSV.Flush()
        Next
    End Sub

    Private Function binConvert(ByRef bytUnzipped() As Byte, ByRef bolIsCandle As Boolean) As Specialized.StringCollection
        Dim oscRecords As New Specialized.StringCollection()
        Dim memTimeframe As New IO.MemoryStream(bytUnzipped)
        Dim intChunk As Integer, bytOut As Byte
        memTimeframe.Position = 0
        ' Candle records hold a time plus five doubles (48 bytes), and tick records hold a time
        ' plus four doubles (40 bytes).
        If bolIsCandle Then intChunk = 48 Else intChunk = 40
        While memTimeframe.Position < memTimeframe.Length
            ' Reverses the byte order of each 8-byte field of the current record in place,
            ' swapping byte r with byte 7-r, before BitConverter reads it; this changes the
            ' caller's array.
            For r As Integer = 0 To 3
                For i As Integer = 0 To intChunk - 8 Step 8
                    bytOut = bytUnzipped(memTimeframe.Position + i + r)
                    bytUnzipped(memTimeframe.Position + i + r) = bytUnzipped(memTimeframe.Position + i + (7 - r))
                    bytUnzipped(memTimeframe.Position + i + (7 - r)) = bytOut
                Next
            Next
            Dim arrDoubles As New ArrayList()
            Dim int64time As Long
            int64time = BitConverter.ToInt64(bytUnzipped, memTimeframe.Position)
            For i As Integer = 8 To intChunk - 8 Step 8
                arrDoubles.Add(BitConverter.ToDouble(bytUnzipped, memTimeframe.Position + i))
            Next
            ' Milliseconds are scaled to days and shifted by 25569 days, the OLE date of
            ' 1970-01-01; for example, 86400000 ms gives 25570, which is 1970-01-02.
            Dim dtmDate As Date = Date.FromOADate(int64time / 1000 / 24 / 3600 + 25569)
            dtmDate.AddMilliseconds(int64time Mod 1000)
            ' The doubles are converted to text with the current culture, so a decimal comma is
            ' replaced by a dot; tick fields are written in the order 1, 0, 3, 2.
            If bolIsCandle Then oscRecords.Add(dtmDate.ToString("yyyy.MM.dd HH:mm:ss") & "," & Replace(arrDoubles(0), ",", ".") & "," & Replace(arrDoubles(1), ",", ".") & "," & Replace(arrDoubles(2), ",", ".") & "," & Replace(arrDoubles(3), ",", ".") & "," & Replace(arrDoubles(4), ",", ".")) _
            Else oscRecords.Add(dtmDate.ToString("yyyy.MM.dd HH:mm:ss.fff") & "," & Replace(arrDoubles(1), ",", ".") & "," & Replace(arrDoubles(0), ",", ".") & "," & Replace(arrDoubles(3), ",", ".") & "," & Replace(arrDoubles(2), ",", "."))
            memTimeframe.Position += intChunk
        End While
        Return oscRecords
    End Function
End Module
