Imports System.Net
Imports System.Security.Cryptography
Imports System.Text.Json

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSupport
    Public Function NewDir() As String
        ' Every call makes a new, uniquely named folder under the temp folder; the tests never
        ' delete these folders.
        Dim dir = Path.Combine(Path.GetTempPath(), "reclaim-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Public Function Sha256Hex(data As Byte()) As String
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(data)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Public Function ReadMarker(installDir As String) As JsonElement
        ' Parses install.json from the install folder's root; callers read its version and source
        ' properties.
        Return JsonDocument.Parse(File.ReadAllText(Path.Combine(installDir, "install.json"))).RootElement
    End Function
End Module

''' <summary>
''' Runs window code on one thread for the whole test run, as the program runs on one UI thread:
''' with windows made on several test threads, Mono's Windows Forms hung here.
''' </summary>
Friend Module UiThread
    ''' <summary>
    ''' Queue of pending jobs, drained in order by the one worker thread.
    ''' </summary>
    Private ReadOnly Work As New Concurrent.BlockingCollection(Of Action)

    Sub New()
        ' The module's shared constructor runs once, on first use, and starts the only worker
        ' thread; as a background thread, it does not keep the test process alive.
        Dim worker As New Threading.Thread(
            Sub()
                For Each job In Work.GetConsumingEnumerable()
                    job()
                Next
            End Sub) With {.IsBackground = True}
        ' Windows Forms needs a single-threaded apartment, and the state has to be set before
        ' Start.
        worker.SetApartmentState(Threading.ApartmentState.STA)
        worker.Start()
    End Sub

    Public Sub Run(body As Action)
        Dim failure As Exception = Nothing
        Using done As New Threading.ManualResetEventSlim()
            ' The job catches its own exception, so a failing test neither ends the worker's loop
            ' nor leaves done unset.
            Work.Add(Sub()
                         Try
                             body()
                         Catch ex As Exception
                             failure = ex
                         End Try
                         done.Set()
                     End Sub)
            ' Blocks the calling test until its job has run, so jobs never overlap.
            done.Wait()
        End Using
        ' ExceptionDispatchInfo rethrows on the test's thread and keeps the original stack trace.
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub
End Module

''' <summary>Keeps every progress report; cancels its token source once a file is put in place.</summary>
Friend NotInheritable Class Recorder
    Implements IProgress(Of InstallEngine.ProgressInfo)

    Public ReadOnly Reports As New List(Of InstallEngine.ProgressInfo)
    Public Property CancelOnInstall As Threading.CancellationTokenSource

    Public Sub Report(value As InstallEngine.ProgressInfo) Implements IProgress(Of InstallEngine.ProgressInfo).Report
        ' Reports are locked because they may arrive from threads other than the test's.
        SyncLock Reports
            Reports.Add(value)
        End SyncLock
        ' Without CancelOnInstall, nothing is cancelled, and every later "Installing" report only
        ' cancels the same source again.
        If value.Status.StartsWith("Installing") Then CancelOnInstall?.Cancel()
    End Sub
End Class

''' <summary>An update host on 127.0.0.1 serving the files it is given and noting each path asked.</summary>
Friend NotInheritable Class TestHost
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _files As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' ConcurrentQueue, because Serve adds to it on a pool thread while the test reads it.
    ''' </summary>
    Public ReadOnly Asked As New Concurrent.ConcurrentQueue(Of String)
    Public ReadOnly Url As String

    Public Sub New()
        ' FreePort lets the probe close before the listener binds, so the port is free in that
        ' gap.
        Url = "http://127.0.0.1:" & FreePort()
        _listener.Prefixes.Add(Url & "/")
        _listener.Start()
        ' The serving loop runs on the thread pool and is not awaited; it ends when Dispose closes
        ' the listener.
        Task.Run(AddressOf Serve)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system choose any free loopback port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>Serves each file under /updates/ and a manifest naming it, with its own hash unless one is given.</summary>
    Public Sub Publish(version As String, ParamArray files As (Name As String, Data As Byte(), Sha As String)())
        Dim manifest As New InstallEngine.Manifest With {.Version = version}
        For Each f In files
            ' Only the file name becomes the URL, so data/maps/world.pck is served at
            ' /updates/world.pck, and two entries with the same file name overwrite each other.
            Dim url = Path.GetFileName(f.Name)
            _files("/updates/" & url) = f.Data
            manifest.Files.Add(New InstallEngine.ManifestFile With {
                .Name = f.Name, .Url = url, .Size = f.Data.Length,
                .Sha256 = If(f.Sha, Sha256Hex(f.Data))})
        Next
        ' The manifest is built after all files are added, and each Publish replaces the previous
        ' one.
        _files("/updates/manifest.json") = JsonSerializer.SerializeToUtf8Bytes(manifest)
    End Sub

    Private Async Function Serve() As Task
        While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ' GetContextAsync throws once Dispose has closed the listener, and the catch ends
                ' the loop.
                ctx = Await _listener.GetContextAsync()
            Catch
                Return
            End Try
            Asked.Enqueue(ctx.Request.Url.AbsolutePath)
            Dim body As Byte() = Nothing
            If _files.TryGetValue(ctx.Request.Url.AbsolutePath, body) Then
                ctx.Response.ContentLength64 = body.Length
                ctx.Response.OutputStream.Write(body, 0, body.Length)
            Else
                ' Any path that was not published gets a 404 with an empty body.
                ctx.Response.StatusCode = 404
            End If
            ctx.Response.Close()
        End While
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the listener ends the Serve loop.
        _listener.Close()
    End Sub
End Class
