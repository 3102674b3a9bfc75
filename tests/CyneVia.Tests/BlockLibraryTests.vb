' Checks BundledBlockLibrary.EnsureLibrary against a throwaway application folder. Application
' writes block/a.jdc and a block-manifest.json that records its size and a given SHA-256, and Hash
' gives the true hash of the bytes. A matching hash copies the file into a separate profile folder
' and writes block-seed-state.json. A differing hash throws InvalidDataException and writes
' neither file. The shipped library in the test output folder is also placed, and each copied file
' must yield at least one block definition.
Imports System.Security.Cryptography
Imports System.Text
Imports CyneVia

''' <summary>The bundled block library: files listed in block-manifest.json are copied into the profile only when they match it.</summary>
Public Class BlockLibraryTests

    Private Shared Function Hash(bytes As Byte()) As String
        Using sha = SHA256.Create()
            ' The hash is uppercase hex without dashes, 64 characters for a SHA-256.
            Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "")
        End Using
    End Function

    ''' <summary>An application folder with block/a.jdc and a manifest that gives it the stated hash.</summary>
    Private Shared Function Application(content As Byte(), manifestHash As String) As String
        Dim folder = TestProfile.NewFolder()
        Directory.CreateDirectory(Path.Combine(folder, "block"))
        IO.File.WriteAllBytes(Path.Combine(folder, "block", "a.jdc"), content)
        ' The manifest is built as a string. Bytes always carries the true length, so in the
        ' refusal test only the hash disagrees.
        IO.File.WriteAllText(Path.Combine(folder, "block-manifest.json"),
            "{""Schema"":1,""Files"":[{""RelativePath"":""a.jdc"",""Bytes"":" & content.Length & ",""SHA256"":""" & manifestHash & """}]}")
        Return folder
    End Function

    <Fact>
    Public Sub A_block_that_matches_the_manifest_is_placed_in_the_profile()
        Dim content = Encoding.UTF8.GetBytes("block")
        Dim profile = TestProfile.NewFolder()
        BundledBlockLibrary.EnsureLibrary(Application(content, Hash(content)), profile)
        Assert.Equal(content, IO.File.ReadAllBytes(Path.Combine(profile, "block", "a.jdc")))
        Assert.True(IO.File.Exists(Path.Combine(profile, "block-seed-state.json")))
    End Sub

    <Fact>
    Public Sub A_block_whose_SHA256_differs_from_the_manifest_is_refused()
        Dim content = Encoding.UTF8.GetBytes("block")
        Dim profile = TestProfile.NewFolder()
        ' The manifest names the hash of other bytes, while the file still holds the bytes of
        ' "block".
        Dim app = Application(content, Hash(Encoding.UTF8.GetBytes("other")))
        Assert.Throws(Of InvalidDataException)(Sub() BundledBlockLibrary.EnsureLibrary(app, profile))
        Assert.False(IO.File.Exists(Path.Combine(profile, "block", "a.jdc")))
        Assert.False(IO.File.Exists(Path.Combine(profile, "block-seed-state.json")))
    End Sub

    <Fact>
    Public Sub The_shipped_library_is_placed_in_the_profile_and_each_file_reads_as_a_block()
        Dim profile = TestProfile.NewFolder()
        BundledBlockLibrary.EnsureLibrary(AppContext.BaseDirectory, profile)
        Dim placed = Directory.GetFiles(Path.Combine(profile, "block"), "*.jdc", SearchOption.AllDirectories)
        Assert.NotEmpty(placed)
        For Each placedFile In placed
            Assert.NotEqual(0, RalveLin.Actions.BlockCommandOperations.CreateBlockDefinitionFromFile(RalveLin.Project.CreateSimpleProject(), placedFile).Count)
        Next
    End Sub

End Class
