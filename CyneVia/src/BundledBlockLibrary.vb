' Copies the application's bundled block files into a profile's block folder, guided by a JSON
' manifest of relative paths, sizes and SHA256 digests. It records what it placed in a state file.
' EnsureLibrary takes a per-profile named mutex and runs EnsureLibraryCore, which validates the
' manifest, decides for each file whether to copy it, and then rewrites the state. The per-file
' digests in the state separate seeded files the user left untouched from ones the user edited or
' deleted, and only untouched files are updated. Path checks refuse to read or write through
' reparse points.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading
Imports RalveLin.UserInterface

Friend Module BundledBlockLibrary

    ''' <summary>Manifest記載ブロックだけを冪等にProfileへ配置する。</summary>
    Public Sub EnsureLibrary(ByVal appDirectory As String,
        ByVal profileDirectory As String)
        Dim manifestPath As String =
            Path.Combine(appDirectory, "block-manifest.json")
        If Not File.Exists(manifestPath) Then
            Return
        End If

        Dim fullProfile As String =
            Path.GetFullPath(profileDirectory)
        ' The mutex name uses the SHA256 hex of the upper-cased full path. Processes that reach
        ' the same profile through differently cased or relative paths therefore contend for one
        ' mutex, and the name holds only hex characters.
        Dim profileKey As String =
            BitConverter.ToString(
                SHA256.Create().ComputeHash(
                    System.Text.Encoding.UTF8.GetBytes(
                        fullProfile.ToUpperInvariant()))).Replace("-", "")
        Using mutex As New Mutex(False,
            $"Local\CyneVia.BlockSeed.{profileKey}")
            Dim entered As Boolean
            Try
                ' WaitOne(0) does not block. If another process is already seeding this profile,
                ' this call returns and leaves the work to that process.
                entered = mutex.WaitOne(0)
            Catch ex As AbandonedMutexException
                ' An abandoned mutex still passes ownership to this thread, so seeding continues
                ' and the ReleaseMutex below stays valid.
                entered = True
            End Try
            If Not entered Then
                Return
            End If

            Try
                EnsureLibraryCore(appDirectory, fullProfile, manifestPath)
            Finally
                mutex.ReleaseMutex()
            End Try
        End Using
    End Sub

    Private Sub EnsureLibraryCore(ByVal appDirectory As String,
        ByVal profile As String,
        ByVal manifestPath As String)
        Dim manifestBytes As Byte() =
            File.ReadAllBytes(manifestPath)
        Dim manifestHash As String =
            BitConverter.ToString(SHA256.Create().ComputeHash(manifestBytes)).Replace("-", "")
        Dim statePath As String =
            Path.Combine(profile, "block-seed-state.json")
        CheckDirectories(profile)

        Dim state As New SeedState()
        If File.Exists(statePath) Then
            CheckRegularFile(statePath)
            ' A state file with another schema or no file map stops the run with an error.
            ' Treating it as a first seed would copy again every file the user deleted.
            state = JsonSerializer.Deserialize(Of SeedState)(
                File.ReadAllText(statePath), CType(Nothing, JsonSerializerOptions))
            If state Is Nothing OrElse state.Schema <> 1 OrElse
                state.Files Is Nothing Then
                Throw New InvalidDataException(DialogText.Get("ブロック配置記録を読めません。"))
            End If
            ' 通常起動のdigest一致は、再ハッシュせず即座に終える。
            If String.Equals(state.ManifestSHA256,
                manifestHash, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
            ' Manifest更新時だけ、旧記録を引き継いで再照合する。
            state.Files =
                New Dictionary(Of String, String)(state.Files,
                StringComparer.OrdinalIgnoreCase)
        End If

        Dim manifestData As Manifest =
            JsonSerializer.Deserialize(Of Manifest)(manifestBytes, CType(Nothing, JsonSerializerOptions))
        If manifestData Is Nothing OrElse manifestData.Schema <> 1 OrElse
            manifestData.Files Is Nothing OrElse manifestData.Files.Count = 0 Then
            Throw New InvalidDataException(DialogText.Get("標準ブロック一覧が不正です。"))
        End If
        Dim manifestPaths As New HashSet(Of String)(
            StringComparer.OrdinalIgnoreCase)
        For Each fileEntry As Entry In manifestData.Files
            If fileEntry Is Nothing OrElse
                String.IsNullOrWhiteSpace(fileEntry.RelativePath) Then
                Throw New InvalidDataException(DialogText.Get("ブロックのパスがありません。"))
            End If
            Dim displayPath As String =
                fileEntry.RelativePath.Replace("\", "/")
            ' Each path must stay inside the block folder, with no root, no drive colon and no
            ' empty, '.' or '..' segment, so 'a//b.jdc' or '../x.jdc' fails. Only .jdc files and
            ' README.txt in exact case pass. A duplicate such as a/X.jdc after A\x.jdc fails,
            ' because both normalize to one key.
            If Path.IsPathRooted(displayPath) OrElse
                displayPath.Contains(":"c) OrElse
                displayPath.Split("/"c).Any(Function(part)
                    Return part = ".." OrElse part = "." OrElse part.Length = 0
                End Function) OrElse
                Not (displayPath.EndsWith(".jdc",
                    StringComparison.OrdinalIgnoreCase) OrElse
                displayPath = "README.txt") OrElse
                Not manifestPaths.Add(displayPath) OrElse
                fileEntry.Bytes < 0 OrElse fileEntry.SHA256 Is Nothing OrElse
                Not Text.RegularExpressions.Regex.IsMatch(fileEntry.SHA256,
                    "\A[0-9a-fA-F]{64}\z") Then
                Throw New InvalidDataException(DialogText.Get("標準ブロック一覧の項目が不正です。"))
            End If
            fileEntry.RelativePath = displayPath
        Next

        Directory.CreateDirectory(profile)
        Dim blockDirectory As String =
            Path.Combine(profile, "block")
        CheckDirectories(blockDirectory)
        Directory.CreateDirectory(blockDirectory)
        For Each fileEntry As Entry In manifestData.Files
            Dim source As String =
                Path.Combine(appDirectory, "block", fileEntry.RelativePath)
            Dim target As String =
                Path.Combine(blockDirectory, fileEntry.RelativePath)
            CheckDirectories(Path.GetDirectoryName(target))
            Dim previousHash As String = Nothing
            Dim hasPreviousHash As Boolean =
                state.Files.TryGetValue(
                    fileEntry.RelativePath, previousHash)
            ' With no target and no record, this is a first placement and the file is copied. With
            ' no target but a record, the user removed the file and it stays absent. An existing
            ' target is replaced only if it has a record, the manifest digest changed, and the
            ' disk file still hashes to the recorded digest. For example, with record A, manifest
            ' B and disk A, the file is copied. With disk C or no record, the user's file is kept.
            Dim shouldCopy As Boolean =
                Not File.Exists(target) AndAlso Not hasPreviousHash
            If File.Exists(target) Then
                CheckRegularFile(target)
                shouldCopy = hasPreviousHash AndAlso
                    Not String.Equals(previousHash,
                    fileEntry.SHA256, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(FileHash(target), previousHash,
                    StringComparison.OrdinalIgnoreCase)
            End If
            If shouldCopy Then
                CheckRegularFile(source)
                ' The bundled source must match the manifest's size and digest. On a mismatch the
                ' run aborts before the state is written, so the next start compares again.
                If New FileInfo(source).Length <> fileEntry.Bytes OrElse
                    Not String.Equals(FileHash(source), fileEntry.SHA256,
                    StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException(
                        DialogText.Get("標準ブロックが照合結果と一致しません: ") & fileEntry.RelativePath)
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                ' The source is copied to a unique sibling first, so the target is swapped in
                ' whole and never left half-written.
                Dim temp As String =
                    $"{target}.seed-{Guid.NewGuid():N}"
                Try
                    File.Copy(source, temp, False)
                    ' Replace runs only when overwriting a recorded file. Otherwise Move is used,
                    ' and it throws instead of overwriting if a file appeared at the target
                    ' meanwhile.
                    If hasPreviousHash AndAlso File.Exists(target) Then File.Replace(temp, target, Nothing) Else File.Move(temp, target)
                Finally
                    If File.Exists(temp) Then
                        File.Delete(temp)
                    End If
                End Try
            End If
            ' The new digest is recorded even when nothing was copied. An edited or deleted file
            ' therefore stays as the user left it on later manifest updates.
            state.Files(fileEntry.RelativePath) = fileEntry.SHA256
        Next

        ' This is set only after every entry succeeded. A matching value is what lets the next
        ' start return early.
        state.ManifestSHA256 = manifestHash
        ' The state goes to a unique temp file and is then swapped in, so an interrupted write
        ' never leaves a truncated state that fails to parse.
        Dim stateTemp As String =
            $"{statePath}.{Guid.NewGuid():N}.tmp"
        Try
            File.WriteAllText(stateTemp,
                JsonSerializer.Serialize(state,
                New JsonSerializerOptions() With {.WriteIndented = True}))
            If File.Exists(statePath) Then File.Replace(stateTemp, statePath, Nothing) Else File.Move(stateTemp, statePath)
        Finally
            If File.Exists(stateTemp) Then
                File.Delete(stateTemp)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns upper-case hex without dashes. Callers compare case-insensitively, so lower-case
    ''' manifest digests still match.
    ''' </summary>
    Private Function FileHash(ByVal fileName As String) As String
        Using stream As FileStream = File.OpenRead(fileName)
            Return BitConverter.ToString(SHA256.Create().ComputeHash(stream)).Replace("-", "")
        End Using
    End Function

    Private Sub CheckRegularFile(ByVal fileName As String)
        ' Rejects a directory or a reparse point such as a symbolic link at the exact path.
        If (File.GetAttributes(fileName) And
            (FileAttributes.Directory Or FileAttributes.ReparsePoint)) <> 0 Then
            Throw New IOException(DialogText.Get("リンク先へのブロック配置は行いません: ") & fileName)
        End If
    End Sub

    Private Sub CheckDirectories(ByVal directoryPath As String)
        Dim item As DirectoryInfo = New DirectoryInfo(directoryPath)
        ' Walks from the folder up to the root. Levels that do not exist yet are skipped, because
        ' the code creates them afterwards as plain folders.
        Do While item IsNot Nothing
            If item.Exists AndAlso
                (item.Attributes And FileAttributes.ReparsePoint) <> 0 Then
                Throw New IOException(DialogText.Get("リンク先へのブロック配置は行いません: ") & item.FullName)
            End If
            item = item.Parent
        Loop
    End Sub

    Public Class Entry
        Public Property RelativePath As String
        Public Property Bytes As Long
        Public Property SHA256 As String
    End Class

    Public Class Manifest
        Public Property Schema As Integer = 1
        Public Property Files As List(Of Entry)
    End Class

    ''' <summary>
    ''' ManifestSHA256 serves the fast path. Files maps each normalized relative path to the last
    ''' manifest digest recorded for it.
    ''' </summary>
    Public Class SeedState
        Public Property Schema As Integer = 1
        Public Property ManifestSHA256 As String
        Public Property Files As New Dictionary(Of String, String)(
            StringComparer.OrdinalIgnoreCase)
    End Class

End Module
