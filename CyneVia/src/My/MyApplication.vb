' At startup, passes command-line arguments to fmMain, then registers its settings-file-name
' handler.
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My

    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
            ' Unlike e.CommandLine, this array starts with the executable path.
            Global.CyneVia.fmMain.ConfigureStartupProcess(Environment.GetCommandLineArgs())
            Global.CyneVia.fmMain.RegisterGlobalSettingsFileNameHandler()
        End Sub

    End Class

End Namespace
