' Stand-ins for what these machines lack, started as
'   StandIns sql PORT SCHEMA [DBFILE]   the SQL Server that holds CalralorWeigher (SqlServerStandIn.vb)
'   StandIns device PORT PRINTOUT       an instrument that prints PRINTOUT to each client (DeviceStandIn.vb)
Module Program
    Sub Main(args As String())
        Select Case args(0)
            Case "sql"
                SqlServerStandIn.Run(CInt(args(1)), args(2), If(args.Length > 3, args(3), Nothing))
            Case "device"
                DeviceStandIn.Run(CInt(args(1)), args(2))
        End Select
    End Sub
End Module
