''' <summary>The rules the parsers keep, fed byte by byte as the device would send them.</summary>
Public Class RuleTests
    Inherits TestBase

    <Fact>
    Sub ReportsWithoutTheirHeaderAreNotSaved()
        ' Each logger gets its own machine name, so the counts below see only what these feeds
        ' wrote.
        Dim mettler As Logger = StartLogger("Mettler", "NoHeader1")
        Feed(AddressOf mettler.ProcessDataMettler, "15.12.2026 10:45" & vbCrLf & "  1 250.1 mg" & vbCrLf & "Sum  250.1 mg" & vbCrLf & "----" & vbCrLf)
        Dim boska As Logger = StartLogger("MettlerBoska", "NoHeader2")
        Feed(AddressOf boska.ProcessDataBoska, "-DRYING REPORT-" & vbLf & "SNR   1" & vbLf & "---------- END ---------" & vbLf)
        ' Zero rows for each machine name shows that neither parser saved its report when it
        ' arrived without a header.
        Assert.Equal(0, Query("select * from historymettler where MachineName=@machinename", "NoHeader1").Rows.Count)
        Assert.Equal(0, Query("select * from boska where MachineName=@machinename", "NoHeader2").Rows.Count)
    End Sub
End Class
