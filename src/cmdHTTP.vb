''' <summary>
''' Downloads a URL to a local file. httpGet streams the response body into the file in reads of up
''' to 1000 bytes, creating the directory first, and returns a status text or an error description.
''' doCheckUpd downloads again only when the file is missing or its size differs from the server's
''' reported Content-Length.
''' </summary>
Module cmdHTTP
    Public Function httpGet(ByRef filInfo As IO.FileInfo, ByRef strURL As String) As String
        Dim bytBuffer(999) As Byte
        Dim intLength As Integer
        Try
            Dim httpReq As Net.HttpWebRequest
            Dim httpResp As Net.HttpWebResponse
            httpReq = Net.HttpWebRequest.Create(strURL)
            httpResp = httpReq.GetResponse()
            ' An empty response is closed and returns early, so no file is created.
            If httpResp.ContentLength = 0 Then httpResp.Close() : Return "Zero length file skipped."
            If httpResp.StatusCode = Net.HttpStatusCode.OK Then
                If Not IO.Directory.Exists(filInfo.DirectoryName) Then IO.Directory.CreateDirectory(filInfo.DirectoryName)
                Using filStream As New IO.FileStream(filInfo.FullName, IO.FileMode.Create), tmpStream As IO.Stream = httpReq.GetResponse().GetResponseStream()
                    Do
                        ' Read returns 0 at the end of the stream, which ends the loop after a
                        ' zero-byte write.
                        intLength = tmpStream.Read(bytBuffer, 0, 1000)
                        filStream.Write(bytBuffer, 0, intLength)
                    Loop While intLength <> 0
                End Using
            End If
            httpResp.Close()
            Return httpResp.StatusDescription
        Catch
            ' Any exception, from the network or from the file system, is returned as its message
            ' instead of being rethrown.
            Return Err.Description
        End Try
    End Function

    Public Sub doCheckUpd(ByRef filInfo As IO.FileInfo, ByRef strURL As String)
        If filInfo.Exists Then
            Dim httpReq As Net.HttpWebRequest = Net.HttpWebRequest.Create(strURL)
            Dim httpResp As Net.WebResponse = httpReq.GetResponse()
            Dim lngLength As Long = httpResp.ContentLength
            httpResp.Close()
            ' A size mismatch deletes the local copy before fetching it again; if the server
            ' reports no length (-1), the sizes never match and the file is fetched every time.
            If filInfo.Length <> lngLength Then
                filInfo.Delete()
                httpGet(filInfo, strURL)
            End If
        Else : httpGet(filInfo, strURL)
        End If
    End Sub

End Module
