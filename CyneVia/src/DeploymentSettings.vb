' Loads deployment options once from deployment.json in the application folder, on the first read
' of Current. It also derives the per-user local and roaming folder paths, whose names switch to
' installer-test variants when TestBuild is set.
Imports System.IO
Imports System.Text.Json

Friend Class DeploymentSettings

    ''' <summary>
    ''' With Lazy's default thread-safety the file is read at most once per process, and a loading
    ''' exception is cached and rethrown on each later access.
    ''' </summary>
    Private Shared ReadOnly currentValue As New Lazy(Of DeploymentSettings)(AddressOf LoadSettings)

    Public Property TestBuild As Boolean

    Public Property UpdateFeed As String = ""

    Public Property UpdatePublicKey As String = ""

    Public Property AutomaticDownload As Boolean = True

    Public Property RegisterShell As Boolean

    Public Shared ReadOnly Property Current As DeploymentSettings
        Get
            Return currentValue.Value
        End Get
    End Property

    Private Shared Function LoadSettings() As DeploymentSettings
        Dim settingsPath = Path.Combine(AppContext.BaseDirectory, "deployment.json")
        ' A missing file yields defaults: TestBuild and RegisterShell false, AutomaticDownload
        ' true, and an empty feed and key.
        If Not File.Exists(settingsPath) Then Return New DeploymentSettings()
        Return JsonSerializer.Deserialize(Of DeploymentSettings)(File.ReadAllText(settingsPath))
    End Function

    Public Shared ReadOnly Property LocalProfile As String
        Get
            ' Reading this property forces settings to load, since the folder name depends on
            ' TestBuild.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                If(Current.TestBuild, "CyneVia-InstallerTest", "CyneVia"))
        End Get
    End Property

    Public Shared ReadOnly Property LicenseProfile As String
        Get
            ' This path uses roaming AppData, unlike LocalProfile, which uses local AppData.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                If(Current.TestBuild, "IxmeLixCAD-InstallerTest", "IxmeLixCAD"))
        End Get
    End Property

End Class
