' Checks the main window's licence rules against three kinds of session: none, with no licence
' file (Free); an STD session before and after its ValidUntil; and a licence file that must not be
' accepted. The rules are private instance methods of fmMain, called by reflection. The session
' they read is the static CurrentSession of LicenseManager, replaced here by writing its private
' field, so a test that replaces it restores a session in Finally.
Imports System.Reflection
Imports System.Text
Imports CyneVia

''' <summary>
''' The plan rules of the main window: analysis, sheet metal, custom add-ins and the restricted export formats need
''' an active STD or Pro licence.
''' </summary>
Public Class LicenseTests

    Public Sub New()
        ' The value is discarded; only the access of TestProfile.Folder matters.
        Dim unused = TestProfile.Folder
    End Sub

    ''' <summary>The main window's own licence rule of that name (its instance state is not used by the rules).</summary>
    Private Shared Function Allowed(rule As String, ParamArray args As Object()) As Boolean
        ' The form is created without running its constructor, so it has no handle and no
        ' controls, and a rule reached this way can only use state outside the form.
        Dim window = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(fmMain)), fmMain)
        ' Stops the finalizer from running on an object whose constructor never ran.
        GC.SuppressFinalize(window)
        Return CBool(GetType(fmMain).GetMethod(rule, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(window, args))
    End Function

    Private Shared Sub UseSession(session As LicenseSession)
        ' The field is static, so this changes the session for every later caller in the process.
        GetType(LicenseManager).GetField("_currentSession", BindingFlags.Static Or BindingFlags.NonPublic).SetValue(Nothing, session)
    End Sub

    <Fact>
    Public Sub Without_a_licence_file_the_plan_is_Free_and_paid_features_are_refused()
        ' With no licence file in the test profile the check yields Free and also sets
        ' CurrentSession, as the next assert shows.
        Dim license = New LicenseManager().CheckAndRefreshLicenseAsync().GetAwaiter().GetResult()
        Assert.Equal(AppLicensePlan.Free, license.Plan)
        Assert.Equal(AppLicensePlan.Free, LicenseManager.CurrentSession.Plan)
        Assert.False(Allowed("IsAnalysisAllowed"))
        Assert.False(Allowed("IsSheetMetalAllowed"))
        Assert.False(Allowed("IsCustomAddinAllowed"))
        ' DXF and step are refused whatever their case, while jdc is allowed.
        Assert.False(Allowed("IsExportFormatAllowed", "DXF"))
        Assert.False(Allowed("IsExportFormatAllowed", "step"))
        Assert.True(Allowed("IsExportFormatAllowed", "jdc"))
    End Sub

    <Fact>
    Public Sub An_expired_STD_licence_is_refused_where_an_active_one_is_allowed()
        Dim now = Date.UtcNow
        Try
            ' Both sessions measure ValidUntil from the same now: three days ahead counts as
            ' active, one day back as expired.
            UseSession(New LicenseSession(New LicenseInfo With {.Plan = AppLicensePlan.STD, .ValidUntil = now.AddDays(3)}, now))
            Assert.True(Allowed("IsAnalysisAllowed"))
            UseSession(New LicenseSession(New LicenseInfo With {.Plan = AppLicensePlan.STD, .ValidUntil = now.AddDays(-1)}, now))
            Assert.True(LicenseManager.CurrentSession.IsExpired)
            Assert.False(Allowed("IsAnalysisAllowed"))
            Assert.False(Allowed("IsExportFormatAllowed", "dwg"))
        Finally
            UseSession(New LicenseSession(New LicenseInfo(), now))
        End Try
    End Sub

    <Fact>
    Public Sub A_licence_file_for_another_machine_not_signed_by_the_licence_server_gives_Free()
        Dim payload = "{""hardware_id"":""ANOTHER-MACHINE"",""valid_until"":""2099-01-01T00:00:00Z"",""plan"":""PRO"",""device_name"":""other""}"
        ' The payload is carried as a JSON string, beside a 64-byte signature that the licence
        ' server did not make.
        Dim forged = "{""payload"":" & Text.Json.JsonSerializer.Serialize(payload) & ",""signature"":""" & Convert.ToBase64String(New Byte(63) {}) & """}"
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "IxmeLixCAD")
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, "app_license.lic")
        IO.File.WriteAllText(file, forged, Encoding.UTF8)
        ' Finally deletes the file, so later tests still find no licence file.
        Try
            Assert.Equal(AppLicensePlan.Free, New LicenseManager().CheckCurrentLicense().Plan)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
