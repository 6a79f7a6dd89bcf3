''' <summary>
''' On load, reads device rows from Machine.xml in the working directory and opens one minimized
''' Logger window per row, passing each its mode, machine name, address and port. If more than 15
''' rows are listed, it shows a message and opens none.
''' </summary>
Public Class Form1
    Public strpath As String = IO.Directory.GetCurrentDirectory
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim ds As New DataSet
        ds.ReadXml(strpath & "/Machine.xml")
        Dim dtMachine As DataTable = ds.Tables(0)
        If dtMachine.Rows.Count > 15 Then
            MsgBox("Registered Device more then 15, please contact our support center")
            Exit Sub
        End If
        ' The 1-based counter reads row ii - 1, so three rows give rows 0 to 2.
        For ii As Int16 = 1 To dtMachine.Rows.Count
            Dim drow As DataRow = dtMachine.Rows(ii - 1)
            Dim frmLogger As New Logger()
            frmLogger.mode = drow("Mode")
            frmLogger.MachineName = drow("MachineName")
            frmLogger.IPAddress = drow("IPAddress")
            frmLogger.Port = drow("Port")
            frmLogger.Show()
            ' The name is machine name, " - ", then the mode with two mode names shortened.
            frmLogger.Name = drow("MachineName") + " - " + drow("Mode").ToString().Replace("MettlerLost", "MTMoist").Replace("MettlerBoska", "MoistBSK")
            frmLogger.WindowState = FormWindowState.Minimized
        Next
        Me.Width = 1500
    End Sub
End Class
