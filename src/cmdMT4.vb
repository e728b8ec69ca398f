''' <summary>
''' Prepares a MetaTrader run. It writes a startup ini that names the symbol, period and script,
''' then writes the script's preset file from the given options. Finally it deletes the symbol's
''' earlier output files.
''' </summary>
Module cmdMT4
    Public Sub doMTLaunch(ByRef strMT4root As String, ByRef strMT4acc As String, ByRef strMT4gmt As String, ByRef strMT4dst As String, ByRef strMT4csv As String, ByRef strMT4spread As String, ByRef strMT4lev As String, ByRef strMT4tf As String, ByRef bolHST As Boolean, ByRef bolSpread As Boolean)
        Dim filWriter As IO.TextWriter, strMT4file As String
        filWriter = New IO.StreamWriter(strMT4root & "\Config\DukasCopier.ini")
        filWriter.WriteLine("Symbol=" & strMT4csv)
        filWriter.WriteLine("Period=" & strMT4tf)
        filWriter.WriteLine("Script=Dukascopy2FXT")
        filWriter.WriteLine("ScriptParameters=dukascopy2fxt.set")
        filWriter.Close()
        filWriter = New IO.StreamWriter(strMT4root & "\experts\presets\dukascopy2fxt.set")
        ' CInt(True) is -1 in Visual Basic, so Math.Abs turns each flag into 1 or 0.
        filWriter.WriteLine("CreateHst=" & Math.Abs(CInt(bolHST)))
        filWriter.WriteLine("Spread=" & strMT4spread)
        filWriter.WriteLine("UseRealSpread=" & Math.Abs(CInt(bolSpread)))
        filWriter.WriteLine("Leverage=" & strMT4lev)
        filWriter.WriteLine("GMTOffset=" & strMT4gmt)
        filWriter.WriteLine("DST=" & strMT4dst)
        filWriter.Close()
        Try
            ' The pattern matches files that start with the symbol and have a three-character
            ' extension ending in t; any failure shows the error and exits the application.
            For Each strMT4file In IO.Directory.GetFiles(strMT4root & "\experts\files\", strMT4csv & "*.??t")
                IO.File.Delete(strMT4file)
            Next
        Catch
            MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            Application.Exit()
        End Try
    End Sub

End Module
