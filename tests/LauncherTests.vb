' Each test runs the real App.exe from a temporary copy of its output folder, as its working folder,
' with http_proxy pointed at the stand-in update server (stubs/UpdateServer) serving a temporary folder.
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' The test output folder; its files are copied into each app folder, and UpdateServer.exe and
    ''' the updater.exe stub are read from here.
    ''' </summary>
    Friend Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty app and server
    ''' folders.
    ''' </summary>
    Private ReadOnly appDir As String = NewFolder()
    Private ReadOnly serverDir As String = NewFolder()
    Private ReadOnly port As Integer
    Private ReadOnly server As Process

    Public Sub New()
        For Each file As String In Directory.GetFiles(Bin)
            IO.File.Copy(file, Path.Combine(appDir, Path.GetFileName(file)))
        Next
        IO.File.WriteAllText(Path.Combine(serverDir, "www.microsoft.com"), "online")
        ' The package holds the updater stub plus a file in a subfolder, so an install can be seen
        ' by sub/readme.txt appearing.
        MakeZip(Path.Combine(serverDir, "updater.zip"), "updater.exe", "sub/readme.txt")
        ' Binding to port 0 lets the OS pick a free port, which is freed again for the server to
        ' take.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        server = Process.Start("mono", String.Format("""{0}"" {1} ""{2}""", Path.Combine(Bin, "UpdateServer.exe"), port, serverDir))
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do
            Try
                ' Only a SocketException is retried, and only before the deadline; after 30
                ' seconds it propagates and the constructor fails.
                Call New Net.Sockets.TcpClient("127.0.0.1", port).Close()
                Exit Do
            Catch ex As Net.Sockets.SocketException When Date.Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub

    Friend Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Friend Shared Sub MakeZip(zipPath As String, ParamArray names As String())
        Using zip As New ZipOutputStream(IO.File.Create(zipPath))
            For Each name As String In names
                ' The updater.exe entry gets the real stub's bytes so the installed copy can run;
                ' any other entry holds its own name as UTF-8 text.
                Dim data As Byte() = If(name = "updater.exe", IO.File.ReadAllBytes(Path.Combine(Bin, name)), Text.Encoding.UTF8.GetBytes(name))
                zip.PutNextEntry(New ZipEntry(name))
                zip.Write(data, 0, data.Length)
            Next
        End Using
    End Sub

    ' Serves the given version file and starts the launcher in the app folder, pointed at the server.
    Private Function RunApp(version As String) As Process
        ' Served for requests whose host and path come to "tmp"; RunApp("2.0") makes the launcher
        ' see a newer version and "1.0" the current one.
        IO.File.WriteAllText(Path.Combine(serverDir, "tmp"), version)
        Dim info As New ProcessStartInfo("mono", "App.exe") With {.WorkingDirectory = appDir, .UseShellExecute = False}
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port
        Return Process.Start(info)
    End Function

    ' Waits for the launcher to end and for the stub updater to write the arguments it was started with.
    Private Function UpdaterArguments(app As Process) As String
        Assert.True(app.WaitForExit(60000))
        Dim file As String = Path.Combine(appDir, "started.txt")
        Dim deadline As Date = Date.Now.AddSeconds(30)
        ' Waits for non-empty text as well, since the stub may have created the file before
        ' writing to it; past the deadline the read below throws if the file is missing.
        Do Until (IO.File.Exists(file) AndAlso IO.File.ReadAllText(file) <> "") OrElse Date.Now > deadline
            Threading.Thread.Sleep(100)
        Loop
        Return IO.File.ReadAllText(file)
    End Function

    ' Presses Return on the launcher's message box.
    Private Shared Sub CloseMessageBox()
        ' timeout bounds xdotool at 60 seconds, --sync waits for a visible window named exactly
        ' App, and a non-zero exit fails the test.
        Dim xdotool As Process = Process.Start("timeout", "60 xdotool search --sync --onlyvisible --name ^App$ key Return")
        xdotool.WaitForExit()
        Assert.Equal(0, xdotool.ExitCode)
    End Sub

    <Fact>
    Public Sub UpToDateStartsUpdaterWithoutDownloading()
        Dim before As Integer = Directory.GetFileSystemEntries(appDir).Length
        Assert.Equal("0", UpdaterArguments(RunApp("1.0")))
        ' Exactly one new entry, started.txt, shows nothing was downloaded or left behind.
        Assert.Equal(before + 1, Directory.GetFileSystemEntries(appDir).Length)
    End Sub

    <Fact>
    Public Sub OutdatedInstallsPackageThenStartsUpdater()
        Assert.Equal("0", UpdaterArguments(RunApp("2.0")))
        Assert.True(IO.File.Exists(Path.Combine(appDir, "sub", "readme.txt")))
        Assert.False(IO.File.Exists(Path.Combine(appDir, "updater.zip")))
        Assert.False(IO.File.Exists(Path.Combine(appDir, "tmp")))
    End Sub

    <Fact>
    Public Sub FailedDownloadKeepsAndStartsUpdater()
        ' A folder with the package's name stops the download from being written, so the launcher
        ' shows a message box that must be closed.
        Directory.CreateDirectory(Path.Combine(appDir, "updater.zip"))
        Dim app As Process = RunApp("2.0")
        CloseMessageBox()
        Assert.Equal("0", UpdaterArguments(app))
    End Sub

    <Fact>
    Public Sub FirstInstallFetchesUpdater()
        ' Without updater.exe the launcher has to fetch the package even when it is up to date.
        IO.File.Delete(Path.Combine(appDir, "updater.exe"))
        Assert.Equal("0", UpdaterArguments(RunApp("1.0")))
        Assert.True(IO.File.Exists(Path.Combine(appDir, "updater.exe")))
    End Sub

    <Fact>
    Public Sub OfflineWithoutUpdaterShowsMessage()
        IO.File.Delete(Path.Combine(appDir, "updater.exe"))
        IO.File.Delete(Path.Combine(serverDir, "www.microsoft.com"))
        Dim app As Process = RunApp("1.0")
        CloseMessageBox()
        Assert.True(app.WaitForExit(60000))
        Assert.False(IO.File.Exists(Path.Combine(appDir, "updater.exe")))
    End Sub

    <Fact>
    Public Sub OfflineWithUpdaterStartsIt()
        IO.File.Delete(Path.Combine(serverDir, "www.microsoft.com"))
        Assert.Equal("0", UpdaterArguments(RunApp("1.0")))
    End Sub

    <Fact>
    Public Sub FailedCheckStartsUpdater()
        ' An empty version body stands for a check that cannot be read.
        Assert.Equal("0", UpdaterArguments(RunApp("")))
    End Sub
End Class

Public Class UnzipTests
    ''' <summary>
    ''' The "app" subfolder is not created here, so "../outside.txt" would resolve into the new
    ''' temporary folder.
    ''' </summary>
    Private ReadOnly target As String = Path.Combine(LauncherTests.NewFolder(), "app")

    <Fact>
    Public Sub SkipsEntriesOutsideTheFolder()
        Dim zip As String = Path.Combine(LauncherTests.NewFolder(), "p.zip")
        LauncherTests.MakeZip(zip, "../outside.txt", "a.txt", "dir/b.txt")
        Assert.Equal("Unpacked OK...", New Updater.Form1().DosyaUnziple(zip, target))
        Assert.True(IO.File.Exists(Path.Combine(target, "a.txt")))
        Assert.True(IO.File.Exists(Path.Combine(target, "dir", "b.txt")))
        Assert.False(IO.File.Exists(Path.Combine(target, "..", "outside.txt")))
    End Sub

    <Fact>
    Public Sub ReturnsTheErrorOfAMissingZip()
        ' The error comes back as a string naming the path, not as an exception.
        Assert.Contains("missing.zip", New Updater.Form1().DosyaUnziple(Path.Combine(target, "missing.zip"), target))
    End Sub
End Class
