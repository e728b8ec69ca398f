''' <summary>
''' Builds a window of labelled fields, three check boxes, three job buttons and a log list, all
''' laid out in code, and runs each job from the field values read at click time. Download and CSV
''' both walk the relative paths from getFiles and resolve each one against the local folder.
''' Download hands a path that is already present to doCheckUpd and a missing one to httpGet, both
''' with the datafeed URL plus that path. CSV feeds every present file through doCSV into one shared
''' writer, so Download has to run first. MT4 passes all MT4 fields to doMTLaunch and then starts
''' terminal.exe with the ini path.
''' </summary>
Public Class Form1
    Inherits Form

    ''' <summary>
    ''' The URL ends in a slash because the relative paths are appended to it by plain
    ''' concatenation. The fields are Friend, and the tests set them directly.
    ''' </summary>
    Friend txtDatafeed As New TextBox With {.Text = "http://www.dukascopy.com/datafeed/"}, txtSymbol As New TextBox With {.Text = "EURUSD"}
    Friend txtFolder As New TextBox With {.Text = IO.Path.Combine(Application.StartupPath, "data")}, txtMT4root As New TextBox, txtMT4acc As New TextBox
    Friend txtMT4gmt As New TextBox With {.Text = "0"}, txtMT4dst As New TextBox With {.Text = "0"}, txtMT4csv As New TextBox With {.Text = "EURUSD"}
    Friend txtMT4spread As New TextBox With {.Text = "20"}, txtMT4lev As New TextBox With {.Text = "100"}, txtMT4tf As New TextBox With {.Text = "1"}
    Friend dtpFrom As New DateTimePicker With {.Format = DateTimePickerFormat.Short}, dtpTo As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Friend chkCandles As New CheckBox With {.Text = "1 minute candles", .Checked = True}, chkHST As New CheckBox With {.Text = "Create HST"}, chkSpread As New CheckBox With {.Text = "Use real spread"}
    ''' <summary>
    ''' WithEvents is needed for the Handles clauses on the three click handlers.
    ''' </summary>
    Friend WithEvents btnDownload As New Button With {.Text = "Download"}, btnCSV As New Button With {.Text = "CSV"}, btnMT4 As New Button With {.Text = "MT4"}
    Friend lstLog As New ListBox

    Public Sub New()
        ' These two arrays are parallel, and index i pairs a label with its control, so a new
        ' field needs an entry in both. Thirteen rows 26 px apart put the last one at 8+26*12=320,
        ' above the bottom grid at 348.
        Dim strNames() As String = {"Datafeed", "Symbol", "Folder", "MT4 folder", "Account", "GMT offset", "DST", "CSV name", "Spread", "Leverage", "Period", "From", "To"}
        Dim ctlFields() As Control = {txtDatafeed, txtSymbol, txtFolder, txtMT4root, txtMT4acc, txtMT4gmt, txtMT4dst, txtMT4csv, txtMT4spread, txtMT4lev, txtMT4tf, dtpFrom, dtpTo}
        For i As Integer = 0 To strNames.Length - 1
            ' Each label sits 3 px lower than its field.
            Controls.Add(New Label With {.Text = strNames(i), .Left = 8, .Top = 11 + 26 * i, .Width = 90})
            ctlFields(i).SetBounds(100, 8 + 26 * i, 380, 20)
            Controls.Add(ctlFields(i))
        Next
        Dim ctlBottom() As Control = {chkCandles, chkHST, chkSpread, btnDownload, btnCSV, btnMT4}
        For i As Integer = 0 To ctlBottom.Length - 1
            ' Places the controls in three columns of two rows. For example, btnCSV (i=4) goes to
            ' left 8+160*1=168 and top 348+30*1=378.
            ctlBottom(i).SetBounds(8 + 160 * (i Mod 3), 348 + 30 * (i \ 3), 150, 24)
            Controls.Add(ctlBottom(i))
        Next
        ' The log starts below the second grid row, which ends at 378+24=402.
        lstLog.SetBounds(8, 412, 472, 160)
        Controls.Add(lstLog)
        ClientSize = New Drawing.Size(488, 580)
        Text = "DukasCopier"
    End Sub

    ''' <summary>
    ''' The datafeed's relative paths of the chosen days: SYMBOL/yyyy/MM/dd/ with months counted
    ''' from 00, then one candle file a day or one tick file an hour.
    ''' </summary>
    Private Function getFiles() As Specialized.StringCollection
        Dim oscFiles As New Specialized.StringCollection()
        ' Date drops the time of day, so the loop compares whole days and includes both ends. If
        ' From is later than To, the list is empty.
        Dim dtmDay As Date = dtpFrom.Value.Date
        While dtmDay <= dtpTo.Value.Date
            ' The month counts from 00, so 4 January 2010 gives EURUSD/2010/00/04/.
            Dim strDay As String = txtSymbol.Text & "/" & dtmDay.ToString("yyyy") & "/" & (dtmDay.Month - 1).ToString("00") & "/" & dtmDay.ToString("dd") & "/"
            If chkCandles.Checked Then
                oscFiles.Add(strDay & "BID_candles_min_1.bi5")
            Else
                ' Adds 24 hourly files a day, 00h to 23h.
                For intHour As Integer = 0 To 23
                    oscFiles.Add(strDay & intHour.ToString("00") & "h_ticks.bi5")
                Next
            End If
            dtmDay = dtmDay.AddDays(1)
        End While
        Return oscFiles
    End Function

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click
        For Each strPath As String In getFiles()
            Dim filInfo As New IO.FileInfo(IO.Path.Combine(txtFolder.Text, strPath))
            If filInfo.Exists Then
                ' A file that is present is logged as checked whatever doCheckUpd does, while a
                ' missing one logs the string that httpGet returns.
                doCheckUpd(filInfo, txtDatafeed.Text & strPath)
                lstLog.Items.Add(strPath & ": checked")
            Else
                lstLog.Items.Add(strPath & ": " & httpGet(filInfo, txtDatafeed.Text & strPath))
            End If
        Next
    End Sub

    Private Sub btnCSV_Click(sender As Object, e As EventArgs) Handles btnCSV.Click
        ' The path is built with backslashes under the MT4 folder, and the experts\files folder
        ' must already exist.
        Dim strCSV As String = txtMT4root.Text & "\experts\files\" & txtMT4csv.Text & ".csv"
        ' One writer for every file, so the rows follow getFiles order: day, then hour.
        Dim filCSV As IO.TextWriter = New IO.StreamWriter(strCSV)
        Dim intFiles As Integer
        For Each strPath As String In getFiles()
            Dim filInfo As New IO.FileInfo(IO.Path.Combine(txtFolder.Text, strPath))
            ' A missing file is skipped, and only present ones are counted.
            If filInfo.Exists Then
                doCSV(filInfo, filCSV)
                intFiles += 1
            End If
        Next
        filCSV.Close()
        lstLog.Items.Add(strCSV & ": " & intFiles & " files")
    End Sub

    Private Sub btnMT4_Click(sender As Object, e As EventArgs) Handles btnMT4.Click
        doMTLaunch(txtMT4root.Text, txtMT4acc.Text, txtMT4gmt.Text, txtMT4dst.Text, txtMT4csv.Text, txtMT4spread.Text, txtMT4lev.Text, txtMT4tf.Text, chkHST.Checked, chkSpread.Checked)
        Dim strINI As String = txtMT4root.Text & "\Config\DukasCopier.ini"
        ' The ini path is quoted so a folder with spaces stays one argument. It must match the
        ' file that doMTLaunch writes.
        Process.Start(txtMT4root.Text & "\terminal.exe", """" & strINI & """")
        lstLog.Items.Add("Started " & txtMT4root.Text & "\terminal.exe " & strINI)
    End Sub
End Class
