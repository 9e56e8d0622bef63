Public Class LicenseTests
    Private Shared Function FreeAddress() As String
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return "http://127.0.0.1:" & port
    End Function

    <Fact>
    Async Function StandInRefusesRegistrationAndCheck() As Task
        Dim address As String = FreeAddress()
        Dim stub As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseServer.exe")
        Using server As Process = Process.Start(New ProcessStartInfo("mono", """" & stub & """ " & address) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                ' The first line is the listening banner, so reading it waits until the listener
                ' has started before any request is sent.
                server.StandardOutput.ReadLine()
                Environment.SetEnvironmentVariable("WORKTRACE_LICENSE_SERVER", address)
                ' The expiry date is a week ahead, so any refusal comes from the server and not
                ' from the date.
                Dim serial As String = GenerateSerial(Date.Today.AddDays(7))
                Assert.False(Await RegisterApplikacija(serial, "HWID_WT"))
                Assert.Equal("/api/register_device.php serial=" & serial & " hwid=HWID_WT model=WorkTrace", server.StandardOutput.ReadLine())
                Dim result As LicenseResult = Await CheckLicenseOnline(serial, "HWID_WT")
                Assert.False(result.Success)
                ' The server's error text must reach ErrorMessage unchanged.
                Assert.Equal("Serial " & serial & " is not licensed (the licence server stand-in refuses every serial)", result.ErrorMessage)
            Finally
                If Not server.HasExited Then server.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Async Function NoServerMeansOffline() As Task
        Environment.SetEnvironmentVariable("WORKTRACE_LICENSE_SERVER", FreeAddress())
        ' With no server, registration returns False, while the online check below throws.
        Assert.False(Await RegisterApplikacija("ABCDEFGHIJKLMNOPQRSTUVMKMPKMKL", "HWID_WT"))
        Await Assert.ThrowsAsync(Of Exception)(Function() CheckLicenseOnline("ABCDEFGHIJKLMNOPQRSTUVMKMPKMKL", "HWID_WT"))
    End Function

    <Fact>
    Sub OfflineStartKeepsSerialThatHasNotExpired()
        Environment.SetEnvironmentVariable("WORKTRACE_LICENSE_SERVER", FreeAddress())
        Dim serial As String = GenerateSerial(Date.Today.AddDays(3))
        SaveSetting("WorkTrace", "Security", "Serial", serial)
        Try
            ' Activation with no reachable server must not delete the saved serial.
            ActivateLicense()
            Assert.Equal(serial, GetSetting("WorkTrace", "Security", "Serial"))
        Finally
            ' Removes the setting so later tests start without a saved serial.
            DeleteSetting("WorkTrace", "Security", "Serial")
        End Try
    End Sub
End Class
