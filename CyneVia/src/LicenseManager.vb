' Keeps the local license state: a server-signed license file is checked offline with an embedded
' ECDSA public key, while activation, refresh and deactivation calls to the license server write
' or delete that file and a stored key file. CheckCurrentLicense is the only code that turns the
' file into a LicenseInfo, and it falls back to Free on any failure. The network methods write the
' file first and then run that check again. The result is published as an immutable LicenseSession
' in a shared field, so all instances and threads read the same session.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Microsoft.Win32

Public Class LicenseManager

    Private Const ServerUrl As String = "https://license.example" ' デプロイ後に変更する
    ' --- 公開鍵（非対称鍵）による署名検証 ---
    Private Const PublicKeyBase64 As String = "MFkwEwYHKoZIzj0CAQYIKoZIzj0DAQcDQgAE6faas4EyutlnL/qnuSbPsbDeD45lOHII7dvVOh98v6KsCu5aq2IapGSDJ0ygL2Z9J9DdAL/Il8f4y1IQF++qWA=="

    ''' <summary>
    ''' Three-second timeout: a slow or unreachable server makes the post throw, and each caller's
    ''' Catch turns that into a failure result.
    ''' </summary>
    Private ReadOnly _httpClient As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(3)}
    ''' <summary>
    ''' The session is replaced whole, never changed in place, and only through Volatile, so a
    ''' reader on another thread sees either the previous session reference or the new one.
    ''' </summary>
    Private Shared _currentSession As New LicenseSession(New LicenseInfo(), DateTime.UtcNow)

    ''' <summary>
    ''' Holds the server's license_data text verbatim: a JSON object with payload and signature
    ''' strings.
    ''' </summary>
    Private Shared ReadOnly LicenseFilePath As String = Path.Combine(DeploymentSettings.LicenseProfile, "app_license.lic")
    Private Shared ReadOnly KeyFilePath As String = Path.Combine(DeploymentSettings.LicenseProfile, "license_key.txt")

    Friend Shared ReadOnly Property CurrentSession As LicenseSession
        Get
            Return Volatile.Read(_currentSession)
        End Get
    End Property

    Private Shared Sub SetCurrentSession(verifiedLicense As LicenseInfo)
        Volatile.Write(_currentSession, New LicenseSession(verifiedLicense, DateTime.UtcNow))
    End Sub

    ' ★★★ 公開鍵ベースの堅牢なオフライン検証機能 ★★★
    Public Function CheckCurrentLicense() As LicenseInfo
        ' A missing file (first run or after deactivation) gives Free without raising any
        ' exception.
        If Not File.Exists(LicenseFilePath) Then
            Return New LicenseInfo() With {.Plan = AppLicensePlan.Free}
        End If

        Try
            Dim fileContent = File.ReadAllText(LicenseFilePath)

            ' ファイルはペイロードと署名を含むJSON形式と想定
            Using doc As JsonDocument = JsonDocument.Parse(fileContent)
                Dim root = doc.RootElement
                ' GetProperty throws when a property is absent, and the outer Catch turns that
                ' into Free.
                Dim payloadString = root.GetProperty("payload").GetString()
                Dim signatureString = root.GetProperty("signature").GetString()

                If String.IsNullOrEmpty(payloadString) OrElse String.IsNullOrEmpty(signatureString) Then
                    Return New LicenseInfo() With {.Plan = AppLicensePlan.Free}
                End If

                ' --- クライアント側で署名を検証（公開鍵使用） ---
                Using dsa = ECDsa.Create()
                    Dim publicKeyBytes = Convert.FromBase64String(PublicKeyBase64)
                    Dim bytesRead As Integer
                    dsa.ImportSubjectPublicKeyInfo(publicKeyBytes, bytesRead)

                    ' Verification runs over the exact UTF-8 bytes of the stored payload string,
                    ' so the file must keep it exactly as signed; changing its whitespace or key
                    ' order makes verification fail.
                    Dim payloadBytes = Encoding.UTF8.GetBytes(payloadString)
                    Dim signatureBytes = Convert.FromBase64String(signatureString.Trim())

                    ' By default VerifyData expects the fixed-size r||s signature form, not DER.
                    If Not dsa.VerifyData(payloadBytes, signatureBytes, HashAlgorithmName.SHA256) Then
                        ' 署名が一致しない = 改ざんされている
                        Return New LicenseInfo() With {.Plan = AppLicensePlan.Free}
                    End If
                End Using
                ' --- 署名検証完了 ---

                ' --- ペイロードの内容を検証 ---
                Using payloadDoc As JsonDocument = JsonDocument.Parse(payloadString)
                    Dim payloadRoot = payloadDoc.RootElement

                    ' 1. ハードウェアIDの照合
                    Dim expectedHwId = GetHardwareId()
                    ' The hardware_id must equal GetHardwareId on this machine, so a file copied
                    ' from another PC loads as Free.
                    If payloadRoot.GetProperty("hardware_id").GetString() <> expectedHwId Then
                        Return New LicenseInfo() With {.Plan = AppLicensePlan.Free}
                    End If

                    ' 2. 有効期限の読み取り
                    Dim validUntilString As String = payloadRoot.GetProperty("valid_until").GetString()
                    ' valid_until is only parsed here, not compared with the current time;
                    ' LicenseSession decides expiry. A value without an offset is taken as UTC,
                    ' one with an offset such as +09:00 is converted to UTC, and an unparsable
                    ' value throws into the Catch.
                    Dim validUntil = DateTime.Parse(validUntilString, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal Or System.Globalization.DateTimeStyles.AssumeUniversal)

                    ' The match ignores case: "pro" gives Pro, "Std" gives STD and any other text
                    ' gives Free. A JSON null plan throws on ToUpper and also ends as Free.
                    Dim planStr As String = payloadRoot.GetProperty("plan").GetString().ToUpper()
                    Dim parsedPlan As AppLicensePlan = If(planStr = "PRO", AppLicensePlan.Pro, If(planStr = "STD", AppLicensePlan.STD, AppLicensePlan.Free))

                    Dim deviceName = ""
                    Dim deviceNameProp As JsonElement
                    ' device_name is optional; when it is absent or null, an empty string is used.
                    If payloadRoot.TryGetProperty("device_name", deviceNameProp) Then deviceName = If(deviceNameProp.GetString(), "")

                    Dim storedKey = ""
                    ' LicenseKey comes from the plain key file, not from the signed payload.
                    If File.Exists(KeyFilePath) Then storedKey = File.ReadAllText(KeyFilePath).Trim()

                    Return New LicenseInfo() With {
                        .Plan = parsedPlan,
                        .ValidUntil = validUntil,
                        .DeviceName = deviceName,
                        .LicenseKey = storedKey
                    }
                End Using
            End Using

        Catch
            ' JSON構造不正、またはBase64デコードエラーの場合
            Return New LicenseInfo() With {.Plan = AppLicensePlan.Free}
        End Try
    End Function

    Public Shared Function GetHardwareId() As String
        Try
            Dim machineGuid As String = ""
            Using rk As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                If Not rk Is Nothing Then machineGuid = rk.GetValue("MachineGuid", "").ToString()
            End Using
            ' Used only when the registry gave no MachineGuid and the file exists.
            If machineGuid = "" AndAlso File.Exists("/etc/machine-id") Then machineGuid = File.ReadAllText("/etc/machine-id").Trim() ' no registry MachineGuid off Windows
            ' With a machine name of DESKTOP1, the text "<guid>_DESKTOP1" is hashed into 64
            ' uppercase hex characters without dashes. Renaming the computer changes the ID, so an
            ' existing signed file then loads as Free.
            Dim combinedKey = machineGuid & "_" & Environment.MachineName
            Using sha = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(combinedKey))).Replace("-", "")
            End Using
        Catch
            ' This fallback is not hashed and depends only on the machine name, so it cannot match
            ' an ID that was built from the hash.
            Return "GENERIC-HWID-" & Environment.MachineName
        End Try
    End Function

    Public Async Function CheckAndRefreshLicenseAsync() As Task(Of LicenseInfo)
        ' Refresh runs first so the check validates the newest file; if the refresh fails, the
        ' file already on disk is checked and published.
        Await RefreshLicenseAsync()
        Dim verifiedLicense = CheckCurrentLicense()
        SetCurrentSession(verifiedLicense)
        Return verifiedLicense
    End Function

    Public Async Function RefreshLicenseAsync() As Task(Of Boolean)
        Try
            Dim savedKey = ""
            If File.Exists(KeyFilePath) Then savedKey = File.ReadAllText(KeyFilePath).Trim()
            ' With no stored key, no request is sent.
            If String.IsNullOrEmpty(savedKey) Then Return False

            Dim request = New With {.license_key = savedKey, .hardware_id = GetHardwareId(), .device_name = Environment.MachineName}
            ' Refresh posts the stored key to the activate endpoint, so the server issues
            ' license_data again for this hardware ID.
            Dim response = Await _httpClient.PostAsJsonAsync($"{ServerUrl}/api/license/activate", request)
            If Not response.IsSuccessStatusCode Then Return False

            Using doc As JsonDocument = JsonDocument.Parse(Await response.Content.ReadAsStringAsync())
                Dim licenseDataProp As JsonElement
                ' A success response without license_data returns False and leaves the existing
                ' file untouched.
                If doc.RootElement.TryGetProperty("license_data", licenseDataProp) Then
                    Dim payloadData = doc.RootElement.GetProperty("license_data").GetString()
                    Dim directoryPath As String = System.IO.Path.GetDirectoryName(LicenseFilePath)
                    If Not Directory.Exists(directoryPath) Then
                        Directory.CreateDirectory(directoryPath) ' ディレクトリが存在しない場合、作成する
                    End If
                    ' The text is written without verification, and CheckCurrentLicense verifies
                    ' it on its next read. Any failure before this line keeps the old file, so a
                    ' cached license still applies offline.
                    File.WriteAllText(LicenseFilePath, payloadData)
                    Return True
                End If
            End Using
            Return False

        Catch
            Return False
        End Try
    End Function

    Public Async Function ActivateAsync(licenseKey As String) As Task(Of (Success As Boolean, Message As String))
        Try
            Dim request = New With {.license_key = licenseKey.Trim(), .hardware_id = GetHardwareId(), .device_name = Environment.MachineName}
            Dim response = Await _httpClient.PostAsJsonAsync($"{ServerUrl}/api/license/activate", request)
            Dim contentString = Await response.Content.ReadAsStringAsync()
            If Not response.IsSuccessStatusCode Then
                Using errorDoc = JsonDocument.Parse(contentString)
                    ' The error body must be JSON with a message property; otherwise this throws,
                    ' and the caller gets the 通信エラー text with the exception message instead.
                    Return (False, If(errorDoc.RootElement.GetProperty("message").GetString(), "認証に失敗しました。"))
                End Using
            End If
            Using doc As JsonDocument = JsonDocument.Parse(contentString)
                Dim payloadData = doc.RootElement.GetProperty("license_data").GetString()
                Dim directoryPath As String = System.IO.Path.GetDirectoryName(LicenseFilePath)
                If Not Directory.Exists(directoryPath) Then
                    Directory.CreateDirectory(directoryPath) ' ディレクトリが存在しない場合、作成する
                End If
                ' The license file is written before the key file, and the session is then rebuilt
                ' from disk, so its plan reflects local verification. The success tuple depends
                ' only on the server status and on parsing the response.
                File.WriteAllText(LicenseFilePath, payloadData)
                File.WriteAllText(KeyFilePath, licenseKey.Trim())
                SetCurrentSession(Me.CheckCurrentLicense())
                Return (True, "ライセンス認証に成功しました。")
            End Using
        Catch ex As Exception
            Return (False, $"通信エラー: {ex.Message}")
        End Try
    End Function

    Public Async Function DeactivateAsync(Optional licenseKey As String = "") As Task(Of (Success As Boolean, Message As String))
        Try
            Dim finalKey = licenseKey.Trim()
            ' A non-empty key argument wins; otherwise the stored key is sent.
            If String.IsNullOrEmpty(finalKey) AndAlso File.Exists(KeyFilePath) Then finalKey = File.ReadAllText(KeyFilePath).Trim()
            Dim request = New With {.license_key = finalKey, .hardware_id = GetHardwareId()}
            Dim response = Await _httpClient.PostAsJsonAsync($"{ServerUrl}/api/license/deactivate", request)
            If response.IsSuccessStatusCode Then
                ' Local files are deleted only after the server accepts the return; on any other
                ' outcome the local license stays in place.
                If File.Exists(LicenseFilePath) Then File.Delete(LicenseFilePath)
                If File.Exists(KeyFilePath) Then File.Delete(KeyFilePath)
                SetCurrentSession(New LicenseInfo())
                Return (True, "ライセンスを返却しました。Freeモードで動作します。")
            Else
                Dim errorMessage = Await response.Content.ReadAsStringAsync()
                ' The raw response body is returned as is, whether or not it is JSON.
                Return (False, $"サーバー返却エラー: {errorMessage}")
            End If
        Catch ex As Exception
            Return (False, $"通信エラー: {ex.Message}")
        End Try
    End Function
End Class
