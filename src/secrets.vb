Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Management
Imports Microsoft.Win32
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Text
Imports System.Security.Cryptography
Module secrets
    Private Const AppName As String = "WorkTrace"
    Dim NameApp As String = "WorkTrace"
    ''' <summary>
    ''' Returns a uniform index in 0 to max-1 by rejection sampling, with max greater than zero.
    ''' Example with max = 36: UInteger.MaxValue Mod 36 is 3, so limit is 4294967292 (36 ×
    ''' 119304647). Draws at or above limit are rejected and redrawn, so every remainder occurs
    ''' equally often.
    ''' </summary>
    Private Function RandomIndex(rng As RandomNumberGenerator, max As Integer) As Integer
        Dim buffer(3) As Byte
        ' The limit is the largest multiple of max that fits in a UInteger. Taking values below it
        ' keeps the Mod result free of bias toward small indexes.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod CUInt(max))
        Dim value As UInteger
        Do
            rng.GetBytes(buffer)
            value = BitConverter.ToUInt32(buffer, 0)
        Loop While value >= limit
        Return CInt(value Mod CUInt(max))
    End Function

    ''' <summary>
    ''' Builds a 30-character serial in three parts. The first 20 characters are random, the next 2
    ''' are a random verification pair, and the last 8 are the encoded expiry date.
    ''' UpdateSerialExpiry and GetExpiryDateFromSerial rely on this layout at offsets 0–21 and
    ''' 22–29.
    ''' </summary>
    Function GenerateSerial(expiryDate As Date) As String
        Using rnd As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim letters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        ' This is a substitution table for the ten decimal digits. Digit d is written as the
        ' character at index d, so UpdateSerialExpiry and GetExpiryDateFromSerial must use the
        ' same string.
        Dim numberMap As String = "AKMPXBRTEL"
        Dim randomPart As String = ""
        ' 1. Generiše 20 nasumičnih alfanumeričkih karaktera
        For i As Integer = 1 To 20
            randomPart &= letters(RandomIndex(rnd, letters.Length))
        Next
        ' 2. Enkodira datum (Datum u YYYYMMdd format -> 8 karaktera)
        Dim rawDate As String = expiryDate.ToString("yyyyMMdd")
        Dim encodedDate As String = ""
        For Each c As Char In rawDate
            ' Every character of a yyyyMMdd string is a digit, so n is always in 0–9 and fits the
            ' 10-character map.
            Dim n As Integer = Val(c) ' Pretvara '0' u 0, '1' u 1...
            encodedDate &= numberMap(n)
        Next
        ' 3. Dodaje verifikacioni par (2 nasumična karaktera)
        Dim verification As String = letters(RandomIndex(rnd, letters.Length)) & letters(RandomIndex(rnd, letters.Length))
        Return randomPart & verification & encodedDate
        End Using
    End Function

    ''' <summary>
    ''' Runs the startup license check. The outcome is one of three: the app exits, the stored
    ''' serial is rewritten with a new seven-day expiry, or the app continues on the offline expiry.
    ''' </summary>
    Sub ActivateLicense()
        ' 1. Lokalna provera seriala iz registry-ja (da ne zovemo server na svaki start)
        Dim localSerial As String = ""
        Try
            localSerial = GetSetting(NameApp, "Security", "Serial", "")
        Catch ex As Exception
            ' Prvo pokretanje, nema seriala
        End Try
        ' With no stored serial, a new one expiring in seven days is created. It is stored only
        ' after the server accepts it.
        If String.IsNullOrEmpty(localSerial) Then
            Dim expiry As Date = Date.Now.AddDays(7)
            localSerial = GenerateSerial(expiry)
            Dim hwid As String = GetMachineGuid()
            ' Pozivamo Async kod sinhrono (jer je ovo startup blok)
            Dim regSuccess As Boolean = RegisterApplikacija(localSerial, hwid).Result
            If regSuccess Then
                ' Sačuvaj serijski samo ako je server primio registraciju
                SaveSetting(NameApp, "Security", "Serial", localSerial)
            Else
                ' Greška sa serverom ili internetom: traži internet da bi se registrovala
                MsgBox("Molim vas proverite internet konekciju i restartujte aplikaciju.")
                ' Application.Exit does not stop this method by itself. Exit Sub is needed so
                ' nothing after it runs.
                Application.Exit()
                Exit Sub
            End If
        Else
            ' 2. Imamo serial. Provera (Online)
            Dim hwid As String = GetMachineGuid()
            ' Server vrati expiry_date i možemo offline proveriti vreme, ali da bismo
            ' mogli da rokujemo revoke, pozivamo server kad god imamo net.

            ' Ovde radimo sinhrono:
            Dim serialy As String = localSerial
            Dim hwidy As String = hwid
            Try
                ' CheckLicenseOnline rethrows network failures. Through .Result they arrive
                ' wrapped, and the Catch below handles them as the offline path.
                Dim res = CheckLicenseOnline(serialy, hwidy).Result
                If res.Success Then
                    ' The server expiry text must parse as a date. If parsing fails, control also
                    ' falls into the offline Catch below.
                    Dim serverDate As Date = Date.Parse(res.ExpiryDate)
                    If Date.Now > serverDate Then
                        MsgBox("Licenca je istekla na serveru!")
                        Application.Exit()
                        Exit Sub
                    Else
                        ' Automatsko produženje lokalnog seriala za još 7 dana
                        Dim newExp As Date = Date.Now.AddDays(7)
                        ' Only the last eight characters change. The random part and the
                        ' verification pair are kept, so the stored serial keeps its first 22
                        ' characters.
                        Dim newLocalSerial As String = UpdateSerialExpiry(serialy, newExp)
                        SaveSetting(NameApp, "Security", "Serial", newLocalSerial)
                    End If
                Else
                    MsgBox("Greška: " & res.ErrorMessage)
                    Application.Exit()
                    Exit Sub
                End If
            Catch ex As Exception
                ' OFFLINE: Provera se vrši iz lokalnog seriala
                Dim expDate As Date? = GetExpiryDateFromSerial(serialy)
                ' A serial whose date cannot be decoded is treated the same as an expired one.
                If Not expDate.HasValue OrElse Date.Now > expDate.Value Then
                    MsgBox("Licenca je istekla (Offline).")
                    Application.Exit()
                    Exit Sub
                End If
            End Try
        End If
    End Sub


    Function UpdateSerialExpiry(oldSerial As String, newExpiry As Date) As String
        ' The first 22 characters are the random part plus the verification pair. The caller must
        ' pass a serial at least 22 characters long.
        Dim prefix As String = oldSerial.Substring(0, 22)
        Dim numberMap As String = "AKMPXBRTEL"
        ' Enkodira datum (Datum u YYYYMMdd format)
        Dim rawDate As String = newExpiry.ToString("yyyyMMdd")
        Dim encodedDate As String = ""

        For Each c As Char In rawDate
            Dim n As Integer = Val(c)
            encodedDate &= numberMap(n)
        Next

        Return prefix & encodedDate
    End Function

    ''' <summary>
    ''' Reverses the date encoding of GenerateSerial. Each mapped character becomes its index digit,
    ''' giving yyyyMMdd. Any malformed input returns Nothing instead of throwing.
    ''' </summary>
    Function GetExpiryDateFromSerial(fullSerial As String) As Date?
        Try
            If String.IsNullOrEmpty(fullSerial) OrElse fullSerial.Length < 30 Then Return Nothing

            Dim encodedDate As String = fullSerial.Substring(22, 8)
            Dim numberMap As String = "AKMPXBRTEL"
            Dim rawDate As String = ""

            For Each c As Char In encodedDate
                Dim index As Integer = numberMap.IndexOf(c)
                ' A character outside the map means the serial was not produced by this encoding.
                If index = -1 Then Return Nothing
                rawDate &= index.ToString()
            Next

            Dim y As Integer = Integer.Parse(rawDate.Substring(0, 4))
            Dim m As Integer = Integer.Parse(rawDate.Substring(4, 2))
            Dim d As Integer = Integer.Parse(rawDate.Substring(6, 2))

            ' Digits that form an impossible date make the Date constructor throw. The Catch turns
            ' that into Nothing.
            Return New Date(y, m, d)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ' --- Generiše trajan HWID iz CPU ID i Motherboard Serial ---
    Public Function GetMachineGuid() As String
        Dim combinedId As String = ""
        Try
            ' 1. Procesor ID
            Dim searcher As New ManagementObjectSearcher("Select ProcessorId From Win32_Processor")
            ' Only the first processor result is used. This keeps the ID the same on machines that
            ' report several processors.
            For Each obj As ManagementObject In searcher.Get()
                combinedId &= obj("ProcessorId").ToString()
                Exit For
            Next
            ' 2. Motherboard Serial
            Dim searcherBoard As New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard")
            For Each objBoard As ManagementObject In searcherBoard.Get()
                Dim boardSerial As String = objBoard("SerialNumber").ToString().Trim()
                ' A placeholder board serial or an empty one is skipped, so it does not add a
                ' value shared across many machines.
                If Not String.IsNullOrEmpty(boardSerial) AndAlso boardSerial.ToLower() <> "to be filled by o.e.m." Then
                    combinedId &= boardSerial
                End If
                Exit For
            Next
            ' 3. Registry Windows MachineGuid
            Using key As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using subKey As RegistryKey = key.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                    If subKey IsNot Nothing Then combinedId &= subKey.GetValue("MachineGuid").ToString()
                End Using
            End Using
        Catch ex As Exception
            ' An exception keeps whatever parts were already gathered and adds the machine name,
            ' so the result is still deterministic for that machine.
            combinedId &= Environment.MachineName
        End Try
        ' Skraćuje i ne dozvoli specijalne znakove da bi se string komforno slao PHP-u
        Using sha256 As SHA256 = SHA256.Create()
            ' SHA-256 gives 32 bytes, which Base64 turns into 44 characters with trailing padding.
            ' The 25-character cut therefore never contains '='.
            Dim bytes As Byte() = sha256.ComputeHash(Encoding.UTF8.GetBytes(combinedId & "YOUR_HWID_SALT"))
            Dim hashStr As String = Convert.ToBase64String(bytes)
            ' Odsecanje na ~25 karaktera zbog čistoće i čitljivosti u bazi
            Return hashStr.Substring(0, 25).Replace("/", "X").Replace("+", "Y") & "_WT"
        End Using
    End Function
    ' --- Čuva informaciju da li je korisnik ulogovan (zbog plavih uglova) ---
    Sub SetLoginState(isLoggedIn As Boolean, Optional deviceName As String = "")
        If isLoggedIn Then
            Dim finalName As String = If(String.IsNullOrEmpty(deviceName), Environment.MachineName, deviceName)
            SaveSetting(AppName, "Security", "Logged", finalName)
        Else
            SaveSetting(AppName, "Security", "Logged", "0")
        End If
    End Sub
    Function GetLoggedDeviceName() As String
        Dim settingValue As String = GetSetting(AppName, "Security", "Logged", "0")
        ' Both the "0" sentinel and an empty value mean no one is logged in, and both return an
        ' empty string.
        If settingValue = "0" OrElse String.IsNullOrEmpty(settingValue) Then Return String.Empty
        Return settingValue
    End Function
    ' --- Opcija za Autostart ---
    Sub SetAutostart(enable As Boolean)
        ' The value lives under the current user's Run key, named after the app and holding the
        ' executable path. If the key cannot be opened, nothing is changed.
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Run", True)
        If key IsNot Nothing Then
            If enable Then
                key.SetValue(AppName, Application.ExecutablePath)
            Else
                ' Passing False means removing a value that does not exist raises no error.
                key.DeleteValue(AppName, False)
            End If
        End If
        End Using
    End Sub

    Public Class LicenseResult
        Public Property Success As Boolean
        Public Property ExpiryDate As String
        Public Property ErrorMessage As String
    End Class

    ''' <summary>
    ''' Posts the serial and hardware ID as JSON to the license endpoint. The server address comes
    ''' from the WORKTRACE_LICENSE_SERVER environment variable when set. Network errors are rethrown
    ''' as "Offline" for ActivateLicense to catch.
    ''' </summary>
    Public Async Function CheckLicenseOnline(ByVal serial As String, ByVal hwid As String) As Task(Of LicenseResult)
        Dim url As String = If(Environment.GetEnvironmentVariable("WORKTRACE_LICENSE_SERVER"), "https://licensing.example") & "/api/check_license.php"
        Dim result As New LicenseResult()
        Dim data As New With {.serial_number = serial, .hwid = hwid, .model = WorkTrace.secrets.NameApp}
        Dim json As String = JsonConvert.SerializeObject(data)
        Dim content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
        Using client As New HttpClient()
            Try
                Dim response As HttpResponseMessage = Await client.PostAsync(url, content).ConfigureAwait(False)
                Dim responseString As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                Dim responseJson = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseString)
                ' Success needs an HTTP success status and a "success" value whose lowercase text
                ' is "true". That matches both a JSON boolean true and the string "true".
                If response.IsSuccessStatusCode AndAlso responseJson IsNot Nothing AndAlso responseJson.ContainsKey("success") AndAlso responseJson("success").ToString().ToLower() = "true" Then
                    result.Success = True
                    ' The expiry is passed on as raw text and parsed by ActivateLicense.
                    result.ExpiryDate = responseJson("expiry_date").ToString()
                Else
                    result.Success = False
                    result.ErrorMessage = If(responseJson.ContainsKey("error"), responseJson("error").ToString(), "Ismeretlen hiba")
                End If
            Catch ex As Exception
                result.Success = False
                result.ErrorMessage = "Hálózati hiba: " & ex.Message
                Throw New Exception("Offline") ' Throw kako bi flag "Offline" mod vidio
            End Try
        End Using
        Return result
    End Function
    ' --- Asinhrona nenametljiva registracija u pozadini ---
    Public Async Function RegisterApplikacija(ByVal serial As String, ByVal hwid As String) As Task(Of Boolean)
        Dim url As String = If(Environment.GetEnvironmentVariable("WORKTRACE_LICENSE_SERVER"), "https://licensing.example") & "/api/register_device.php"
        Dim data As New With {.serial_number = serial, .hwid = hwid, .model = WorkTrace.secrets.NameApp}
        Dim json As String = JsonConvert.SerializeObject(data)
        Dim content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
        Using client As New HttpClient()
            ' The 15-second timeout bounds how long the blocking startup call in ActivateLicense
            ' can wait.
            client.Timeout = TimeSpan.FromSeconds(15)
            Try
                ' Očekujemo Response.OK i JSON { "success": true }
                Dim response As HttpResponseMessage = Await client.PostAsync(url, content).ConfigureAwait(False)
                Dim responseString As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                Dim responseJson = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseString)
                If response.IsSuccessStatusCode AndAlso responseJson IsNot Nothing AndAlso responseJson.ContainsKey("success") AndAlso responseJson("success").ToString().ToLower() = "true" Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function
End Module
