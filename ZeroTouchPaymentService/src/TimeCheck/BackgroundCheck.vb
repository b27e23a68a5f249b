Namespace Global.TimeCheck
    ''' <summary>
    ''' Compares this machine's clock with a time server's (SNTP, appSettings "TimeServer" as host:port)
    ''' and, when they differ by more than the acceptable difference, runs the time service's resync
    ''' command (appSettings "TimeResyncCommand"). It never sets the clock itself.
    ''' </summary>
    Public Module BackgroundCheck
        Public Sub CheckAndFix(acceptableDiff As TimeSpan)
            Try
                If ClockOffset().Duration() <= acceptableDiff Then Return
                Dim command = If(ConfigurationManager.AppSettings("TimeResyncCommand"), "w32tm /resync").Trim().Split({" "c}, 2)
                Using p = Process.Start(New ProcessStartInfo(command(0), If(command.Length > 1, command(1), "")) With {.UseShellExecute = False, .CreateNoWindow = True})
                    p.WaitForExit(60000)
                End Using
            Catch ex As Exception
                ' Runs on a timer thread, where an escaping exception would end the service.
                ZeroTouchPaymentService.modLocalSettings.ErrorSender?.SendError("TimeCheck - CheckAndFix", ex)
            End Try
        End Sub

        ''' <summary>The time server's clock minus this machine's.</summary>
        Private Function ClockOffset() As TimeSpan
            Dim server = If(ConfigurationManager.AppSettings("TimeServer"), "time.nist.gov:123").Split(":"c)
            Using udp As New Net.Sockets.UdpClient()
                udp.Client.ReceiveTimeout = 5000
                udp.Connect(server(0), If(server.Length > 1, CInt(server(1)), 123))
                Dim request(47) As Byte
                request(0) = &H1B ' version 3, mode 3 (client)
                Dim sent = Date.UtcNow
                udp.Send(request, request.Length)
                Dim remote As Net.IPEndPoint = Nothing
                Dim answer = udp.Receive(remote)
                Dim back = Date.UtcNow
                Return TimeSpan.FromTicks(((NtpTime(answer, 32) - sent) + (NtpTime(answer, 40) - back)).Ticks \ 2)
            End Using
        End Function

        Private Function NtpTime(b As Byte(), at As Integer) As Date
            Dim seconds = CULng(b(at)) << 24 Or CULng(b(at + 1)) << 16 Or CULng(b(at + 2)) << 8 Or b(at + 3)
            Dim fraction = CULng(b(at + 4)) << 24 Or CULng(b(at + 5)) << 16 Or CULng(b(at + 6)) << 8 Or b(at + 7)
            Return New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddTicks(CLng(seconds) * TimeSpan.TicksPerSecond + CLng(fraction * CULng(TimeSpan.TicksPerSecond) >> 32))
        End Function
    End Module
End Namespace
