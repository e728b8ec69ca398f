''' <summary>
''' The rules of the download and conversion modules that the jobs rest on.
''' </summary>
Public Class RuleTests
    Implements IDisposable
    Private ReadOnly srvFeed As New Datafeed, strData As String = srvFeed.strRoot & "/data/"

    <Fact>
    Public Sub httpGet_creates_no_file_for_an_empty_or_a_missing_one()
        ' Three empty answers in a row: each must release its connection, or the third waits.
        IO.File.WriteAllBytes(srvFeed.strRoot & "/empty.bi5", {})
        For intTry As Integer = 1 To 3
            Assert.Equal("Zero length file skipped.", DukasCopier.httpGet(New IO.FileInfo(strData & "empty.bi5"), srvFeed.strURL & "empty.bi5"))
        Next
        Assert.Contains("(404)", DukasCopier.httpGet(New IO.FileInfo(strData & "missing.bi5"), srvFeed.strURL & "missing.bi5"))
        Assert.False(IO.Directory.Exists(strData))
    End Sub

    <Fact>
    Public Sub doCheckUpd_fetches_again_only_a_file_of_another_size()
        IO.File.WriteAllText(srvFeed.strRoot & "/feed.bi5", "server")
        IO.Directory.CreateDirectory(strData)
        IO.File.WriteAllText(strData & "same.bi5", "local!")
        IO.File.WriteAllText(strData & "other.bi5", "old")
        DukasCopier.doCheckUpd(New IO.FileInfo(strData & "same.bi5"), srvFeed.strURL & "feed.bi5")
        DukasCopier.doCheckUpd(New IO.FileInfo(strData & "other.bi5"), srvFeed.strURL & "feed.bi5")
        Assert.Equal("local!", IO.File.ReadAllText(strData & "same.bi5"))
        Assert.Equal("server", IO.File.ReadAllText(strData & "other.bi5"))
    End Sub

    <Fact>
    Public Sub doCSV_writes_a_tick_as_time_bid_ask_and_volumes()
        ' A tick record: time, ask, bid, ask volume, bid volume.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE") ' a comma-decimal locale
        srvFeed.makeBi5("/13h_ticks.bi5", {1262610001250, 1.4402, 1.44, 1.5, 2.5})
        Dim filCSV As IO.TextWriter = New IO.StringWriter()
        DukasCopier.doCSV(New IO.FileInfo(srvFeed.strRoot & "/13h_ticks.bi5"), filCSV)
        Assert.Equal("2010.01.04 13:00:01.250,1.44,1.4402,2.5,1.5" & Environment.NewLine, filCSV.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        srvFeed.Dispose()
    End Sub
End Class
