Imports System.Net.Http
Imports System.Threading

Public Class HostInstallTests
    Private Shared Function Bytes(size As Integer) As Byte()
        Dim data(size - 1) As Byte
        Call New Random(size).NextBytes(data)
        Return data
    End Function

    <Fact>
    Public Async Function InstallsEveryFileTheHostServes() As Task
        Dim game = Bytes(300000), pack = Bytes(700000), world = Bytes(5000)
        Dim dest = NewDir()
        Using host As New TestHost()
            ' Nothing as the third item makes Publish put each file's real SHA-256 in the
            ' manifest, and the nested name checks that subfolders are created under the install
            ' folder.
            host.Publish("1.4.2", ("RECLAIM.exe", game, Nothing), ("RECLAIM.pck", pack, Nothing), ("data/maps/world.pck", world, Nothing))
            Dim progress As New Recorder()
            Dim version = Await InstallEngine.InstallFromHostAsync(host.Url, dest, progress, CancellationToken.None)

            Assert.Equal("1.4.2", version)
            Assert.Equal(game, File.ReadAllBytes(Path.Combine(dest, "RECLAIM.exe")))
            Assert.Equal(pack, File.ReadAllBytes(Path.Combine(dest, "RECLAIM.pck")))
            Assert.Equal(world, File.ReadAllBytes(Path.Combine(dest, "data", "maps", "world.pck")))
            ' After a successful install, the .install_stage staging folder must not be left
            ' behind.
            Assert.False(Directory.Exists(Path.Combine(dest, ".install_stage")))
            Dim marker = ReadMarker(dest)
            Assert.Equal("1.4.2", marker.GetProperty("version").GetString())
            Assert.Equal(host.Url, marker.GetProperty("source").GetString())
            ' RECLAIM.pck is the second of three published files, so its report is expected to
            ' carry index 2 of 3: the index counts from one.
            Assert.Contains(progress.Reports, Function(p) p.Status = "Installing RECLAIM.pck…" AndAlso p.FileIndex = 2 AndAlso p.FileCount = 3)
            ' At least one report must show the whole pack received, with BytesTotal taken from
            ' its size of 700000.
            Assert.Contains(progress.Reports, Function(p) p.BytesTotal = pack.Length AndAlso p.BytesReceived = pack.Length)
        End Using
    End Function

    <Fact>
    Public Async Function SkipsAFileAlreadyInstalledWithTheRightHash() As Task
        Dim game = Bytes(1000), pack = Bytes(2000)
        Dim dest = NewDir()
        ' The pack is written with the very bytes that are published, so its hash matches the
        ' manifest and no download is expected for it.
        File.WriteAllBytes(Path.Combine(dest, "RECLAIM.pck"), pack)
        Using host As New TestHost()
            host.Publish("2", ("RECLAIM.exe", game, Nothing), ("RECLAIM.pck", pack, Nothing))
            Dim progress As New Recorder()
            Await InstallEngine.InstallFromHostAsync(host.Url, dest, progress, CancellationToken.None)

            Assert.Contains(progress.Reports, Function(p) p.Status = "Already installed: RECLAIM.pck")
            ' Asked holds every path the host was sent, so the pack's URL must be absent while the
            ' game's is present.
            Assert.DoesNotContain("/updates/RECLAIM.pck", host.Asked)
            Assert.Contains("/updates/RECLAIM.exe", host.Asked)
        End Using
    End Function

    <Fact>
    Public Async Function RefusesAChecksumMismatchAndPutsNothingInPlace() As Task
        Dim dest = NewDir()
        Using host As New TestHost()
            ' The manifest carries the hash of 999 bytes while 1000 bytes are served, so the check
            ' must fail.
            host.Publish("2", ("RECLAIM.exe", Bytes(1000), Sha256Hex(Bytes(999))))
            Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(
                Function() InstallEngine.InstallFromHostAsync(host.Url, dest, Nothing, CancellationToken.None))
            Assert.Equal("Checksum mismatch on RECLAIM.exe.", ex.Message)
            ' A failed check must leave neither the file nor the install.json marker in the
            ' install folder.
            Assert.False(File.Exists(Path.Combine(dest, "RECLAIM.exe")))
            Assert.False(File.Exists(Path.Combine(dest, "install.json")))
        End Using
    End Function

    <Fact>
    Public Async Function RefusesAnEntryOutsideTheInstallFolder() As Task
        Dim dest = Path.Combine(NewDir(), "RECLAIM")
        Using host As New TestHost()
            ' Publish serves this at /updates/escaped.bin, since the URL keeps only the file name,
            ' while the manifest name still climbs out with "../".
            host.Publish("2", ("../escaped.bin", Bytes(100), Nothing))
            Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(
                Function() InstallEngine.InstallFromHostAsync(host.Url, dest, Nothing, CancellationToken.None))
            Assert.Contains("outside the install folder", ex.Message)
            Assert.False(File.Exists(Path.Combine(dest, "..", "escaped.bin")))
        End Using
    End Function

    <Fact>
    Public Async Function StopsWhenCancelled() As Task
        Dim dest = NewDir()
        Using host As New TestHost(), cts As New CancellationTokenSource()
            host.Publish("2", ("RECLAIM.exe", Bytes(1000), Nothing), ("RECLAIM.pck", Bytes(2000), Nothing))
            ' The first "Installing" report cancels the token, so the first file is expected in
            ' place and the second and the marker are not.
            Dim progress As New Recorder With {.CancelOnInstall = cts}
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(
                Function() InstallEngine.InstallFromHostAsync(host.Url, dest, progress, cts.Token))
            Assert.True(File.Exists(Path.Combine(dest, "RECLAIM.exe")))
            Assert.False(File.Exists(Path.Combine(dest, "RECLAIM.pck")))
            Assert.False(File.Exists(Path.Combine(dest, "install.json")))
        End Using
    End Function

    <Fact>
    Public Async Function FailsWhenTheHostCannotBeReached() As Task
        ' FreePort hands back a port that was just released with nothing listening on it, so the
        ' connection is refused.
        Await Assert.ThrowsAsync(Of HttpRequestException)(
            Function() InstallEngine.InstallFromHostAsync("http://127.0.0.1:" & TestHost.FreePort(), NewDir(), Nothing, CancellationToken.None))
    End Function
End Class
