''' <summary>
''' What the tests share: a working folder holding Config.xml that points at the SQL Server
''' stand-in (SQL_SERVER, started by tests/run), Loggers started as Form1 starts them, device
''' stand-ins, and a timer that answers modal boxes as a user would: Open in the file dialog,
''' OK on a message box.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Private Shared ReadOnly SqlServer As String = Environment.GetEnvironmentVariable("SQL_SERVER")
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "AldaRio.Tests." & Guid.NewGuid().ToString("N"))
    Protected MessageBoxes As Integer
    Private ReadOnly devices As New List(Of Process)
    Private ReadOnly loggers As New List(Of Logger)
    Private WithEvents modalAnswer As Timer

    Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "Config.xml"), "<Config><Database><Servername>" & SqlServer & "</Servername><Password></Password></Database></Config>")
        Directory.SetCurrentDirectory(Folder)
    End Sub

    Protected Shared Function Sample(name As String) As String
        Return Path.Combine(Root, "stubs", "samples", name)
    End Function

    ''' <summary>Starts answering modal boxes; the timer ticks on the thread that the test runs on.</summary>
    Protected Sub AnswerModalBoxes()
        If modalAnswer Is Nothing Then modalAnswer = New Timer With {.Interval = 200, .Enabled = True}
    End Sub

    Protected Function StartLogger(mode As String, machineName As String, Optional port As Short = 5400, Optional ipAddress As String = "127.0.0.1") As Logger
        AnswerModalBoxes()
        Dim logger As New Logger()
        logger.mode = mode
        logger.MachineName = machineName
        logger.IPAddress = ipAddress
        logger.Port = port
        logger.Show()
        loggers.Add(logger)
        ' Under Mono the Load runs twice (setting MdiParent makes the window anew): the test
        ' goes on once both have filled the grid, as a user would.
        Dim settled As Date = Now.AddSeconds(1)
        WaitFor(Function() Now > settled)
        Return logger
    End Function

    Protected Sub StartDevice(port As Short, printout As String)
        Dim standIns As String = Path.Combine(Root, "stubs", "bin", "Debug", "net10.0", "StandIns.dll")
        devices.Add(Process.Start(New ProcessStartInfo("dotnet", String.Format("""{0}"" device {1} ""{2}""", standIns, port, Sample(printout))) With {.UseShellExecute = False}))
    End Sub

    ''' <summary>Feeds a parser byte by byte, as the device would send the text.</summary>
    Protected Shared Sub Feed(parser As Action(Of Short), text As String)
        For Each c As Char In text
            parser(AscW(c))
        Next
    End Sub

    ''' <summary>Lets the UI thread run until the condition holds, or 30 seconds pass.</summary>
    Protected Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(30)
        Do Until condition()
            If Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Protected Shared Function Grid(logger As Logger) As DataTable
        Return If(TryCast(logger.DataGridView1.DataSource, DataTable), New DataTable)
    End Function

    ''' <summary>Clicks a button as the user does, whether or not the window is on screen.</summary>
    Protected Shared Sub Click(button As Button)
        GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(button, {EventArgs.Empty})
    End Sub

    ''' <summary>Runs SQL against the stand-in with @machinename and @p0, @p1, ... bound.</summary>
    Protected Shared Function Query(sql As String, machineName As String, ParamArray values As Object()) As DataTable
        Dim sqlDA As New SqlDataAdapter(sql, "Server=" & SqlServer & ";uid=test;pwd=test;database=CalralorWeigher")
        sqlDA.SelectCommand.Parameters.AddWithValue("@machinename", machineName)
        For i As Integer = 0 To values.Length - 1
            sqlDA.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Dim dt As New DataTable
        sqlDA.Fill(dt)
        Return dt
    End Function

    Private Sub AnswerModal(sender As Object, e As EventArgs) Handles modalAnswer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Modal).ToList()
            Dim open As Button = f.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "Open")
            If open IsNot Nothing Then
                open.PerformClick()
            Else
                MessageBoxes += 1
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        modalAnswer?.Dispose()
        For Each device As Process In devices
            device.Kill()
        Next
        For Each logger As Logger In loggers
            logger.Dispose()
        Next
    End Sub
End Class
