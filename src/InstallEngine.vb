Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Installs a game's files into a folder, either by downloading them from an update host listed in
''' a JSON manifest or by copying them from a local folder, then records the install and can add
''' shortcuts. The remote path fetches the manifest and skips files whose existing SHA-256 already
''' matches. Each other file is downloaded through a .partial file into a staging folder,
''' hash-checked, then swapped into place with a backup-and-move step. The local path reads
''' manifest.json or builds one from known file names, verifies hashes and copies directly. Both
''' loaders normalize hashes to lowercase hex so they compare ordinally with Sha256File output, and
''' both installs finish by writing install.json.
''' </summary>
Friend NotInheritable Class InstallEngine
    Public Const DefaultHost As String = "https://updates.example"
    ''' <summary>
    ''' FetchManifestAsync and InstallFromHostAsync append these paths to the host after trimming
    ''' its trailing slashes.
    ''' </summary>
    Public Const DefaultManifestPath As String = "/updates/manifest.json"
    Public Const DefaultFilesBase As String = "/updates/"
    ''' <summary>
    ''' The shortcut target, and the first name probed when LoadLocalManifest builds a manifest
    ''' without manifest.json.
    ''' </summary>
    Public Const GameExeName As String = "RECLAIM.exe"

    ''' <summary>
    ''' Version defaults to "?" and Files to an empty list; every loader rejects a manifest whose
    ''' Files ends up null or empty.
    ''' </summary>
    Public Class Manifest
        <JsonPropertyName("version")>
        Public Property Version As String = "?"
        <JsonPropertyName("files")>
        Public Property Files As New List(Of ManifestFile)
    End Class

    ''' <summary>
    ''' Name is the relative path under the install folder, Url is relative to the files base and
    ''' falls back to Name when blank, and Sha256 is lowercase hex after loading, with empty meaning
    ''' no check. Size is filled for synthetic entries but not read when installing.
    ''' </summary>
    Public Class ManifestFile
        <JsonPropertyName("name")>
        Public Property Name As String = ""
        <JsonPropertyName("sha256")>
        Public Property Sha256 As String = ""
        <JsonPropertyName("size")>
        Public Property Size As Long = 0
        <JsonPropertyName("url")>
        Public Property Url As String = ""
    End Class

    ''' <summary>
    ''' FileIndex is 1-based and FileCount is the full manifest count; BytesTotal is -1 when the
    ''' server sends no Content-Length.
    ''' </summary>
    Public Class ProgressInfo
        Public Property Status As String = ""
        Public Property FileName As String = ""
        Public Property FileIndex As Integer
        Public Property FileCount As Integer
        Public Property Percent As Integer
        Public Property BytesReceived As Long
        Public Property BytesTotal As Long
    End Class

    ''' <summary>
    ''' Returns the manifest version once every entry is installed or skipped; a download, checksum
    ''' or move failure throws before install.json is written, and the staging folder is then left
    ''' in place.
    ''' </summary>
    Public Shared Async Function InstallFromHostAsync(host As String, installDir As String, progress As IProgress(Of ProgressInfo), ct As Threading.CancellationToken) As Task(Of String)
        Dim remoteManifest = Await FetchManifestAsync(host, ct).ConfigureAwait(False)
        Dim filesBase = host.TrimEnd("/"c) & DefaultFilesBase

        Directory.CreateDirectory(installDir)
        ' Staged files sit inside the install folder, beside their final destinations.
        Dim stageDir = Path.Combine(installDir, ".install_stage")
        Directory.CreateDirectory(stageDir)

        Using http As New HttpClient()
            http.Timeout = TimeSpan.FromHours(6)
            Dim fileIndex = 0
            For Each entry In remoteManifest.Files
                ct.ThrowIfCancellationRequested()
                ' Incremented before the blank-name skip, so skipped entries still use up an
                ' index.
                fileIndex += 1
                If String.IsNullOrWhiteSpace(entry.Name) Then Continue For

                Dim finalPath = CombineInside(installDir, entry.Name)
                ' Skips only when the manifest gives a hash and the installed file already matches
                ' it; entries without a hash are downloaded again each run.
                If File.Exists(finalPath) AndAlso Not String.IsNullOrEmpty(entry.Sha256) Then
                    If String.Equals(Sha256File(finalPath), entry.Sha256, StringComparison.Ordinal) Then
                        progress?.Report(New ProgressInfo With {
                            .Status = $"Already installed: {entry.Name}",
                            .FileName = entry.Name, .FileIndex = fileIndex,
                            .FileCount = remoteManifest.Files.Count, .Percent = 100
                        })
                        Continue For
                    End If
                End If

                ' The same name was already checked against installDir; here it is checked again
                ' against the stage folder.
                Dim stagedPath = CombineInside(stageDir, entry.Name)
                Directory.CreateDirectory(Path.GetDirectoryName(stagedPath))
                Dim downloadUrl = filesBase & entry.Url.TrimStart("/"c)
                progress?.Report(New ProgressInfo With {
                    .Status = $"Downloading {entry.Name}…",
                    .FileName = entry.Name, .FileIndex = fileIndex,
                    .FileCount = remoteManifest.Files.Count, .Percent = 0
                })

                ' The callback captures entry and fileIndex; DownloadAsync invokes it only when
                ' the whole-number percent changes.
                Await DownloadAsync(http, downloadUrl, stagedPath,
                    Sub(pct, got, total)
                        progress?.Report(New ProgressInfo With {
                            .Status = $"Downloading {entry.Name}…",
                            .FileName = entry.Name, .FileIndex = fileIndex,
                            .FileCount = remoteManifest.Files.Count, .Percent = pct,
                            .BytesReceived = got, .BytesTotal = total
                        })
                    End Sub,
                    ct).ConfigureAwait(False)

                ' The hash is checked on the staged copy before the installed file is touched, so
                ' a mismatch deletes only the staged file and aborts the whole install.
                If Not String.IsNullOrEmpty(entry.Sha256) AndAlso
                   Not String.Equals(Sha256File(stagedPath), entry.Sha256, StringComparison.Ordinal) Then
                    TryDelete(stagedPath)
                    Throw New InvalidOperationException($"Checksum mismatch on {entry.Name}.")
                End If

                progress?.Report(New ProgressInfo With {
                    .Status = $"Installing {entry.Name}…",
                    .FileName = entry.Name, .FileIndex = fileIndex,
                    .FileCount = remoteManifest.Files.Count, .Percent = 100
                })
                Directory.CreateDirectory(Path.GetDirectoryName(finalPath))
                ' Existing file is moved aside and restored if the move of the new file fails.
                AtomicReplace(stagedPath, finalPath)
            Next
        End Using

        ' Reached only when every entry succeeded; errors while deleting the stage folder are
        ' ignored.
        TryDeleteDir(stageDir)
        WriteInstallMarker(installDir, remoteManifest.Version, host)
        Return remoteManifest.Version
    End Function

    ''' <summary>
    ''' No staging here: each source file is hashed and copied over its destination with overwrite
    ''' on thread-pool threads. A blank name resolves to the source folder itself, fails the
    ''' File.Exists check and throws.
    ''' </summary>
    Public Shared Async Function InstallFromFolderAsync(sourceDir As String, installDir As String, progress As IProgress(Of ProgressInfo), ct As Threading.CancellationToken) As Task(Of String)
        Dim localManifest = LoadLocalManifest(sourceDir)
        Directory.CreateDirectory(installDir)
        Dim fileIndex = 0
        For Each entry In localManifest.Files
            ct.ThrowIfCancellationRequested()
            fileIndex += 1
            Dim src = Path.Combine(sourceDir, entry.Name)
            If Not File.Exists(src) Then Throw New FileNotFoundException($"Missing source file: {src}")
            If Not String.IsNullOrEmpty(entry.Sha256) AndAlso
               Not String.Equals(Await Task.Run(Function() Sha256File(src), ct).ConfigureAwait(False), entry.Sha256, StringComparison.Ordinal) Then
                Throw New InvalidOperationException($"Checksum mismatch on {entry.Name}.")
            End If
            Dim dest = CombineInside(installDir, entry.Name)
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            progress?.Report(New ProgressInfo With {
                .Status = $"Copying {entry.Name}…",
                .FileName = entry.Name, .FileIndex = fileIndex,
                .FileCount = localManifest.Files.Count, .Percent = 0})
            Await Task.Run(Sub() File.Copy(src, dest, True), ct).ConfigureAwait(False)
            progress?.Report(New ProgressInfo With {
                .Status = $"Copied {entry.Name}",
                .FileName = entry.Name, .FileIndex = fileIndex,
                .FileCount = localManifest.Files.Count, .Percent = 100})
        Next
        ' The source is recorded as "local:" followed by the folder path.
        WriteInstallMarker(installDir, localManifest.Version, $"local:{sourceDir}")
        Return localManifest.Version
    End Function

    ''' <summary>
    ''' Without manifest.json, returns version "local" with whichever of four known files exist,
    ''' each hashed and sized; otherwise deserializes case-insensitively and normalizes Url and
    ''' Sha256 as FetchManifestAsync does. Throws if neither route yields any file.
    ''' </summary>
    Public Shared Function LoadLocalManifest(sourceDir As String) As Manifest
        Dim mPath = Path.Combine(sourceDir, "manifest.json")
        If Not File.Exists(mPath) Then
            Dim synth = New Manifest With {.Version = "local"}
            For Each name In {GameExeName, "RECLAIM.pck", "assets.pck", "ReclaimUpdater.exe"}
                Dim p = Path.Combine(sourceDir, name)
                If File.Exists(p) Then
                    synth.Files.Add(New ManifestFile With {
                        .Name = name, .Url = name,
                        .Size = New FileInfo(p).Length,
                        .Sha256 = Sha256File(p)})
                End If
            Next
            If synth.Files.Count = 0 Then Throw New FileNotFoundException($"No RECLAIM install files found in {sourceDir}")
            Return synth
        End If
        Dim json = File.ReadAllText(mPath)
        Dim opts As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Dim loaded = JsonSerializer.Deserialize(Of Manifest)(json, opts)
        If loaded Is Nothing OrElse loaded.Files Is Nothing OrElse loaded.Files.Count = 0 Then
            Throw New InvalidOperationException("Local manifest is empty or invalid.")
        End If
        For Each entry In loaded.Files
            If String.IsNullOrWhiteSpace(entry.Url) Then entry.Url = entry.Name
            ' Trimming and lowercasing lets "AB12 " match Sha256File's "ab12"; a null hash becomes
            ' empty, which disables the check.
            entry.Sha256 = If(entry.Sha256, "").Trim().ToLowerInvariant()
        Next
        Return loaded
    End Function

    ''' <summary>
    ''' Throws when the executable is missing, whereas CreateStartMenuShortcut just returns in that
    ''' case.
    ''' </summary>
    Public Shared Sub CreateDesktopShortcut(installDir As String, Optional linkName As String = "RECLAIM")
        Dim target = Path.Combine(installDir, GameExeName)
        If Not File.Exists(target) Then Throw New FileNotFoundException("Game exe not found for shortcut.", target)
        Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        WriteShortcut(Path.Combine(desktop, linkName & ".lnk"), target, installDir, "RECLAIM — Survive. Build. Rise Again.")
    End Sub

    ''' <summary>
    ''' Creates a Start menu subfolder holding the game link and, only when the updater executable
    ''' exists, an updater link.
    ''' </summary>
    Public Shared Sub CreateStartMenuShortcut(installDir As String, Optional linkName As String = "RECLAIM")
        Dim target = Path.Combine(installDir, GameExeName)
        If Not File.Exists(target) Then Return
        Dim startMenu = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
        Dim menuDir = Path.Combine(startMenu, "RECLAIM")
        Directory.CreateDirectory(menuDir)
        WriteShortcut(Path.Combine(menuDir, linkName & ".lnk"), target, installDir, "RECLAIM — Survive. Build. Rise Again.")
        Dim updater = Path.Combine(installDir, "ReclaimUpdater.exe")
        If File.Exists(updater) Then
            WriteShortcut(Path.Combine(menuDir, "RECLAIM Updater.lnk"), updater, installDir, "Update RECLAIM")
        End If
    End Sub

    Public Shared Function DefaultInstallDir() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Games", "RECLAIM")
    End Function

    ''' <summary>
    ''' Overwrites any earlier record; each value goes through JsonSerializer.Serialize so quotes
    ''' and backslashes are escaped, and the timestamp uses the round-trip "o" format in UTC. The
    ''' doubled braces produce literal braces in the interpolated string.
    ''' </summary>
    Private Shared Sub WriteInstallMarker(installDir As String, version As String, source As String)
        Dim mark = Path.Combine(installDir, "install.json")
        Dim json =
        $"{{
  ""product"": ""RECLAIM"",
  ""version"": {JsonSerializer.Serialize(version)},
  ""source"": {JsonSerializer.Serialize(source)},
  ""installedUtc"": {JsonSerializer.Serialize(DateTime.UtcNow.ToString("o"))}
}}"
        File.WriteAllText(mark, json)
    End Sub

    ''' <summary>
    ''' Moves the current file to dest.old, moves the new file in, then deletes the backup; if the
    ''' second move fails and dest is absent, the backup is moved back before rethrowing. A leftover
    ''' .old is removed first because File.Move throws when its target already exists.
    ''' </summary>
    Private Shared Sub AtomicReplace(source As String, dest As String)
        Dim oldPath = dest & ".old"
        TryDelete(oldPath)
        If File.Exists(dest) Then File.Move(dest, oldPath)
        Try
            File.Move(source, dest)
            TryDelete(oldPath)
        Catch
            If File.Exists(oldPath) AndAlso Not File.Exists(dest) Then File.Move(oldPath, dest)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' BitConverter yields "AB-01" for bytes 0xAB, 0x01; removing dashes and lowercasing gives
    ''' "ab01", so a full hash is 64 lowercase hex characters.
    ''' </summary>
    Public Shared Function Sha256File(filePath As String) As String
        Using fs = File.OpenRead(filePath), sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(fs)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Resolves name against the full base path and requires the result to start with base plus a
    ''' separator, ignoring case. With base C:\G, the name "..\Gx\a" resolves to C:\Gx\a and is
    ''' rejected, since "C:\G\" is not its prefix though "C:\G" would be. A name resolving to the
    ''' base itself, or an absolute path elsewhere, is also rejected.
    ''' </summary>
    Private Shared Function CombineInside(baseDir As String, name As String) As String
        Dim root = Path.GetFullPath(If(String.IsNullOrEmpty(baseDir), ".", baseDir))
        Dim full = Path.GetFullPath(Path.Combine(root, name))
        Dim rootWithSep = If(root.EndsWith(Path.DirectorySeparatorChar), root, root & Path.DirectorySeparatorChar)
        If Not full.StartsWith(rootWithSep, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException($"Manifest entry points outside the install folder: {name}")
        End If
        Return full
    End Function

    ''' <summary>
    ''' All exceptions are swallowed, so callers cannot tell whether the file is gone.
    ''' </summary>
    Private Shared Sub TryDelete(filePath As String)
        Try : If File.Exists(filePath) Then File.Delete(filePath)
        Catch : End Try
    End Sub

    Private Shared Sub TryDeleteDir(dirPath As String)
        Try : If Directory.Exists(dirPath) Then Directory.Delete(dirPath, True)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Each value goes into a single-quoted PowerShell literal via EscapePs, and the whole script
    ''' becomes one argument via QuoteArg. A run longer than 15 seconds or a nonzero exit code is
    ''' reported as an exception.
    ''' </summary>
    Private Shared Sub WriteShortcut(lnkPath As String, target As String, workDir As String, description As String)
        Dim script =
        "$ws = New-Object -ComObject WScript.Shell; " &
        $"$s = $ws.CreateShortcut('{EscapePs(lnkPath)}'); " &
        $"$s.TargetPath = '{EscapePs(target)}'; " &
        $"$s.WorkingDirectory = '{EscapePs(workDir)}'; " &
        $"$s.Description = '{EscapePs(description)}'; " &
        "$s.Save()"
        Dim psi = New ProcessStartInfo With {
            .FileName = "powershell.exe",
            .Arguments = "-NoProfile -ExecutionPolicy Bypass -Command " & QuoteArg(script),
            .UseShellExecute = False, .CreateNoWindow = True}
        Using p = Process.Start(psi)
            If p Is Nothing Then Throw New InvalidOperationException("Could not start PowerShell for shortcut.")
            If Not p.WaitForExit(15000) Then Throw New TimeoutException("Shortcut creation timed out.")
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("Shortcut creation failed (exit " & p.ExitCode & ").")
        End Using
    End Sub

    ''' <summary>
    ''' In PowerShell single-quoted strings a quote is written twice, so it's becomes it''s.
    ''' </summary>
    Private Shared Function EscapePs(s As String) As String
        Return s.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Backslash-escapes inner double quotes for Windows command-line parsing, so a"b becomes
    ''' "a\"b".
    ''' </summary>
    Private Shared Function QuoteArg(s As String) As String
        Return """" & s.Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' Streams the body into destPath.partial with 256 KiB buffers and renames it to destPath only
    ''' after the stream ends, so destPath never holds a partly written file. Both files are deleted
    ''' first so a stale copy cannot block the final rename.
    ''' </summary>
    Private Shared Async Function DownloadAsync(http As HttpClient, url As String, destPath As String,
        onProgress As Action(Of Integer, Long, Long), ct As Threading.CancellationToken) As Task
        Dim [partial] = destPath & ".partial"
        TryDelete([partial])
        TryDelete(destPath)
        Using resp = Await http.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
            resp.EnsureSuccessStatusCode()
            ' -1 marks an unknown length; percent then stays 0, so the callback fires once, on the
            ' first chunk.
            Dim total = If(resp.Content.Headers.ContentLength, -1L)
            Using src = Await resp.Content.ReadAsStreamAsync().ConfigureAwait(False),
                  dst As New FileStream([partial], FileMode.Create, FileAccess.Write, FileShare.None, 256 * 1024, True)
                Dim buf(262143) As Byte
                Dim got As Long = 0
                Dim lastPct = -1
                Do
                    Dim n = Await src.ReadAsync(buf, 0, buf.Length, ct).ConfigureAwait(False)
                    If n <= 0 Then Exit Do
                    Await dst.WriteAsync(buf, 0, n, ct).ConfigureAwait(False)
                    got += n
                    ' Integer division: 262144 bytes received of 1000000 gives 26214400 \ 1000000
                    ' = 26.
                    Dim pct = If(total > 0, CInt(got * 100 \ total), 0)
                    If pct <> lastPct Then
                        lastPct = pct
                        onProgress?.Invoke(pct, got, total)
                    End If
                Loop
            End Using
        End Using
        ' Runs after both streams are disposed, so the file handle is closed before the rename.
        File.Move([partial], destPath)
    End Function

    Public Shared Async Function FetchManifestAsync(host As String, ct As Threading.CancellationToken) As Task(Of Manifest)
        ' The t parameter with the current Unix milliseconds makes each request URL distinct, and
        ' the no-cache header below asks caches to revalidate.
        Dim url = $"{host.TrimEnd("/"c)}{DefaultManifestPath}?t={DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()}"
        Using http As New HttpClient()
            http.Timeout = TimeSpan.FromMinutes(5)
            http.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue With {.NoCache = True}
            Dim json As String
            Using resp = Await http.GetAsync(url, ct).ConfigureAwait(False)
                resp.EnsureSuccessStatusCode()
                json = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
            End Using
            Dim opts As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
            Dim fetched = JsonSerializer.Deserialize(Of Manifest)(json, opts)
            If fetched Is Nothing OrElse fetched.Files Is Nothing OrElse fetched.Files.Count = 0 Then
                Throw New InvalidOperationException("Manifest is empty or invalid.")
            End If
            ' A blank version becomes "?" so the return value and install record never hold an
            ' empty version.
            If String.IsNullOrWhiteSpace(fetched.Version) Then fetched.Version = "?"
            For Each entry In fetched.Files
                ' Entries without a Url are downloaded from their Name under the files base.
                If String.IsNullOrWhiteSpace(entry.Url) Then entry.Url = entry.Name
                entry.Sha256 = If(entry.Sha256, "").Trim().ToLowerInvariant()
            Next
            Return fetched
        End Using
    End Function
End Class
