<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SecretsTests
    <Fact>
    Sub MachineIdIsStableAndPlain()
        ' The ID must come out the same on every call.
        Dim id As String = GetMachineGuid()
        Assert.Equal(id, GetMachineGuid())
        ' It must be 28 characters, end in _WT and contain no slash or plus.
        Assert.Equal(28, id.Length)
        Assert.EndsWith("_WT", id)
        Assert.DoesNotContain("/", id)
        Assert.DoesNotContain("+", id)
    End Sub

    <Fact>
    Sub LoginStateIsRemembered()
        ' A given device name is stored. If the name is omitted, the machine name is used, and
        ' logging out clears it to an empty string.
        SetLoginState(True, "Kancelarija")
        Assert.Equal("Kancelarija", GetLoggedDeviceName())
        SetLoginState(True)
        Assert.Equal(Environment.MachineName, GetLoggedDeviceName())
        SetLoginState(False)
        Assert.Equal("", GetLoggedDeviceName())
    End Sub

    <Fact>
    Sub AutostartWritesAndRemovesRunValue()
        Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
        ' Creating the Run key first keeps OpenSubKey from returning Nothing on a fresh profile.
        Registry.CurrentUser.CreateSubKey(RunKey).Close()
        SetAutostart(True)
        Assert.Equal(Application.ExecutablePath, Registry.CurrentUser.OpenSubKey(RunKey).GetValue("WorkTrace"))
        SetAutostart(False)
        Assert.Null(Registry.CurrentUser.OpenSubKey(RunKey).GetValue("WorkTrace"))
    End Sub

    <Fact>
    Sub SerialCarriesItsExpiryDate()
        Dim serial As String = GenerateSerial(#2027-03-09#)
        Assert.Equal(30, serial.Length)
        Assert.Equal(#2027-03-09#, GetExpiryDateFromSerial(serial).Value)
        Dim renewed As String = UpdateSerialExpiry(serial, #2028-11-25#)
        ' Renewal keeps the first 22 characters and changes only the tail that carries the date.
        Assert.Equal(serial.Substring(0, 22), renewed.Substring(0, 22))
        Assert.Equal(#2028-11-25#, GetExpiryDateFromSerial(renewed).Value)
    End Sub

    <Fact>
    Sub UnreadableSerialHasNoDate()
        ' Serials that cannot be read yield Nothing rather than an exception.
        Assert.Null(GetExpiryDateFromSerial("ABCDEFGHIJKLMNOPQRSTUVAKMP"))
        Assert.Null(GetExpiryDateFromSerial("ABCDEFGHIJKLMNOPQRSTUVMKMZKBXL"))
    End Sub
End Class
