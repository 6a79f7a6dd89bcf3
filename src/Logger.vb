' Logs readings from one connected device into SQL Server, and the mode field picks which of
' several text parsers reads the device's printout. In every mode but WHT, tmRead polls a TCP
' stream and feeds each byte to the ProcessData method for its mode. That method buffers a line or
' a whole record and then writes rows through the shared sql_conn. In WHT mode, tmReadFile imports
' semicolon files from a folder instead, and OpenFile replays a saved printout through the same
' parsers. After data is written, refreshDG queries the latest rows on a pool thread and binds
' them to the grid on the UI thread. Logger_Load must run first, because it fixes the culture,
' builds sql_conn from Config.xml and starts the right timer.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Data.Common
Imports System.Security.Cryptography
Public Class Logger
    ''' <summary>
    ''' datStr holds the current line for the line-based parsers (Smarttest, MettlerLost, Erweka,
    ''' Disitest and ProcessDataMettlerWeight), and each of them clears it at its line end.
    ''' startWeight and startDiameter mark that ProcessDataSmarttest is inside the weight table or
    ''' the diameter table. waktu is the test time sent with every Smarttest row; it is set at load
    ''' and again at each weight table header.
    ''' </summary>
    Dim datStr As String = "", startWeight As Boolean = False, startDiameter As Boolean = False, WeightAda As Boolean = False, DiameterAda As Boolean = False, waktu As Date
    ''' <summary>
    ''' ID returned by the latest MettlerLost insert. The Switch-off mode, Initial wt. and Result
    ''' lines that follow update the row with this ID, so they land on whichever row the last
    ''' Temperature line created, or on ID 0 before any.
    ''' </summary>
    Public MettlerLostID As Integer = 0
    Dim DisitestID As Integer
    Dim disitestValue As String = ""
    ''' <summary>
    ''' Set by ProcessDataMettler once a line containing Sum has been closed by LF, so that the next
    ''' LF ends the record.
    ''' </summary>
    Dim sumMode As Boolean = False
    ''' <summary>
    ''' Whole record being received in the Mettler, MettlerBoska and PTB modes, kept until its end
    ''' marker or terminator is seen.
    ''' </summary>
    Dim dataRecord As String = ""
    ''' <summary>
    ''' Set when a record is finished. tmRead_Tick then blanks the text box at the next printable
    ''' byte.
    ''' </summary>
    Dim clearText As Boolean = False
    ''' <summary>
    ''' Time of the last PTB line containing Start. Every PTB row stores it, and refreshDG uses the
    ''' newest row's value to list one sampling run.
    ''' </summary>
    Dim StartSampling As Date = Now()

    ''' <summary>
    ''' Shared by every parser. Logger_Load replaces it with a connection built from Config.xml.
    ''' Each SqlDataAdapter.Fill opens a closed connection and closes it again, so nothing here
    ''' holds it open between commands.
    ''' </summary>
    Public sql_conn As New SqlConnection
    ''' <summary>
    ''' Folder where Logger_Load reads Config.xml and may rewrite it.
    ''' </summary>
    Public strpath As String = System.IO.Directory.GetCurrentDirectory()
    ''' <summary>
    ''' Stored with every inserted row and used to filter every query, so several loggers can share
    ''' the same tables.
    ''' </summary>
    Public MachineName As String = "SmartTestPalembang"
    ''' <summary>
    ''' Host of the device's TCP port in the socket modes. In WHT mode, tmReadFile uses the same
    ''' field as the folder path to scan for files.
    ''' </summary>
    Public IPAddress As String = "192.168.0.1"
    Public Port As Short = 5301
    Dim DeviceTCPClient As TcpClient
    Dim DeviceStream As NetworkStream
    ''' <summary>
    ''' True while a BeginConnect is pending, so Connect ignores calls until ConnectCallback ends
    ''' the attempt.
    ''' </summary>
    Dim connectProcess As Boolean = False
    ''' <summary>
    ''' Chooses the parser, the grid query, the window title and which timer runs. It is compared
    ''' case-insensitively everywhere.
    ''' </summary>
    Public mode As String = "Disitest"

    ''' <summary>
    ''' Text shown in RichTextBox1 for the modes that buffer their output (Disitest, MettlerLost,
    ''' Erweka and file replays). oldBuffOut is the text last written there, so the box is rewritten
    ''' only when strOut changes.
    ''' </summary>
    Dim strOut As String = ""
    Dim cntClear As Short = 0
    Dim oldBuffOut As String = ""

    ''' <summary>
    ''' Replays a saved printout through the parser of the current mode one byte at a time, as
    ''' though it had come from the device, so the same rows are written to the database. Only the
    ''' Erweka, Disitest, Smarttest and MettlerLost modes are parsed here. In any other mode the
    ''' bytes are only collected into strOut for display.
    ''' </summary>
    Sub OpenFile()
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            'GET THE  FILE AND OPEN IT
            Using x As FileStream = System.IO.File.Open(OpenFileDialog1.FileName, FileMode.Open)
                ' Starting with an empty line buffer keeps a half-received device line from being
                ' joined to the file's first line.
                datStr = ""
                ' Reads exactly Length bytes, so ReadByte never reaches its end-of-stream value of
                ' -1 here.
                For i As Integer = 1 To x.Length
                    Dim byteOut As Short = x.ReadByte()
                    ' Every byte goes into strOut whatever the mode. For Smarttest it is also
                    ' echoed straight to the box, since the box is not overwritten from strOut in
                    ' that mode.
                    strOut += Chr(byteOut)

                    Select Case mode.ToLower
                        Case "Erweka".ToLower
                            ProcessDataErweka(byteOut)
                        Case "Disitest".ToLower
                            ProcessDataDisitest(byteOut)
                        Case "Smarttest".ToLower
                            ProcessDataSmarttest(byteOut)
                            RichTextBox1.Text += Chr(byteOut)
                        Case "MettlerLost".ToLower
                            ProcessDataMettlerLost(byteOut)
                    End Select

                    cntClear = 0
                Next
            End Using

            ' Smarttest has already echoed each byte, and its parser blanks the box at a new
            ' banner, so only the other modes copy strOut into the box here.
            Select Case mode.ToLower
                Case "Smarttest".ToLower
                Case Else
                    If strOut <> oldBuffOut Then
                        RichTextBox1.Text = strOut
                        oldBuffOut = strOut
                    End If
            End Select
            refreshDG()
            MsgBox("Done")
        End If
    End Sub

    Sub refreshDG()
        ' The queries run on a pool thread so the window stays responsive. The result is handed
        ' back through Invoke, which is the only place the grid is touched.
        Task.Run(Sub()
                     ' The refresh queries over its own copy of sql_conn, because the parsers go on
                     ' writing through sql_conn on the UI thread meanwhile.
                     Dim sql_conn As SqlConnection = CType(Me.sql_conn, ICloneable).Clone()
                     ' This is the default query, used by Smarttest. It takes this machine's
                     ' newest WaktuTesting, then shows its rows for that time.
                     Dim sqlDA As New SqlDataAdapter("declare @waktu datetime select top 1 @waktu=WaktuTesting from smarttest where machinename=@machinename order by rtc desc select SampleNo,Weight,Thickness,Diameter,Hardness,RTC from _smarttest_data where machinename=@machinename and waktutesting=@waktu order by SampleNo", sql_conn)
                     ' Each listed mode swaps in its own query, while Smarttest and any mode not
                     ' listed keep the default above.
                     Select Case mode.ToLower
                         ' First finds the batch of this machine's newest wht row, then lists
                         ' every row of that batch. With no rows, Batch stays "" and the second
                         ' query matches only rows with an empty batch.
                         Case "WHT".ToLower
                             sqlDA = New SqlDataAdapter("select top 1 * from wht where machinename=@machinename order by rtc desc", sql_conn)
                             sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                             Dim dtTemp As New DataTable
                             sqlDA.Fill(dtTemp)
                             Dim Batch As String = ""
                             If dtTemp.Rows.Count > 0 Then Batch = dtTemp.Rows(0)("Batch")
                             sqlDA = New SqlDataAdapter("select * from wht where machinename=@machinename and batch=@batch order by rtc desc", sql_conn)
                             sqlDA.SelectCommand.Parameters.AddWithValue("@batch", Batch)
                         ' Mettler, MettlerBoska, Disitest and MettlerLost show only the single
                         ' newest row of their table.
                         Case "Mettler".ToLower
                             sqlDA = New SqlDataAdapter("select top 1 * from historymettler where machinename=@machinename order by rtc desc", sql_conn)
                         ' The newest row's StartSampling picks out one sampling run, and all rows
                         ' of that run are listed. With no rows at all, the query falls back to
                         ' listing everything for this machine, which is then just as empty.
                         Case "PTB".ToLower
                             sqlDA = New SqlDataAdapter("select top 1 * from ptb where machinename=@machinename order by rtc desc", sql_conn)
                             sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                             Dim dtTemp As New DataTable
                             sqlDA.Fill(dtTemp)
                             If dtTemp.Rows.Count > 0 Then
                                 sqlDA = New SqlDataAdapter("select  * from ptb where  machinename=@machinename  and startsampling=@startsampling order by rtc desc", sql_conn)
                                 sqlDA.SelectCommand.Parameters.AddWithValue("@startsampling", dtTemp.Rows(0)("StartSampling"))
                             Else
                                 sqlDA = New SqlDataAdapter("select  * from ptb where machinename=@machinename  order by rtc desc", sql_conn)
                             End If
                         Case "MettlerBoska".ToLower
                             sqlDA = New SqlDataAdapter("select top 1 * from boska where machinename=@machinename order by rtc desc", sql_conn)
                         Case "Disitest".ToLower
                             sqlDA = New SqlDataAdapter("select top 1 * from disitest where machinename=@machinename order by rtc desc", sql_conn)
                         Case "MettlerLost".ToLower
                             sqlDA = New SqlDataAdapter("select top 1 * from mettlerlost where machinename=@machinename order by rtc desc", sql_conn)
                         ' Lists the open batch, meaning the rows not yet closed by Finish Batch.
                         ' row_number numbers them oldest first while the list shows the newest
                         ' first, so No 1 is at the bottom.
                         Case "Erweka".ToLower
                             sqlDA = New SqlDataAdapter("select row_number()over(order by rtc)No,RTC,Tebal,Diameter,Kekerasan from HistoryErweka where waktufinish is null and machinename=@machinename order by rtc desc", sql_conn)
                     End Select
                     ' Added to whichever adapter is final. The lookup adapters inside the cases
                     ' need their own copy, because each new SqlDataAdapter starts with no
                     ' parameters.
                     sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                     Dim DT As New DataTable
                     sqlDA.Fill(DT)

                     Invoke(Sub()
                                DataGridView1.DataSource = DT
                                ' Hidden without a check, so every query above must return an RTC
                                ' column; the other columns are hidden only when present.
                                DataGridView1.Columns("RTC").Visible = False
                                If DataGridView1.Columns.Contains("WaktuInput") Then DataGridView1.Columns("WaktuInput").Visible = False
                                If DataGridView1.Columns.Contains("PTBID") Then DataGridView1.Columns("PTBID").Visible = False
                                If DataGridView1.Columns.Contains("BoskaID") Then
                                    DataGridView1.Columns("BoskaID").Visible = False
                                    ' DeviceType is hidden without a check whenever BoskaID is
                                    ' present, so the boska result must carry both columns.
                                    DataGridView1.Columns("DeviceType").Visible = False
                                End If
                                If DataGridView1.Columns.Contains("historymettlerID") Then DataGridView1.Columns("historymettlerID").Visible = False
                                If DataGridView1.Columns.Contains("MachineName") Then DataGridView1.Columns("MachineName").Visible = False
                                If DataGridView1.Columns.Contains("MettlerLostID") Then DataGridView1.Columns("MettlerLostID").Visible = False
                                If DataGridView1.Columns.Contains("DisitestID") Then
                                    DataGridView1.Columns("DisitestID").Visible = False
                                    ' A DisitestID column is taken to imply a BatchNo column,
                                    ' which is shown under the heading Machine No.
                                    DataGridView1.Columns("BatchNo").HeaderText = "Machine No"
                                End If
                                If DataGridView1.Columns.Contains("SampleNo") Then
                                    DataGridView1.Columns("SampleNo").Width = 50
                                    DataGridView1.Columns("SampleNo").HeaderText = "Sample No"
                                End If

                                ' The first row's WaktuInput is shown where there is one, else
                                ' the newest RTC, as the default query orders by SampleNo.
                                If DT.Rows.Count > 0 Then
                                    If DataGridView1.Columns.Contains("WaktuInput") Then
                                        Dim DT2 As Date = DT.Rows(0)("WaktuInput")
                                        lbLastUpdate.Text = "Last Update : " & DT2.ToString("dd MMM yyyy HH:mm:ss")
                                    Else
                                        Dim DT2 As Date = DT.Compute("max(RTC)", "")
                                        lbLastUpdate.Text = "Last Update : " & DT2.ToString("dd MMM yyyy HH:mm:ss")
                                    End If
                                End If
                            End Sub)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Parses a printout byte by byte: CR is ignored, LF ends the line in datStr, and every other
    ''' byte is appended. Lines between the weight header and the next blank line become inserts.
    ''' Lines between the diameter header and the next blank line become updates. Both go through a
    ''' stored procedure, and the end of the diameter table refreshes the grid.
    ''' </summary>
    Sub ProcessDataSmarttest(datin As Short)
        Select Case datin
            Case 13 'nothing
            Case 10 'linefeed
                ' A banner line starts a new printout, so the display buffers and the box are
                ' emptied.
                If datStr.Contains("PT.CALRALOR MEDICA") Then
                    strOut = ""
                    oldBuffOut = ""
                    RichTextBox1.Text = ""
                End If
                If datStr.Contains("Parameter        Weight     Thickness") Then
                    ' Every insert and update of this printout sends this time, so the diameter
                    ' updates carry the same time as the weight inserts of the run.
                    waktu = Now()
                    startWeight = True
                End If
                If startWeight Then
                    ' Only lines with a colon are data rows. A line without one is skipped, and an
                    ' empty line closes the table.
                    If datStr.Contains(":") Then
                        ' Turns the row into a comma list: colons go, each space becomes a comma,
                        ' and comma runs are shortened. Any empty entries still left are dropped
                        ' by the split in ExecSmarttestProcedure. For example, "1 : 250.1 4.12 "
                        ' becomes "1,,250.1,4.12," and then "1,250.1,4.12,".
                        datStr = datStr.Replace(":", "").Replace(" ", ",").Replace(",,,,", ",").Replace(",,,", ",").Replace(",,", ",").Replace(",,", ",")
                        ' Drops the last character, which is the comma left by the row's trailing
                        ' space in the example above, giving "1,250.1,4.12".
                        datStr = datStr.Substring(0, datStr.Length - 1)
                        ExecSmarttestProcedure("_smarttest_insert", datStr)
                    Else
                        If datStr = "" Then
                            startWeight = False
                        End If
                    End If
                End If
                If datStr.Contains("Parameter        Diameter   Hardness") Then
                    startDiameter = True
                End If
                If startDiameter Then
                    If datStr.Contains(":") Then
                        ' Same conversion as in the weight table, but the values go to
                        ' _smarttest_update instead of the insert procedure.
                        datStr = datStr.Replace(":", "").Replace(" ", ",").Replace(",,,,", ",").Replace(",,,", ",").Replace(",,", ",").Replace(",,", ",")
                        datStr = datStr.Substring(0, datStr.Length - 1)
                        ExecSmarttestProcedure("_smarttest_update", datStr)
                    Else
                        If datStr = "" Then
                            startDiameter = False
                            ' The blank line after the diameter table ends the run, so the grid is
                            ' refreshed only then.
                            refreshDG()
                        End If
                    End If
                End If
                datStr = ""
            Case Else
                datStr += Chr(datin)
        End Select
    End Sub

    Private Sub ExecSmarttestProcedure(procName As String, values As String)
        ' RemoveEmptyEntries drops the empty strings that leftover comma runs would produce.
        Dim args As String() = values.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim cmdText As New StringBuilder("exec " & procName & " @machinename")
        For i As Integer = 0 To args.Length - 1
            cmdText.Append(",@p" & i.ToString)
        Next
        cmdText.Append(",@waktu")
        Dim sqlDA As New SqlDataAdapter(cmdText.ToString(), sql_conn)
        sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
        For i As Integer = 0 To args.Length - 1
            sqlDA.SelectCommand.Parameters.AddWithValue("@p" & i.ToString, args(i))
        Next
        ' The time is sent as text in "dd MMM yyyy HH:mm:ss". MMM follows the current culture,
        ' which Logger_Load fixes to en-US, so the month name stays English.
        sqlDA.SelectCommand.Parameters.AddWithValue("@waktu", waktu.ToString("dd MMM yyyy HH:mm:ss"))
        ' Fill into a throw-away DataSet is how an adapter runs a command that may return no rows.
        ' The same idiom is used for every insert and update in this class.
        sqlDA.Fill(New DataSet)
    End Sub

    ''' <summary>
    ''' Shows each CR-terminated line in a message box and ignores LF.
    ''' </summary>
    Sub ProcessDataMettlerWeight(dat As Short)
        Select Case dat
            Case 10 'linefeed
            Case 13 'new line
                MsgBox(datStr)
                datStr = ""
            Case Else
                datStr += Chr(dat)
        End Select
    End Sub

    ''' <summary>
    ''' Line parser in which a Temperature line creates the row and the lines after it fill in its
    ''' columns. A Result line completes the row and refreshes the grid.
    ''' </summary>
    Sub ProcessDataMettlerLost(dat As Short)
        Select Case dat
            Case 13 'nothing
            Case 10 'linefeed
                If datStr.Contains("MOISTURE DETERMINATION") Then
                    strOut = ""
                    oldBuffOut = ""
                End If
                If datStr.Contains("Temperature") Then
                    ' @@identity gives the ID just created in this session. It is selected in the
                    ' same batch, before Fill closes the connection.
                    Dim sqlDA As New SqlDataAdapter("insert into MettlerLost (temp,machinename,rtc)select @temp,@machinename,getdate() select @@identity ID", sql_conn)
                    ' A line such as "Temperature 105 C" leaves "105". Every letter C in the line
                    ' is removed.
                    sqlDA.SelectCommand.Parameters.AddWithValue("@temp", datStr.Replace("Temperature", "").Replace(" ", "").Replace("C", ""))
                    sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                    Dim dt As New DataTable
                    sqlDA.Fill(dt)
                    MettlerLostID = dt.Rows(0)("ID")
                End If
                If datStr.Contains("Switch-off mode") Then
                    Dim sqlDA As New SqlDataAdapter("update MettlerLost set mode=@mode where MettlerLostid=" & MettlerLostID.ToString & " and machinename=@machinename", sql_conn)
                    sqlDA.SelectCommand.Parameters.AddWithValue("@mode", datStr.Replace("Switch-off mode", "").Replace(" ", ""))
                    sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                    sqlDA.Fill(New DataSet)
                End If
                If datStr.Contains("Initial wt.") Then
                    Dim sqlDA As New SqlDataAdapter("update MettlerLost set initweight=@initweight where MettlerLostid=" & MettlerLostID.ToString & " and machinename=@machinename", sql_conn)
                    ' A line such as "Initial wt.  5.012 g" leaves "5.012".
                    sqlDA.SelectCommand.Parameters.AddWithValue("@initweight", datStr.Replace("Initial wt.", "").Replace(" ", "").Replace("g", ""))
                    sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                    sqlDA.Fill(New DataSet)
                End If
                If datStr.Contains("Result") Then
                    ' rtc moves to the time of the Result line, so refreshDG's newest-rtc query
                    ' shows this row once it is finished.
                    Dim sqlDA As New SqlDataAdapter("update MettlerLost set rtc=getdate(),Result=@result where MettlerLostid=" & MettlerLostID.ToString & " and machinename=@machinename", sql_conn)
                    ' A line such as "Result 3.45 %MC" leaves "3.45".
                    sqlDA.SelectCommand.Parameters.AddWithValue("@result", datStr.Replace("Result", "").Replace(" ", "").Replace("%MC", ""))
                    sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                    sqlDA.Fill(New DataSet)
                    refreshDG()
                End If
                datStr = ""
            Case Else
                datStr += Chr(dat)
        End Select
    End Sub
    ''' <summary>
    ''' CR ends a line and LF is ignored. After spaces are removed, a line must hold
    ''' thickness;diameter;hardness. For example, "4.21; 10.05; 85" gives "4.21", "10.05" and "85".
    ''' A line that fails, such as a header with fewer than two semicolons, is dropped and the
    ''' next line starts anew.
    ''' </summary>
    Sub ProcessDataErweka(dat As Short)
        Select Case dat
            Case 10 'linefeed
            Case 13 'new line
                Try
                    Dim str As String = datStr.Replace(" ", "")
                    Dim Tebal As String, Diameter As String, Kekerasan As String
                    Tebal = str.Substring(0, str.IndexOf(";"))
                    str = str.Substring(str.IndexOf(";") + 1)
                    Diameter = str.Substring(0, str.IndexOf(";"))
                    Kekerasan = str.Substring(str.IndexOf(";") + 1)
                    ' Rows go in with no waktufinish. refreshDG lists these open rows, and Finish
                    ' Batch closes them all at once.
                    Dim sqlDA As New SqlDataAdapter("insert into HistoryErweka (machinename,rtc,tebal,diameter,kekerasan)select @machinename,getdate(),@tebal,@diameter,@kekerasan", sql_conn)
                    sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                    sqlDA.SelectCommand.Parameters.AddWithValue("@tebal", Tebal)
                    sqlDA.SelectCommand.Parameters.AddWithValue("@diameter", Diameter)
                    sqlDA.SelectCommand.Parameters.AddWithValue("@kekerasan", Kekerasan)
                    sqlDA.Fill(New DataSet)

                    refreshDG()
                Catch ex As Exception

                End Try
                datStr = ""
            Case Else
                datStr += Chr(dat)
        End Select
    End Sub

    ''' <summary>
    ''' This keeps every line, minus its CR, in dataRecord. Once an LF closes a buffer containing
    ''' "Sum", the following LF ends the record, so the line after the Sum line is still included.
    ''' The record is saved only if it holds the statistics header and is discarded otherwise.
    ''' </summary>
    Sub ProcessDataMettler(dat As Short)
        ' CR is never stored, so the lines in dataRecord end with LF only, which is what
        ' SaveMettler splits on.
        If dat <> 13 Then dataRecord += Chr(dat)
        If dat = 10 Then
            ' This check comes before the Sum check. On the LF that ends the record, dataRecord is
            ' emptied first, so the empty buffer cannot set sumMode again.
            If sumMode Then
                sumMode = False
                If dataRecord.Contains("------ Statistics ------") Then
                    SaveMettler(dataRecord)
                End If
                dataRecord = ""
                ' The display text is reset and clearText is set, so tmRead_Tick blanks the box
                ' when the next record begins rather than on the trailing line break.
                strOut = ""
                clearText = True
            End If
            If dataRecord.Contains("Sum") Then
                sumMode = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one value from a printout row into a column of the boska row with the given ID. The
    ''' value is the row without its label and spaces; for example, "Drying Temp   105" gives "105".
    ''' With an empty field, the column name is the label without spaces, here DryingTemp. The field
    ''' name goes into the SQL text, so it must name a real column.
    ''' </summary>
    Sub saveToBoska(field As String, row As String, takeout As String, ID As Integer)
        Dim result As String = row.Replace(takeout, "").Replace(" ", "")
        Select Case takeout
            ' For Measurement end, the row is the line after the label and holds a day-first date
            ' and a time. Runs of eight spaces are removed. The day at 0, the month at 3 and the
            ' year at 6 are then rearranged, and the time from position 11 follows, so "dd.MM.yyyy
            ' HH:mm" becomes "yyyy-MM-dd HH:mm".
            Case "Measurement end"
                row = row.Replace("        ", "")
                result = row.Substring(6, 4) & "-" & row.Substring(3, 2) & "-" & row.Substring(0, 2) & " " & row.Substring(11)
        End Select
        If field = "" Then field = takeout.Replace(" ", "")
        Dim sqlDA As New SqlDataAdapter("update boska set " & field & "=@result where boskaid=" & ID.ToString, sql_conn)
        sqlDA.SelectCommand.Parameters.AddWithValue("@result", result)
        sqlDA.Fill(New DataSet)
    End Sub

    ''' <summary>
    ''' Stores one statistics record. It inserts the header row and reads its new ID, then walks the
    ''' record line by line: each numbered weight adds a detail row, and each labelled statistic
    ''' updates the header. Text after the last LF is not read, and the grid is refreshed once at
    ''' the end.
    ''' </summary>
    Sub SaveMettler(data As String)
        Dim sqlDA As New SqlDataAdapter("insert into historymettler (machinename,waktuinput) select @machinename,getdate() select @@identity LastID", sql_conn)
        sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
        Dim dt As New DataTable
        sqlDA.Fill(dt)
        Dim lastID As Integer = dt.Rows(0)("LastID")
        Do While (data.IndexOf(ControlChars.Lf) > -1)
            Dim row As String = data.Substring(0, data.IndexOf(ControlChars.Lf))
            ' Any row with a colon is taken as a day-first date and time and stored month first,
            ' so "dd.MM.yyyy HH:mm" becomes "MM-dd-yyyy HH:mm". When several rows have a colon,
            ' the last one wins.
            If row.IndexOf(":") > -1 Then
                Dim waktu As String = row.Substring(3, 2) & "-" & row.Substring(0, 2) & "-" & row.Substring(6)
                sqlDA = New SqlDataAdapter("update historymettler set rtc=@rtc where historymettlerid=" & lastID.ToString, sql_conn)
                sqlDA.SelectCommand.Parameters.AddWithValue("@rtc", waktu)
                sqlDA.Fill(New DataSet)
            End If
            Try
                ' A numbered weight row has a number from 0 to 49 in its first three characters
                ' and contains mg. For example, "  3  250.12 mg" gives number 3 and weight 250.12.
                ' On a row whose first three characters are not a number, Int throws and the Try
                ' skips the row.
                If Int(row.Substring(0, 3)) >= 0 And Int(row.Substring(0, 3)) < 50 And row.IndexOf("mg") > -1 Then
                    Dim weight As Decimal = CDec(row.Substring(4).Replace("mg", ""))
                    ' Values are written into the SQL text. Because Logger_Load fixes the culture
                    ' to en-US, Decimal.ToString uses a dot.
                    sqlDA = New SqlDataAdapter("insert into historymettlerdetail (historymettlerid,number,weight) select " & lastID.ToString & "," & Int(row.Substring(0, 3)).ToString & "," & weight.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
            Catch ex As Exception

            End Try

            ' Each check reads a fixed-length prefix. A row shorter than a check's prefix throws
            ' there, and the Catch then skips the checks after it for that row.
            Try
                If row.Substring(0, 4) = "Min." Then
                    Dim val As Decimal = CDec(row.Substring(5).Replace("mg", ""))
                    sqlDA = New SqlDataAdapter("update historymettler set minval=" & val.ToString & " where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
                If row.Substring(0, 4) = "Max." Then
                    Dim val As Decimal = CDec(row.Substring(5).Replace("mg", ""))
                    sqlDA = New SqlDataAdapter("update historymettler set maxval=" & val.ToString & " where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
                If row.Substring(0, 3) = "x  " Then
                    Dim val As Decimal = CDec(row.Substring(4).Replace("mg", ""))
                    sqlDA = New SqlDataAdapter("update historymettler set xval=" & val.ToString & " where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
                If row.Substring(0, 5) = "s dev" Then
                    Dim val As Decimal = CDec(row.Substring(6).Replace("mg", ""))
                    sqlDA = New SqlDataAdapter("update historymettler set sdev=" & val.ToString & " where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
                If row.Substring(0, 5) = "s rel" Then
                    ' The s rel value is a percentage, so % is stripped instead of mg.
                    Dim val As Decimal = CDec(row.Substring(6).Replace("%", ""))
                    sqlDA = New SqlDataAdapter("update historymettler set srel=" & val.ToString & " where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
                If row.Substring(0, 4) = "Diff" Then
                    Dim val As Decimal = CDec(row.Substring(5).Replace("mg", ""))
                    sqlDA = New SqlDataAdapter("update historymettler set diffval=" & val.ToString & " where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
                If row.Substring(0, 3) = "SNR" Then
                    sqlDA = New SqlDataAdapter("update historymettler set SNR=@snr where historymettlerid=" & lastID.ToString, sql_conn)
                    ' SNR is kept as text, taken from position 5 on with all spaces removed.
                    sqlDA.SelectCommand.Parameters.AddWithValue("@snr", row.Substring(5).Replace(" ", ""))
                    sqlDA.Fill(New DataSet)
                End If
                If row.Substring(0, 3) = "Sum" Then
                    Dim val As Decimal = CDec(row.Substring(5).Replace("mg", ""))
                    sqlDA = New SqlDataAdapter("update historymettler set sumval=" & val.ToString & " where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.Fill(New DataSet)
                End If
                If row.Contains("Balance Type") Then
                    sqlDA = New SqlDataAdapter("update historymettler set balanceType=@balancetype where historymettlerid=" & lastID.ToString, sql_conn)
                    sqlDA.SelectCommand.Parameters.AddWithValue("@balancetype", row.Replace("Balance Type", "").Replace(" ", ""))
                    sqlDA.Fill(New DataSet)
                End If

            Catch ex As Exception

            End Try
            ' Moves past the row and its LF. The loop ends when no LF remains.
            data = data.Substring(data.IndexOf(ControlChars.Lf) + 1)
        Loop
        refreshDG()
    End Sub

    ''' <summary>
    ''' Every byte, CR and LF included, goes into dataRecord, and either terminator processes the
    ''' buffer. With CR+LF, the lone LF that follows fails to parse and is dropped. It still clears
    ''' the buffers and refreshes the grid.
    ''' </summary>
    Sub ProcessDataPTB(dat As Short)
        dataRecord += Chr(dat)
        If dat = 13 Or dat = 10 Then
            Try
                ' A line containing Start begins a new sampling run. The local time of that line,
                ' not a time from the device, is stored with every following row.
                If dataRecord.Contains("Start") Then
                    StartSampling = Now()
                Else
                    Try
                        ' Five-space runs, then single spaces, become semicolons, and the fields
                        ' are read in the order Tipe, SN, mode, number, value. The value needs a
                        ' separator after it: "AB 77 HARD 1 85.3 N" becomes "AB;77;HARD;1;85.3;N"
                        ' and gives the value 85.3. A run of two to four spaces yields empty
                        ' fields and shifts the rest.
                        dataRecord = dataRecord.Replace("     ", ";").Replace(" ", ";")
                        Dim str As String = dataRecord
                        Dim Tipe As String, SN As String, TestMode As String, Number As String, Value As String
                        Tipe = str.Substring(0, str.IndexOf(";"))
                        str = str.Substring(str.IndexOf(";") + 1)
                        SN = str.Substring(0, str.IndexOf(";"))
                        str = str.Substring(str.IndexOf(";") + 1)
                        TestMode = str.Substring(0, str.IndexOf(";"))
                        str = str.Substring(str.IndexOf(";") + 1)
                        Number = str.Substring(0, str.IndexOf(";"))
                        str = str.Substring(str.IndexOf(";") + 1)
                        Value = str.Substring(0, str.IndexOf(";"))
                        Try
                            Value = Value.Substring(0, str.IndexOf(ControlChars.Lf))
                        Catch ex As Exception

                        End Try
                        ' The units mm and N are removed from the value text.
                        Value = Value.Replace("mm", "").Replace("N", "")
                        ' StartSampling is written into the SQL text as a literal in yyyy-MM-dd
                        ' HH:mm:ss.
                        Dim sqlDA As New SqlDataAdapter("insert into PTB (MachineName,StartSampling,RTC,Tipe,SN,Mode,Number,Value)" _
                                                        & " select @machinename,'" & StartSampling.ToString("yyyy-MM-dd HH:mm:ss") & "',getdate(),@tipe,@sn,@mode,@number,@value", sql_conn)
                        sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                        sqlDA.SelectCommand.Parameters.AddWithValue("@tipe", Tipe)
                        sqlDA.SelectCommand.Parameters.AddWithValue("@sn", SN)
                        sqlDA.SelectCommand.Parameters.AddWithValue("@mode", TestMode)
                        sqlDA.SelectCommand.Parameters.AddWithValue("@number", Number)
                        sqlDA.SelectCommand.Parameters.AddWithValue("@value", Value)
                        sqlDA.Fill(New DataSet)
                    Catch ex As Exception

                    End Try
                End If
                ' These resets run for every terminator, whether the line parsed or not, so each
                ' line starts with an empty record.
                strOut = ""
                dataRecord = ""
                clearText = True
                refreshDG()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores one moisture record. It inserts a boska row and reads its ID, then passes each
    ''' labelled line to saveToBoska. Moisture Content and Measurement end carry their values on the
    ''' line after the label. Start Weight counts only after the Accessories line. Lines after the
    ''' last LF are not read.
    ''' </summary>
    Sub SaveBoska(data As String)
        Dim sqlDA As New SqlDataAdapter("insert into boska (machinename,rtc) select @machinename,getdate() select @@identity LastID", sql_conn)
        sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
        Dim dt As New DataTable
        sqlDA.Fill(dt)
        Dim lastID As Integer = dt.Rows(0)("LastID")
        Dim afterAccessories As Boolean = False, moistureContentNext As Boolean = False, measurementEndNext As Boolean = False
        Do While (data.IndexOf(ControlChars.Lf) > -1)
            Dim row As String = data.Substring(0, data.IndexOf(ControlChars.Lf))
            If row.Contains("SNR") Then saveToBoska("SNR", row, "SNR", lastID)
            If row.Contains("Method Name") Then saveToBoska("", row, "Method Name", lastID)
            If row.Contains("Drying Prog") Then saveToBoska("DryingProd", row, "Drying Prog", lastID)
            If row.Contains("Drying Temp") Then saveToBoska("", row, "Drying Temp", lastID)
            If row.Contains("Switch Off") Then saveToBoska("", row, "Switch Off", lastID)
            If row.Contains("Accessories") Then afterAccessories = True
            If row.Contains("Start Weight") And afterAccessories Then saveToBoska("", row, "Start Weight", lastID)
            If row.Contains("Total time") Then saveToBoska("", row, "Total time", lastID)
            If row.Contains("Dry Weight") Then saveToBoska("", row, "Dry Weight", lastID)
            ' This check comes before the label check, so a flag set on the label line is used by
            ' the following line and not by the label line itself.
            If moistureContentNext Then
                saveToBoska("", row, "Moisture Content", lastID)
                moistureContentNext = False
            End If
            If row.Contains("Moisture Content") Then
                moistureContentNext = True
            End If
            If row.Contains("End Result") Then saveToBoska("", row, "End Result", lastID)
            ' Same ordering as for Moisture Content: the date line that follows Measurement end is
            ' the one saved.
            If measurementEndNext Then
                measurementEndNext = False
                saveToBoska("", row, "Measurement end", lastID)
            End If
            If row.Contains("Measurement end") Then measurementEndNext = True
            data = data.Substring(data.IndexOf(ControlChars.Lf) + 1)
        Loop
        refreshDG()
    End Sub

    ''' <summary>
    ''' Every byte, CR included, is kept. At each LF, a buffer holding the END marker closes the
    ''' record. The record is saved only if it also holds the moisture determination header and is
    ''' discarded otherwise. Save errors appear in a message box rather than being dropped.
    ''' </summary>
    Sub ProcessDataBoska(dat As Short)
        dataRecord += Chr(dat)
        If dat = 10 Then
            If dataRecord.Contains("---------- END ---------") Then
                If dataRecord.Contains("-MOISTURE DETERMINATION-") Then
                    Try
                        SaveBoska(dataRecord)
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If

                strOut = ""
                dataRecord = ""
                clearText = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Line parser: a banner line resets the display buffers, Batch No. lines set the batch, and
    ''' each Max = line inserts one row and refreshes the grid.
    ''' </summary>
    Sub ProcessDataDisitest(dat As Short)
        Select Case dat
            Case 13 'nothing
            Case 10 'linefeed
                If datStr.Contains("Pharmatron DT50") Then
                    strOut = ""
                    oldBuffOut = ""
                End If
                If datStr.Contains("Batch No.:") Then
                    Dim BatchNo As Short = 0
                    Try
                        ' A batch that is not a whole number within Short's range leaves BatchNo
                        ' at 0.
                        BatchNo = CShort(datStr.Replace("Batch No.:", "").Replace(" ", ""))
                    Catch ex As Exception

                    End Try
                    disitestValue = BatchNo.ToString & ",@machinename,getdate()"
                End If
                If datStr.Contains("Max =") Then
                    ' The time is read as 00 hours with the given minutes and seconds, then turned
                    ' into decimal minutes. For "Max = 12:34 min:sec", the text "00:12:34" gives
                    ' 12 minutes and 34 seconds, and 34 / 60 + 12 is about 12.5667.
                    Dim waktuMax As Date = CDate("00:" & datStr.Replace("Max =", "").Replace(" ", "").Replace("min:sec", ""))
                    Dim nilWaktu As Decimal = waktuMax.Second
                    nilWaktu = nilWaktu / 60 + waktuMax.Minute
                    ' A Batch No. line must have set disitestValue first. With batch 7 the text
                    ' reads "insert into Disitest (batchno,machinename,rtc,max)select
                    ' 7,@machinename,getdate(),12.5667…", with the number written using a dot
                    ' under en-US.
                    Dim sqlDA As New SqlDataAdapter("insert into Disitest (batchno,machinename,rtc,max)select " & disitestValue & "," & nilWaktu.ToString, sql_conn)
                    sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                    sqlDA.Fill(New DataSet)
                    refreshDG()
                End If
                datStr = ""
            Case Else
                datStr += Chr(dat)
        End Select
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        OpenFile()
    End Sub

    ''' <summary>
    ''' Reverses Encrypt. It derives the same 256-bit key from the passphrase and salt with
    ''' Rfc2898DeriveBytes at two iterations, uses the same IV string, and decrypts the Base64 text
    ''' in CBC mode. Logger_Load relies on an exception from here to detect a password that is not
    ''' in encrypted form.
    ''' </summary>
    Public Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltvalue As String) As String

        Dim passwordIterations As Integer = 2
        Dim initVector As String = "@1B2c3D4e5F6g7H8"
        Dim keySize As Integer = 256

        Dim initVectorBytes = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes = Encoding.ASCII.GetBytes(saltvalue)
        Dim cipherTextBytes = Convert.FromBase64String(cipherText)
        Dim password As New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes = password.GetBytes(keySize \ 8)
        Dim RijndaelCipher As New RijndaelManaged
        RijndaelCipher.Mode = CipherMode.CBC
        Dim Decryptor = RijndaelCipher.CreateDecryptor(keyBytes, initVectorBytes)
        Dim memStream As New IO.MemoryStream(cipherTextBytes)
        Dim decryptStream As New CryptoStream(memStream, Decryptor, CryptoStreamMode.Read)
        ' The buffer is as long as the ciphertext, which is enough because padding only lengthens
        ' the ciphertext. DecryptedCount trims the result to the bytes actually produced.
        Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length - 1) {}
        Dim DecryptedCount As Integer = decryptStream.Read(plainTextBytes, 0, plainTextBytes.Length)
        memStream.Close()
        decryptStream.Close()
        Return System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, DecryptedCount)

    End Function

    ''' <summary>
    ''' Returns Encrypt's Base64 text without its last two characters. For up to 15 bytes of UTF-8
    ''' input, the ciphertext is one 16-byte block, which is 24 Base64 characters ending in "==",
    ''' and those two are what is cut.
    ''' </summary>
    Function EncryptPassword(Password As String) As String
        Dim result As String = Encrypt(Password, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", False)

        Return Mid(result, 1, result.Length - 2)
    End Function

    ''' <summary>
    ''' Derives a 256-bit key from the passphrase and salt with Rfc2898DeriveBytes at two
    ''' iterations. It encrypts the UTF-8 bytes in CBC mode with the class's default PKCS7 padding
    ''' and returns Base64. A 5-byte input pads to one 16-byte block and yields 24 Base64
    ''' characters.
    ''' </summary>
    Public Function Encrypt(ByVal plainText As String, ByVal PassPhrase As String, ByVal SaltValue As String, Optional ByVal ToInteger As Boolean = False) As String
        Dim passwordIterations As Integer = 2
        Dim initVector As String = "@1B2c3D4e5F6g7H8"  'must be 16 bytes
        Dim keySize As Integer = 256                      '256,192,128,

        Dim initVectorBytes() As Byte = Encoding.ASCII.GetBytes(initVector)
        Dim saltValueBytes() As Byte = Encoding.ASCII.GetBytes(SaltValue)
        Dim plainTextBytes() As Byte = Encoding.UTF8.GetBytes(plainText)
        Dim Password As New Rfc2898DeriveBytes(PassPhrase, saltValueBytes, passwordIterations)
        Dim keyBytes() As Byte = Password.GetBytes(keySize \ 8)
        Dim RijndaelCipher As New RijndaelManaged
        RijndaelCipher.Mode = CipherMode.CBC
        Dim Encryptor As ICryptoTransform = RijndaelCipher.CreateEncryptor(keyBytes, initVectorBytes)
        Dim MemoryStream As New MemoryStream
        Dim CryptoStream As New CryptoStream(MemoryStream, Encryptor, CryptoStreamMode.Write)
        CryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
        ' FlushFinalBlock writes the padded last block. Reading the stream before it would miss
        ' that block.
        CryptoStream.FlushFinalBlock()
        Dim CipherTextBytes() As Byte = MemoryStream.ToArray()
        MemoryStream.Close()
        CryptoStream.Close()
        Dim CipherText As String = Convert.ToBase64String(CipherTextBytes)

        If (ToInteger = True) Then

        End If

        Return CipherText

    End Function
    Private Sub Logger_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Button2, which replays a file through OpenFile, is shown only on one named computer, and
        ' the same name skips the TCP connect below.
        If My.Computer.Name = "DEV-PC1" Then Button2.Visible = True
        waktu = Now()
        Me.MdiParent = Form1
        ' en-US is fixed for this thread, so numbers and dates written into SQL, and text parsed
        ' by CDec and CDate, use a dot for decimals and English month names.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US", False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Dim ds As New DataSet
        ' Config.xml must hold a table whose first row has a Servername column.
        ds.ReadXml(strpath & "\Config.xml")
        Dim Servername As String = ds.Tables(0).Rows(0)("Servername")
        Dim Username As String = "DB_USER_PLACEHOLDER"
        Dim Password As String = "DB_PASSWORD_PLACEHOLDER"
        ' If the password does not decrypt, it is used as it stands for this run. Its encrypted
        ' form is also written to the first row's Password column of Config.xml, which must
        ' therefore exist.
        Try
            Password = Decrypt(Password, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER")
        Catch ex As Exception
            ds.Tables(0).Rows(0)("Password") = Encrypt(Password, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER")
            ds.WriteXml(strpath & "\Config.xml")
        End Try
        Dim dbname As String = "CalralorWeigher"
        Dim ConnectionString As String = "Server=" & Servername & ";uid=" & Username & ";pwd=" & Password & ";database=" & dbname

        ' An empty user name switches the connection to Windows authentication.
        If Username = "" Then

            ConnectionString = "Server=" & Servername & ";integrated security=SSPI;database=" & dbname
        End If

        If mode.ToLower = "Smarttest".ToLower Then
            btResend.Show()
        End If
        Me.Name = mode
        Me.Text = Me.Name
        ' WHT reads files from a folder on tmReadFile. Every other mode connects to the device and
        ' polls the socket on tmRead.
        If mode.ToLower = "WHT".ToLower Then
            tmRead.Enabled = False
            tmReadFile.Enabled = True
        Else
            If My.Computer.Name <> "DEV-PC1" Then
                Connect()
            End If
            tmRead.Enabled = True
            tmReadFile.Enabled = False
        End If


        If mode.ToLower = "Erweka".ToLower Then
            btResend.Text = "Finish Batch"
            btResend.Visible = True
        End If

        ' sql_conn is created only here. refreshDG, which clones it, is called afterwards so that
        ' the clone carries this connection string.
        sql_conn = New SqlConnection(ConnectionString)
        refreshDG()
        ' Leaves a 50-pixel margin below the grid and the text box, and Logger_Resize keeps the
        ' same margin.
        DataGridView1.Height = Me.Height - DataGridView1.Top - 50
        RichTextBox1.Height = Me.Height - RichTextBox1.Top - 50
    End Sub

    ''' <summary>
    ''' Returns whether the host answers within 100 ms. Any exception, such as from an unknown host
    ''' name, gives False.
    ''' </summary>
    Function Ping(IP As String) As Boolean
        Try
            Return My.Computer.Network.Ping(IP, 100)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' This runs on a pool thread when the attempt ends. A failed connect leaves DeviceStream
    ''' unchanged, and the next failed write retries.
    ''' </summary>
    Sub ConnectCallback(ByVal ar As IAsyncResult)
        Dim client As TcpClient = ar.AsyncState
        Try
            client.EndConnect(ar)
            DeviceStream = DeviceTCPClient.GetStream()
        Catch ex As Exception
        End Try
        connectProcess = False
    End Sub

    ''' <summary>
    ''' Allows only one asynchronous connect at a time; a call made while an attempt is pending
    ''' returns at once. The old client is closed first so its socket is released, and the new
    ''' client is passed as state to ConnectCallback.
    ''' </summary>
    Sub Connect()
        If connectProcess Then Exit Sub
        connectProcess = True
        If DeviceTCPClient IsNot Nothing Then DeviceTCPClient.Close()
        DeviceTCPClient = New TcpClient()
        DeviceTCPClient.BeginConnect(IPAddress, Port, AddressOf ConnectCallback, DeviceTCPClient)
    End Sub

    Private Sub Logger_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        DataGridView1.Height = Me.Height - DataGridView1.Top - 50
        RichTextBox1.Height = Me.Height - RichTextBox1.Top - 50
    End Sub

    ''' <summary>
    ''' Logger_Load makes this button visible in the Erweka and Smarttest modes, so the Else branch
    ''' is the Smarttest action.
    ''' </summary>
    Private Sub btResend_Click(sender As Object, e As EventArgs) Handles btResend.Click
        If mode.ToLower() = "Erweka".ToLower() Then
            ' This closes this machine's open HistoryErweka rows, the ones refreshDG lists.
            Dim sqlDA As New SqlDataAdapter("update HistoryErweka set waktufinish=getdate() where waktufinish is null and machinename=@machinename", sql_conn)
            sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
            sqlDA.Fill(New DataSet)
            strOut = ""
            oldBuffOut = ""
            RichTextBox1.Text = ""
            refreshDG()
        Else
            ' This deletes the SmartTestDone rows linked to the SmartTest rows that share this
            ' machine's newest WaktuTesting.
            Dim sqlDA As New SqlDataAdapter("declare @waktu datetime select top 1 @waktu=WaktuTesting from smarttest where machinename=@machinename order by rtc desc " &
                                            "delete smarttestdone from SmartTestDone p left join SmartTest dt on p.SmartTestID=dt.smarttestid where WaktuTesting=@waktu ", sql_conn)
            sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
            sqlDA.Fill(New DataSet)
        End If
        MsgBox("Done")
    End Sub

    ''' <summary>
    ''' The timer is off while a tick runs, so a long drain cannot overlap the next tick. It is
    ''' switched back on at the end whatever happened.
    ''' </summary>
    Private Sub tmRead_Tick(sender As Object, e As EventArgs) Handles tmRead.Tick
        tmRead.Enabled = False
        Try
            If DeviceTCPClient.Connected Then
                Me.Text = Me.Name & " Connected"
                lbStatus.Text = "Status Connection : Connected " & IPAddress
                Dim statusOK As Boolean = False

                ' Reads every byte already received and stops when none is waiting; it does not
                ' wait for more.
                Do While DeviceStream.DataAvailable
                    statusOK = True
                    Dim byteOut As Short = DeviceStream.ReadByte()
                    ' CR and LF do not trigger the clear, so the line break at the end of a
                    ' finished record stays shown until the next record's first printable byte.
                    If byteOut <> 13 And byteOut <> 10 Then
                        If clearText Then
                            clearText = False
                            RichTextBox1.Text = ""
                        End If
                    End If
                    ' Mettler, MettlerBoska, PTB and Smarttest append each byte straight to the
                    ' box. Disitest, MettlerLost and Erweka add it to strOut first, and strOut is
                    ' shown after the loop. Since strOut grows before the parser runs, a banner
                    ' line that clears strOut is cleared along with the rest.
                    Select Case mode.ToLower
                        Case "Mettler".ToLower
                            ProcessDataMettler(byteOut)
                            If byteOut <> 13 Then
                                RichTextBox1.Text += Chr(byteOut)
                            End If
                        Case "MettlerBoska".ToLower
                            ProcessDataBoska(byteOut)
                            RichTextBox1.Text += Chr(byteOut)
                        Case "PTB".ToLower
                            ProcessDataPTB(byteOut)
                            RichTextBox1.Text += Chr(byteOut)
                        Case "Disitest".ToLower
                            strOut += Chr(byteOut)
                            ProcessDataDisitest(byteOut)
                        Case "Smarttest".ToLower
                            ProcessDataSmarttest(byteOut)
                            RichTextBox1.Text += Chr(byteOut)
                        Case "MettlerLost".ToLower
                            strOut += Chr(byteOut)
                            ProcessDataMettlerLost(byteOut)
                        Case "Erweka".ToLower
                            strOut += Chr(byteOut)
                            ProcessDataErweka(byteOut)
                        Case Else
                            RichTextBox1.Text = "Mode Not Found"
                    End Select
                    cntClear = 0
                Loop
            Else
                Me.Text = Me.Name & " DisConnected"
                lbStatus.Text = "Status Connection : DisConnected " & IPAddress
            End If
            ' One byte of value 1 is written on each tick. A failed write, including when no
            ' stream exists yet, starts a new Connect.
            Dim cmd As Byte() = New Byte(0) {1}
            Try
                DeviceStream.Write(cmd, 0, 1)
            Catch ex As Exception
                Connect()
            End Try
        Catch ex As Exception
        End Try
        ' This sits outside the Try, so the display is updated even after an error.
        Select Case mode.ToLower
            Case "Smarttest".ToLower
            Case Else
                If strOut <> oldBuffOut Then
                    RichTextBox1.Text = strOut
                    oldBuffOut = strOut
                End If
        End Select
        tmRead.Enabled = True
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        OpenFile()
    End Sub

    ''' <summary>
    ''' Hides the form and detaches it from the MDI parent. e.Cancel is not set, so the close still
    ''' goes ahead.
    ''' </summary>
    Private Sub Logger_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.Hide()
        Me.MdiParent = Nothing
    End Sub

    Private Sub Button1_Click_2(sender As Object, e As EventArgs) Handles Button1.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' The timer is stopped while the folder is processed on a pool thread and restarted through
    ''' Invoke at the end, so passes never overlap. Each file is named for its batch, and its rows
    ''' go into wht. The file then moves to Processed, or to Error on a read or parse failure.
    ''' </summary>
    Private Sub tmReadFile_Tick(sender As Object, e As EventArgs) Handles tmReadFile.Tick
        tmReadFile.Enabled = False
        Task.Run(Sub()
                     Try
                         ' IPAddress holds a folder path in this mode.
                         Dim di As New DirectoryInfo(IPAddress)
                         Dim batch As String = ""
                         Dim haveData As Boolean = False
                         For Each fi As FileInfo In di.GetFiles()
                             Try
                                 Dim strIn As String
                                 haveData = True
                                 ' A file named "batch.csv" gives the batch "batch"; every ".csv"
                                 ' in the name is removed.
                                 batch = fi.Name.Replace(".csv", "")
                                 Dim fs As FileStream = File.Open(Path.Combine(di.FullName, fi.Name), FileMode.Open)
                                 ' The array bound makes fs.Length + 1 bytes. The extra zero byte
                                 ' sits after the last LF and, like any text after that LF, is
                                 ' never parsed.
                                 Dim buff(fs.Length) As Byte
                                 fs.Read(buff, 0, fs.Length)
                                 fs.Close()

                                 strIn = System.Text.Encoding.ASCII.GetString(buff)
                                 Invoke(Sub()
                                            RichTextBox1.Text = strIn
                                        End Sub)
                                 Do While (strIn.IndexOf(ControlChars.Lf) > -1)
                                     ' Rows are semicolon separated. The first field is skipped,
                                     ' then Number, Deskripsi, HRD, Value, Counter, RSO and
                                     ' datestring follow, and the rest of the row is timestring. A
                                     ' row with fewer than nine fields throws in these steps,
                                     ' which sends the whole file to Error.
                                     Dim row As String = strIn.Substring(0, strIn.IndexOf(ControlChars.Lf)).Replace(vbCr, "")
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim Number As String = row.Substring(0, row.IndexOf(";"))
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim Deskripsi As String = row.Substring(0, row.IndexOf(";"))
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim HRD As String = row.Substring(0, row.IndexOf(";"))
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim Value As String = row.Substring(0, row.IndexOf(";"))
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim Counter As String = row.Substring(0, row.IndexOf(";"))
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim RSO As String = row.Substring(0, row.IndexOf(";"))
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim datestring As String = row.Substring(0, row.IndexOf(";"))
                                     row = row.Substring(row.IndexOf(";") + 1)
                                     Dim timestring As String = row

                                     Dim sqlDA As New SqlDataAdapter("insert into wht(machinename,rtc,batch,deskripsi,number, 
                                        hrd,value,counter,rso,datestring,timestring) select @machinename,getdate(),@batch,@deskripsi,@number,@hrd,@value,@counter,@rso,@datestring,@timestring", sql_conn)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", MachineName)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@batch", batch)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@deskripsi", Deskripsi)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@number", Number)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@hrd", HRD)
                                     ' A decimal comma becomes a dot, so "12,5" is sent as "12.5".
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@value", Value.Replace(",", "."))
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@counter", Counter)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@rso", RSO)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@datestring", datestring)
                                     sqlDA.SelectCommand.Parameters.AddWithValue("@timestring", timestring)
                                     ' A failed insert only shows its message in the status label.
                                     ' The loop goes on with the next row, and the file still
                                     ' moves to Processed.
                                     Try
                                         sqlDA.Fill(New DataSet)
                                         Invoke(Sub()
                                                    lbStatus.Text = "Status : OK"
                                                End Sub)
                                     Catch ex As Exception
                                         Invoke(Sub()
                                                    lbStatus.Text = "Status : " & ex.Message
                                                End Sub)
                                     End Try
                                     strIn = strIn.Substring(strIn.IndexOf(ControlChars.Lf) + 1)
                                 Loop

                                 ' Processed and Error must exist under the folder, and a file
                                 ' of the same name there is replaced. Rows inserted before a
                                 ' parse failure stay in the table when the file goes to Error.
                                 File.Delete(Path.Combine(di.FullName & "/Processed", fi.Name))
                                 File.Move(Path.Combine(di.FullName, fi.Name), Path.Combine(di.FullName & "/Processed", fi.Name))
                             Catch ex As Exception
                                 File.Delete(Path.Combine(di.FullName & "/Error", fi.Name))
                                 File.Move(Path.Combine(di.FullName, fi.Name), Path.Combine(di.FullName & "/Error", fi.Name))
                                 Invoke(Sub()
                                            lbStatus.Text = "Status : " & ex.Message
                                        End Sub)
                             End Try
                         Next
                         ' The grid is refreshed once per pass, and only if the folder held any
                         ' file.
                         If haveData Then refreshDG()
                     Catch ex As Exception
                         Invoke(Sub()
                                    lbStatus.Text = "Status : " & ex.Message
                                End Sub)
                     End Try
                     Invoke(Sub()
                                tmReadFile.Enabled = True
                            End Sub)
                 End Sub)
    End Sub

    Private Sub LbStatus_Click(sender As Object, e As EventArgs) Handles lbStatus.Click

    End Sub
End Class
