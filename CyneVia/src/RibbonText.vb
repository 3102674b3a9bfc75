' Looks up ribbon strings in the CyneVia.RibbonStrings resources for the current UI culture, and
' sets that culture at startup from StringTable.ActiveLanguage.
Imports System.Globalization
Imports System.Resources

Friend NotInheritable Class RibbonText
    Private Shared ReadOnly manager As New ResourceManager(
        "CyneVia.RibbonStrings",
        GetType(RibbonText).Assembly)

    Private Sub New()
    End Sub

    Public Shared Function Text(key As String) As String
        ' A missing resource returns the key itself.
        Return If(manager.GetString(key, CultureInfo.CurrentUICulture), key)
    End Function

    Public Shared Sub ApplyStartupLanguage()
        ' Skipped in the designer.
        If System.ComponentModel.LicenseManager.UsageMode =
           System.ComponentModel.LicenseUsageMode.Designtime Then Return

        ' The value "english" maps to en; any other value maps to ja-JP.
        Dim culture = CultureInfo.GetCultureInfo(
            If(RalveLin.UserInterface.StringTable.ActiveLanguage = "english", "en", "ja-JP"))
        ' This sets the default for new threads as well as the calling thread.
        CultureInfo.DefaultThreadCurrentUICulture = culture
        CultureInfo.CurrentUICulture = culture
    End Sub
End Class
