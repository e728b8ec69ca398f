<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job, each clicking its button on the program's main window.
''' </summary>
Public Class JobTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds this class once for each test, so every test gets its own server, folder and
    ''' form.
    ''' </summary>
    Private ReadOnly srvFeed As New Datafeed, frmMain As New DukasCopier.Form1
    Private ReadOnly strMT4 As String = srvFeed.strRoot & "/mt4", strFiles As String = strMT4 & "/experts/files/"

    Public Sub New()
        ' Only the 2010/00/04 file is served. 1262563200000 ms is 4 January 2010 00:00 UTC, and
        ' the second record is 60000 ms (one minute) later.
        srvFeed.makeBi5("/EURUSD/2010/00/04/BID_candles_min_1.bi5", {1262563200000, 1.44, 1.4401, 1.4399, 1.4402, 12.5}, {1262563260000, 1.4401, 1.4402, 1.44, 1.4403, 13.5})
        IO.Directory.CreateDirectory(strFiles)
        frmMain.txtDatafeed.Text = srvFeed.strURL
        ' The data folder is not created here, so Download has to create it.
        frmMain.txtFolder.Text = srvFeed.strRoot & "/data"
        frmMain.txtMT4root.Text = strMT4
        frmMain.dtpFrom.Value = #1/4/2010#
        ' A two-day range yields the 04 and 05 candle paths, and 05 is not served, so it gets a
        ' 404.
        frmMain.dtpTo.Value = #1/5/2010#
        ' The form is shown because PerformClick does nothing on a button that cannot be selected.
        frmMain.Show()
    End Sub

    <Fact>
    Public Sub Download_fetches_each_day_and_logs_the_answer()
        frmMain.btnDownload.PerformClick()
        Assert.True(IO.File.Exists(srvFeed.strRoot & "/data/EURUSD/2010/00/04/BID_candles_min_1.bi5"))
        Assert.Equal("EURUSD/2010/00/04/BID_candles_min_1.bi5: OK", frmMain.lstLog.Items(0))
        Assert.StartsWith("EURUSD/2010/00/05/BID_candles_min_1.bi5: The remote server returned an error: (404)", frmMain.lstLog.Items(1))
    End Sub

    <Fact>
    Public Sub CSV_writes_the_downloaded_candles()
        ' The expected rows use dots, so this fails if the CSV follows the thread's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE") ' a comma-decimal locale
        frmMain.btnDownload.PerformClick()
        frmMain.btnCSV.PerformClick()
        Assert.Equal({"2010.01.04 00:00:00,1.44,1.4401,1.4399,1.4402,12.5", "2010.01.04 00:01:00,1.4401,1.4402,1.44,1.4403,13.5"}, IO.File.ReadAllLines(strFiles & "EURUSD.csv"))
    End Sub

    <Fact>
    Public Sub MT4_writes_the_start_up_files_and_starts_the_terminal()
        IO.Directory.CreateDirectory(strMT4 & "/Config")
        IO.Directory.CreateDirectory(strMT4 & "/experts/presets")
        ' The stub is copied by a path relative to the test's working folder.
        IO.File.Copy("../../../../stubs/mt4/terminal.exe", strMT4 & "/terminal.exe")
        IO.File.WriteAllText(strFiles & "EURUSD1_0.fxt", "old")
        IO.File.WriteAllText(strFiles & "EURUSD.csv", "kept")
        ' The offset 2 is expected back as GMTOffset=2.
        frmMain.txtMT4gmt.Text = "2"
        frmMain.chkHST.Checked = True
        frmMain.btnMT4.PerformClick()
        Assert.Equal({"Symbol=EURUSD", "Period=1", "Script=Dukascopy2FXT", "ScriptParameters=dukascopy2fxt.set"}, IO.File.ReadAllLines(strMT4 & "/Config/DukasCopier.ini"))
        Assert.Equal({"CreateHst=1", "Spread=20", "UseRealSpread=0", "Leverage=100", "GMTOffset=2", "DST=0"}, IO.File.ReadAllLines(strMT4 & "/experts/presets/dukascopy2fxt.set"))
        Assert.Equal({strFiles & "EURUSD.csv"}, IO.Directory.GetFiles(strFiles))
        ' The terminal runs as a separate process, so the test waits up to 50×200 ms = 10 s for
        ' its log to contain ScriptParameters.
        For intWait As Integer = 1 To 50
            If IO.File.Exists(strMT4 & "/terminal.log") AndAlso IO.File.ReadAllText(strMT4 & "/terminal.log").Contains("ScriptParameters") Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.StartsWith("terminal.exe " & strMT4 & "\Config\DukasCopier.ini" & vbLf & "Symbol=EURUSD", IO.File.ReadAllText(strMT4 & "/terminal.log"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is disposed before the server deletes the folder.
        frmMain.Dispose()
        srvFeed.Dispose()
    End Sub
End Class
