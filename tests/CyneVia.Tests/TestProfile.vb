''' <summary>
''' Every test of this assembly runs with its own profile folders (roaming, local and home), so the licence file,
''' ini file and settings of the machine are never read or written.
''' </summary>
Friend Module TestProfile

    Private ReadOnly root As String = CreateRoot()

    Private Function CreateRoot() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "CyneVia.Tests." & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(folder, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(folder, "data"))
        Environment.SetEnvironmentVariable("HOME", Path.Combine(folder, "home"))
        Return folder
    End Function

    ''' <summary>The temporary root of this test run (set up on first use).</summary>
    Public ReadOnly Property Folder As String
        Get
            Return root
        End Get
    End Property

    ''' <summary>A new empty folder under the root.</summary>
    Public Function NewFolder() As String
        Dim result = Path.Combine(root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(result)
        Return result
    End Function

End Module
