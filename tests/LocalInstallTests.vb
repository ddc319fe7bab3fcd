Imports System.Text
Imports System.Threading

Public Class LocalInstallTests
    <Fact>
    Public Async Function CopiesTheFilesItsManifestNames() As Task
        ' The install folder does not exist yet, so the install has to create it.
        Dim src = NewDir(), dest = Path.Combine(NewDir(), "RECLAIM")
        File.WriteAllText(Path.Combine(src, "RECLAIM.exe"), "game")
        File.WriteAllText(Path.Combine(src, "RECLAIM.pck"), "pack")
        File.WriteAllText(Path.Combine(src, "notes.txt"), "not listed")
        Directory.CreateDirectory(Path.Combine(src, "data"))
        File.WriteAllText(Path.Combine(src, "data", "world.pck"), "world")
        ' The entries carry names only, with no hash or size, and one name uses a forward slash to
        ' reach a subfolder.
        File.WriteAllText(Path.Combine(src, "manifest.json"),
            "{""version"": ""3.1"", ""files"": [{""name"": ""RECLAIM.exe""}, {""name"": ""RECLAIM.pck""}, {""name"": ""data/world.pck""}]}")

        Dim version = Await InstallEngine.InstallFromFolderAsync(src, dest, New Recorder(), CancellationToken.None)

        Assert.Equal("3.1", version)
        Assert.Equal("game", File.ReadAllText(Path.Combine(dest, "RECLAIM.exe")))
        Assert.Equal("pack", File.ReadAllText(Path.Combine(dest, "RECLAIM.pck")))
        Assert.Equal("world", File.ReadAllText(Path.Combine(dest, "data", "world.pck")))
        Assert.False(File.Exists(Path.Combine(dest, "notes.txt")))
        Dim marker = ReadMarker(dest)
        Assert.Equal("3.1", marker.GetProperty("version").GetString())
        ' For a folder install, the marker's source is "local:" followed by the source folder
        ' path.
        Assert.Equal("local:" & src, marker.GetProperty("source").GetString())
    End Function

    <Fact>
    Public Sub WithoutAManifestTakesTheKnownFilesFound()
        Dim src = NewDir()
        ' UTF8Encoding(False) writes no byte-order mark, so the file holds exactly the three bytes
        ' of "abc", which the hash and the size of 3 depend on.
        File.WriteAllText(Path.Combine(src, "RECLAIM.exe"), "abc", New UTF8Encoding(False))
        File.WriteAllText(Path.Combine(src, "assets.pck"), "assets")
        ' other.pck is also a .pck file, yet it is expected to be left out: only RECLAIM.exe and
        ' assets.pck are taken, in that order.
        File.WriteAllText(Path.Combine(src, "other.pck"), "other")

        Dim manifest = InstallEngine.LoadLocalManifest(src)

        ' Without a manifest, the version is expected to be "local".
        Assert.Equal("local", manifest.Version)
        Assert.Equal({"RECLAIM.exe", "assets.pck"}, manifest.Files.Select(Function(f) f.Name))
        ' The SHA-256 of "abc", in lower-case hex.
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", manifest.Files(0).Sha256)
        Assert.Equal(3, manifest.Files(0).Size)
    End Sub

    <Fact>
    Public Sub RefusesAFolderWithNoneOfTheFiles()
        Dim src = NewDir()
        File.WriteAllText(Path.Combine(src, "readme.txt"), "nothing to install")
        ' A folder holding none of the expected files must raise FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Function() InstallEngine.LoadLocalManifest(src))
    End Sub

    <Fact>
    Public Async Function FailsOnAManifestEntryWhoseFileIsMissing() As Task
        Dim src = NewDir(), dest = NewDir()
        ' The manifest names RECLAIM.pck, but the source folder does not hold it.
        File.WriteAllText(Path.Combine(src, "manifest.json"), "{""version"": ""1"", ""files"": [{""name"": ""RECLAIM.pck""}]}")
        Dim ex = Await Assert.ThrowsAsync(Of FileNotFoundException)(
            Function() InstallEngine.InstallFromFolderAsync(src, dest, Nothing, CancellationToken.None))
        Assert.StartsWith("Missing source file:", ex.Message)
    End Function

    <Fact>
    Public Async Function RefusesAnEntryOutsideTheInstallFolder() As Task
        Dim src = NewDir(), dest = Path.Combine(NewDir(), "RECLAIM")
        ' The escaping file really exists beside the source folder, so a refusal must come from
        ' the path check and not from a missing file.
        File.WriteAllText(Path.Combine(src, "..", "escaped-" & Path.GetFileName(src)), "x")
        File.WriteAllText(Path.Combine(src, "manifest.json"),
            $"{{""version"": ""1"", ""files"": [{{""name"": ""../escaped-{Path.GetFileName(src)}""}}]}}")
        Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() InstallEngine.InstallFromFolderAsync(src, dest, Nothing, CancellationToken.None))
        Assert.Contains("outside the install folder", ex.Message)
        ' dest/.. is a fresh folder of its own, so any file found there could only have been
        ' copied out of the install folder.
        Assert.False(File.Exists(Path.Combine(dest, "..", "escaped-" & Path.GetFileName(src))))
    End Function
End Class
