''' <summary>One test a job of the program, each through the code path the program itself takes.</summary>
Public Class JobTests
    Inherits TestBase

    <Fact>
    Sub Form1OpensOneLoggerPerMachineRowUpToFifteen()
        Dim rows As String = "<Machine><MachineName>Line1</MachineName><Mode>Smarttest</Mode><IPAddress>127.0.0.1</IPAddress><Port>5400</Port></Machine>" &
                             "<Machine><MachineName>Line2</MachineName><Mode>MettlerLost</Mode><IPAddress>127.0.0.1</IPAddress><Port>5400</Port></Machine>"
        File.WriteAllText(Path.Combine(Folder, "Machine.xml"), "<Machines>" & rows & "</Machines>")
        AnswerModalBoxes()
        Dim main As Form1 = Global.AldaRio.My.MyProject.Forms.Form1
        ' strpath is set before Show because the assert right after Show expects the children that
        ' the Machine.xml written above describes.
        main.strpath = Folder
        main.Show()
        ' Each child is named from MachineName and a label for its mode. The MettlerLost row is
        ' expected as MTMoist, not as its Mode text.
        Assert.Equal({"Line1 - Smarttest", "Line2 - MTMoist"}, main.MdiChildren.Select(Function(f) f.Name).ToArray())

        ' Repeating the two rows 8 times gives 16 machines, one more than the fifteen the test
        ' allows.
        File.WriteAllText(Path.Combine(Folder, "Machine.xml"), "<Machines>" & String.Concat(Enumerable.Repeat(rows, 8)) & "</Machines>")
        Dim tooMany As New Form1 With {.strpath = Folder}
        tooMany.Show()
        ' The second Form1 is expected to warn once and open no logger of its own. The count of 2
        ' is exactly the two loggers main opened above.
        Assert.Equal(1, MessageBoxes)
        Assert.Equal(2, Application.OpenForms.OfType(Of Logger)().Count())
        For Each f As Form In main.MdiChildren
            f.Dispose()
        Next
        main.Dispose()
        tooMany.Dispose()
        ' Under Mono the disposed windows linger until their events are handled, and would
        ' trouble the next test's Logger.
        Dim settled As Date = Now.AddSeconds(1)
        WaitFor(Function() Now > settled)
    End Sub

    <Fact>
    Sub LoggerStartUpStoresThePasswordAndFillsTheGrid()
        ' The row goes in before the logger starts, so its first grid load should show exactly
        ' this one row.
        Query("insert into mettlerlost (MachineName, RTC, Temp) select @machinename, getdate(), @p0", "StartUp", "99")
        Dim logger As Logger = StartLogger("MettlerLost", "StartUp")
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 1 AndAlso logger.lbStatus.Text.Contains("DisConnected")))
        Assert.Equal("Status Connection : DisConnected 127.0.0.1", logger.lbStatus.Text)
        Assert.StartsWith("Last Update : " & Now.ToString("dd MMM yyyy"), logger.lbLastUpdate.Text)
        Dim config As New DataSet
        config.ReadXml(Path.Combine(Folder, "Config.xml"))
        ' Config.xml keeps the password encrypted. Only decrypting it with the same phrase and
        ' salt gives back the stored value.
        Assert.Equal("DB_PASSWORD_PLACEHOLDER", logger.Decrypt(config.Tables(0).Rows(0)("Password"), "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER"))
    End Sub

    <Fact>
    Sub SmarttestPrintoutWritesWeightAndDiameterTables()
        StartDevice(5401, "Smarttest.txt")
        Dim logger As Logger = StartLogger("Smarttest", "Smart1", 5401)
        ' Two rows alone can appear before the second row's Hardness is written, so the wait also
        ' needs that value.
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 2 AndAlso Not IsDBNull(Grid(logger).Rows(1)("Hardness"))))
        Assert.Equal("Status Connection : Connected 127.0.0.1", logger.lbStatus.Text)
        Dim dt As DataTable = Query("select SampleNo, Weight, Thickness, Diameter, Hardness from _smarttest_data where MachineName=@machinename order by SampleNo", "Smart1")
        ' CDec makes the comparison independent of the numeric type each column comes back as. The
        ' row reads SampleNo 1, Weight 250.1, Thickness 4.02, Diameter 10.05, Hardness 85.2.
        Assert.Equal({1D, 250.1D, 4.02D, 10.05D, 85.2D}, dt.Rows(0).ItemArray.Select(Function(v) CDec(v)).ToArray())
        Assert.Equal({2D, 251.3D, 4.05D, 10.03D, 86D}, dt.Rows(1).ItemArray.Select(Function(v) CDec(v)).ToArray())
        Assert.Contains("2:   10.03   86.0", logger.RichTextBox1.Text)
    End Sub

    <Fact>
    Sub ReSendDeletesTheDoneRowsOfTheNewestTest()
        Query("exec _smarttest_insert @machinename, @p0, @p1, @p2, @p3", "Resend", 1, 250, 4, New Date(2026, 12, 14, 9, 0, 0))
        Threading.Thread.Sleep(50)
        Query("exec _smarttest_insert @machinename, @p0, @p1, @p2, @p3", "Resend", 1, 250, 4, New Date(2026, 12, 15, 9, 0, 0))
        ' Both tests of this machine are marked done before the logger starts.
        Query("insert into SmartTestDone (SmartTestID) select SmartTestID from smarttest where MachineName=@machinename", "Resend")
        Dim logger As Logger = StartLogger("Smarttest", "Resend")
        Click(logger.btResend)
        Assert.Equal(1, MessageBoxes)
        Dim left As DataTable = Query("select WaktuTesting from SmartTestDone d join smarttest t on d.SmartTestID=t.SmartTestID where MachineName=@machinename", "Resend")
        ' Resend is expected to delete only the done row of the newest test, so only the test of
        ' the 14th keeps its done row.
        Assert.Equal({New Date(2026, 12, 14, 9, 0, 0)}, left.Rows.Cast(Of DataRow)().Select(Function(r) CDate(r(0))).ToArray())
    End Sub

    <Fact>
    Sub MettlerStatisticsPrintoutWritesHistoryAndDetailRows()
        StartDevice(5402, "Mettler.txt")
        Dim logger As Logger = StartLogger("Mettler", "Balance1", 5402)
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 1))
        Dim head As DataRow = Query("select RTC, MinVal, MaxVal, XVal, SDev, SRel, DiffVal, SumVal, SNR, BalanceType from historymettler where MachineName=@machinename", "Balance1").Rows(0)
        Assert.Equal(New Date(2026, 12, 15, 10, 45, 0), head("RTC"))
        ' Range(1, 7) picks the columns MinVal to SumVal. It skips RTC at index 0, checked above,
        ' and stops before SNR and BalanceType, which are text.
        Assert.Equal({249.8D, 251.3D, 250.4D, 0.79D, 0.32D, 1.5D, 751.2D}, Enumerable.Range(1, 7).Select(Function(i) CDec(head(i))).ToArray())
        Assert.Equal({"1234567890", "XS205"}, {head("SNR"), head("BalanceType")})
        Dim detail As DataTable = Query("select d.Number, d.Weight from historymettlerdetail d join historymettler h on d.historymettlerID=h.historymettlerID where MachineName=@machinename order by d.Number", "Balance1")
        ' The three detail rows are flattened into Number, Weight pairs: 1 and 250.1, 2 and 251.3,
        ' 3 and 249.8.
        Assert.Equal({1D, 250.1D, 2D, 251.3D, 3D, 249.8D}, detail.Rows.Cast(Of DataRow)().SelectMany(Function(r) r.ItemArray).Select(Function(v) CDec(v)).ToArray())
    End Sub

    <Fact>
    Sub BoskaMoistureReportWritesOneRowWithEveryLabel()
        StartDevice(5403, "MettlerBoska.txt")
        Dim logger As Logger = StartLogger("MettlerBoska", "Boska1", 5403)
        ' The row appears before its last label arrives, so the wait also needs MeasurementEnd to
        ' be filled.
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 1 AndAlso Not IsDBNull(Grid(logger).Rows(0)("MeasurementEnd"))))
        Dim row As DataRow = Query("select SNR, MethodName, DryingProd, DryingTemp, SwitchOff, StartWeight, TotalTime, DryWeight, MoistureContent, EndResult, MeasurementEnd from boska where MachineName=@machinename", "Boska1").Rows(0)
        ' The values are stored as text with their units, as in 105C and 5.012g. Take(10) leaves
        ' out MeasurementEnd, which is checked next as a date.
        Assert.Equal({"1234567", "TabletA", "Standard", "105C", "Auto", "5.012g", "10min", "4.812g", "3.99%MC", "3.99%"}, row.ItemArray.Take(10).ToArray())
        Assert.Equal(New Date(2026, 12, 15, 10, 45, 0), row("MeasurementEnd"))
        Assert.Equal(0, MessageBoxes)
    End Sub

    <Fact>
    Sub PtbRunWritesOneRowPerValueLine()
        StartDevice(5404, "PTB.txt")
        Dim logger As Logger = StartLogger("PTB", "Ptb1", 5404)
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 3))
        Dim dt As DataTable = Query("select Tipe, SN, Mode, Number, Value from ptb where MachineName=@machinename order by PTBID", "Ptb1")
        ' Joining ItemArray shows Value as the column holds it, with three decimals, for example
        ' 85.200. The order by PTBID keeps the lines in the order they were printed.
        Assert.Equal({"T1|S1|H|1|85.200", "T1|S1|H|2|86.000", "T1|S1|D|1|10.050"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray())
        ' One distinct StartSampling means all three rows of the run share a single start time.
        Assert.Equal(1, Query("select distinct StartSampling from ptb where MachineName=@machinename", "Ptb1").Rows.Count)
    End Sub

    <Fact>
    Sub DisitestWritesOneRowPerBatchAndShowsThePrintout()
        StartDevice(5405, "Disitest.txt")
        Dim logger As Logger = StartLogger("Disitest", "Disi1", 5405)
        ' The rows can be stored before the printout reaches the text box, so the wait needs both,
        ' using the time 09:45 as its last sign.
        Assert.True(WaitFor(Function() Query("select BatchNo from disitest where MachineName=@machinename", "Disi1").Rows.Count = 2 AndAlso logger.RichTextBox1.Text.Contains("09:45")))
        Dim dt As DataTable = Query("select BatchNo, Max from disitest where MachineName=@machinename order by DisitestID", "Disi1")
        ' Flattened as BatchNo, Max pairs: batch 12 with a maximum of 12.5, then batch 13 with
        ' 9.75.
        Assert.Equal({12D, 12.5D, 13D, 9.75D}, dt.Rows.Cast(Of DataRow)().SelectMany(Function(r) r.ItemArray).Select(Function(v) CDec(v)).ToArray())
        Assert.Contains("Batch No.: 13", logger.RichTextBox1.Text)
    End Sub

    <Fact>
    Sub MettlerLostFillsTheRowItsTemperatureLineOpened()
        StartDevice(5406, "MettlerLost.txt")
        Dim logger As Logger = StartLogger("MettlerLost", "Lost1", 5406)
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 1 AndAlso Not IsDBNull(Grid(logger).Rows(0)("Result"))))
        Dim row As DataRow = Query("select Temp, Mode, InitWeight, Result from mettlerlost where MachineName=@machinename", "Lost1").Rows(0)
        Assert.Equal("105|A30|2.500|4.25", String.Join("|", row.ItemArray))
        Assert.True(WaitFor(Function() logger.RichTextBox1.Text.Contains("Result  4.25 %MC")))
    End Sub

    <Fact>
    Sub ErwekaLinesJoinTheOpenBatch()
        StartDevice(5407, "Erweka.txt")
        Dim logger As Logger = StartLogger("Erweka", "Erweka1", 5407)
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 2))
        ' The grid lists the newest sample first, so No 2 comes above No 1.
        Assert.Equal({"2|4.25|10.02|88.00", "1|4.21|10.05|85.00"}, Grid(logger).Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r("No"), r("Tebal"), r("Diameter"), r("Kekerasan"))).ToArray())
        Assert.True(WaitFor(Function() logger.RichTextBox1.Text.Contains("4.25; 10.02; 88")))
        ' Lines that come back to back are all stored while the refresh after each is querying.
        Feed(AddressOf logger.ProcessDataErweka, String.Concat(Enumerable.Repeat("4.30; 10.00; 90" & vbCr, 10)))
        Assert.Equal(12, Query("select * from HistoryErweka where MachineName=@machinename", "Erweka1").Rows.Count)
    End Sub

    <Fact>
    Sub FinishBatchClosesTheOpenBatch()
        Query("insert into HistoryErweka (MachineName, RTC, Tebal) select @machinename, getdate(), @p0", "Erweka2", 4.2D)
        ' Erweka3 has an open batch too. It must stay open, which shows that Finish Batch closes
        ' only the logger's own machine.
        Query("insert into HistoryErweka (MachineName, RTC, Tebal) select @machinename, getdate(), @p0", "Erweka3", 4.2D)
        Dim logger As Logger = StartLogger("Erweka", "Erweka2")
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 1))
        ' For an Erweka logger, btResend carries the Finish Batch action instead of Resend.
        Assert.Equal("Finish Batch", logger.btResend.Text)
        Click(logger.btResend)
        Assert.Equal(1, MessageBoxes)
        Assert.True(WaitFor(Function() Grid(logger).Rows.Count = 0))
        Assert.Equal(0, Query("select * from HistoryErweka where MachineName=@machinename and WaktuFinish is null", "Erweka2").Rows.Count)
        Assert.Equal(1, Query("select * from HistoryErweka where MachineName=@machinename and WaktuFinish is null", "Erweka3").Rows.Count)
    End Sub

    <Fact>
    Sub WhtFolderFilesGoToTheTableThenToProcessedOrError()
        Dim wht As String = Path.Combine(Folder, "wht")
        Directory.CreateDirectory(Path.Combine(wht, "Processed"))
        Directory.CreateDirectory(Path.Combine(wht, "Error"))
        ' Files of the same names that went there before are replaced.
        For Each earlier As String In {"Processed/B001.csv", "Error/B001.csv", "Error/B002.csv"}
            ' Empty files stand in for earlier runs. The asserts below expect them replaced by the
            ' new contents.
            File.WriteAllText(Path.Combine(wht, earlier), "")
        Next
        File.Copy(Sample("B001.csv"), Path.Combine(wht, "B001.csv"))
        ' B002 holds only four fields, and the test expects it to be moved to Error unchanged.
        File.WriteAllText(Path.Combine(wht, "B002.csv"), "1;1;Tablet A;HRD" & vbCrLf)
        Dim logger As Logger = StartLogger("WHT", "Wht1", 0, wht)
        ' GetFiles counts no subfolders, so an empty list means both files have left the top of
        ' the wht folder.
        Assert.True(WaitFor(Function() Directory.GetFiles(wht).Length = 0))
        Assert.Equal(File.ReadAllText(Sample("B001.csv")), File.ReadAllText(Path.Combine(wht, "Processed", "B001.csv")))
        Assert.Equal("1;1;Tablet A;HRD" & vbCrLf, File.ReadAllText(Path.Combine(wht, "Error", "B002.csv")))
        Dim dt As DataTable = Query("select Batch, Number, Deskripsi, HRD, Value, Counter, RSO, DateString, TimeString from wht where MachineName=@machinename order by Number", "Wht1")
        ' Each B001 line becomes one row, with Value shown with three decimals and the date and
        ' time kept as text.
        Assert.Equal({"B001|1|Tablet A|HRD|12.500|1|RSO1|15.12.2026|10:45:00", "B001|2|Tablet A|HRD|13.100|2|RSO1|15.12.2026|10:46:00"}, dt.Rows.Cast(Of DataRow)().Select(Function(r) String.Join("|", r.ItemArray)).ToArray())
    End Sub

    <Fact>
    Sub UnknownModeSaysModeNotFound()
        ' The device prints a valid Erweka printout, but Scale is no mode the logger knows. The
        ' text box should then hold exactly Mode Not Found.
        StartDevice(5408, "Erweka.txt")
        Dim logger As Logger = StartLogger("Scale", "Scale1", 5408)
        Assert.True(WaitFor(Function() logger.RichTextBox1.Text = "Mode Not Found"))
    End Sub

    <Fact>
    Sub ReplayedPrintoutIsParsedAsIfTheDeviceSentIt()
        Dim logger As Logger = StartLogger("MettlerLost", "Replay1")
        logger.OpenFileDialog1.FileName = Sample("MettlerLost.txt")
        ' OpenFile parses a saved printout with no device connected. One message box is expected,
        ' and the stored values match those of the live MettlerLost test.
        logger.OpenFile()
        Assert.Equal(1, MessageBoxes)
        Assert.Equal("105|A30|2.500|4.25", String.Join("|", Query("select Temp, Mode, InitWeight, Result from mettlerlost where MachineName=@machinename", "Replay1").Rows(0).ItemArray))
        Assert.Contains("Initial wt.  2.500 g", logger.RichTextBox1.Text)
    End Sub

    <Fact>
    Sub HideMinimisesAndClosingHides()
        Dim logger As Logger = StartLogger("Erweka", "Hide1")
        Click(logger.Button1)
        Assert.Equal(FormWindowState.Minimized, logger.WindowState)
        Dim hiddenWhileClosing As Boolean = False
        ' The handler records the state at closing time: the form is already hidden and detached
        ' from any MDI parent.
        AddHandler logger.FormClosing, Sub() hiddenWhileClosing = Not logger.Visible AndAlso logger.MdiParent Is Nothing
        logger.Close()
        Assert.True(hiddenWhileClosing)
    End Sub

    <Fact>
    Sub DecryptUndoesEncrypt()
        Dim logger As New Logger()
        ' The round trip includes a non-ASCII character, so the text encoding must survive Encrypt
        ' and Decrypt.
        Assert.Equal("s3cret pässword", logger.Decrypt(logger.Encrypt("s3cret pässword", "phrase", "salt1234"), "phrase", "salt1234"))
        ' Input that is not valid Base64 is expected to raise FormatException rather than return
        ' text.
        Assert.Throws(Of FormatException)(Function() logger.Decrypt("not base64!", "phrase", "salt1234"))
    End Sub
End Class
