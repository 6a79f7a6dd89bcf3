' Instrument stand-in (tablet tester, balance, moisture analyser): a TCP server on a loopback
' port that prints a saved printout to each client line by line, seconds apart as a device does,
' and reads and drops what the client writes.
Module DeviceStandIn
    Sub Run(port As Integer, printout As String)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client, File.ReadAllBytes(printout)))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient, data As Byte())
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Dim drop As Task = Task.Run(Sub()
                                                Dim buffer(255) As Byte
                                                Try
                                                    Do While stream.Read(buffer, 0, buffer.Length) > 0
                                                    Loop
                                                Catch ex As Exception
                                                End Try
                                            End Sub)
                ' The first line comes after a pause, as a device prints only once a test ends.
                Thread.Sleep(2000)
                Dim start As Integer = 0
                For i As Integer = 0 To data.Length - 1
                    If data(i) = 10 OrElse i = data.Length - 1 Then
                        stream.Write(data, start, i - start + 1)
                        start = i + 1
                        Thread.Sleep(300)
                    End If
                Next
                drop.Wait()
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Module
