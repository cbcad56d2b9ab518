' Runs the built GetLatestToolbar.exe under mono on a scratch desktop (HOME) and working folder,
' where "C:\Program Files..." stands for the nested folders plus a link under the literal name.
Public Class MainTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own scratch root under the temp folder; Dispose deletes it with rm -rf,
    ''' so nothing is left behind between tests.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Desktop As String = Path.Combine(Root, "home", "Desktop")
    Private ReadOnly Work As String = Path.Combine(Root, "work")
    Private ReadOnly SiteFolder As String = Path.Combine(Root, "site")
    ''' <summary>
    ''' These Windows-style paths become nested folders under Work, starting at a folder named "C:",
    ''' and the constructor also adds a link named with backslashes.
    ''' </summary>
    Private ReadOnly InstallFolders As String() = {
        "C:/Program Files/Fennotra/Fennotra Toolbar 3.3", "C:/Program Files (x86)/Fennotra/Fennotra Toolbar 3.3"}
    Private ReadOnly OldFiles As String() = {"Fennotra Toolbar 3.3.lnk", "Fennotra Toolbar 3.3 wd.lnk", "Registrations 2.1.exe"}
    Private ReadOnly ProgramsFolder As String = Path.Combine(Desktop, "Fennotra", "Fennotra Programs d")
    Private ReadOnly Toolbar As String = Path.Combine(Desktop, "Fennotra Toolbar.exe")
    Private Const SiteHost As String = "www.toolbar-downloads.example"
    Private Site As Process

    Public Sub New()
        For Each folder In InstallFolders
            Directory.CreateDirectory(Path.Combine(Work, folder, "bin"))
            File.WriteAllText(Path.Combine(Work, folder, "bin", "toolbar.dll"), "3.3")
            ' The link's name is the whole path with backslashes, so a backslash path used from
            ' the working folder reaches the same nested folder.
            Run("ln", "-s", Path.Combine(Work, folder), Path.Combine(Work, folder.Replace("/", "\")))
        Next
        Directory.CreateDirectory(Path.Combine(ProgramsFolder, "data"))
        For Each name In OldFiles
            File.WriteAllText(Path.Combine(Desktop, name), "3.3")
        Next
        File.WriteAllText(Path.Combine(Desktop, "notes.txt"), "mine")
        ' The placeholder text lets the tests tell a replaced download from the old file.
        File.WriteAllText(Toolbar, "previous download")
        Directory.CreateDirectory(SiteFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Site IsNot Nothing Then Site.Kill()
        Run("rm", "-rf", Root)
    End Sub

    Private Shared Sub Run(ByVal command As String, ParamArray args As String())
        ' Each argument is wrapped in double quotes so that paths with spaces stay one argument.
        Using done = Process.Start(command, String.Join(" ", args.Select(Function(a) """" & a & """")))
            done.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Binding to port 0 makes the system pick a free port, and stopping the listener releases it
    ''' for the caller.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' starts the stand-in with a certificate for the site's host that the scratch user's Mono trusts
    Private Function StartSite() As Integer
        Dim certificate As String = Path.Combine(Root, "site.pem"), key As String = Path.Combine(Root, "site.key")
        Run("openssl", "req", "-x509", "-newkey", "ec", "-pkeyopt", "ec_paramgen_curve:prime256v1", "-nodes", "-days", "1", "-subj", "/CN=" & SiteHost,
            "-addext", "subjectAltName=DNS:" & SiteHost, "-keyout", key, "-out", certificate)
        ' a .pfx in the older ciphers that Mono reads
        Run("openssl", "pkcs12", "-export", "-passout", "pass:", "-keypbe", "PBE-SHA1-3DES", "-certpbe", "PBE-SHA1-3DES",
            "-macalg", "sha1", "-inkey", key, "-in", certificate, "-out", Path.Combine(Root, "site.pfx"))
        ' Setting HOME to the scratch home puts the certificate in the same user store that the
        ' program's Mono reads, since the program runs with that HOME.
        Run("env", "HOME=" & Path.Combine(Root, "home"), "cert-sync", "--quiet", "--user", certificate)

        StartSite = FreePort()
        ' The arguments go in the order DownloadSite's Main reads them: folder, port, then .pfx.
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DownloadSite.exe") & """ """ & SiteFolder & """ " & StartSite & " """ & Path.Combine(Root, "site.pfx") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Site = Process.Start(start)
        ' Waiting for the "Serving" line ensures the listener has started before the program
        ' connects.
        Site.StandardOutput.ReadLine()
    End Function

    ' starts the program with the download site's address sent to the given port on this machine
    Private Sub RunProgram(ByVal port As Integer)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GetLatestToolbar.exe") & """") With {
            .UseShellExecute = False, .WorkingDirectory = Work}
        start.EnvironmentVariables("HOME") = Path.Combine(Root, "home")
        ' This asks Mono to map the program's Windows-style paths onto the scratch folders.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port
        Using program = Process.Start(start)
            ' The program must end within 60 seconds and exit with 0, even when no download
            ' happens.
            Assert.True(program.WaitForExit(60000), "the program did not end")
            Assert.Equal(0, program.ExitCode)
        End Using
    End Sub

    Private Sub AssertOldVersionGone()
        For Each folder In InstallFolders
            Assert.False(Directory.Exists(Path.Combine(Work, folder)), folder)
        Next
        For Each name In OldFiles
            Assert.False(File.Exists(Path.Combine(Desktop, name)), name)
        Next
        Assert.False(Directory.Exists(ProgramsFolder))
        Assert.Equal("mine", File.ReadAllText(Path.Combine(Desktop, "notes.txt")))
    End Sub

    <Fact>
    Public Sub RemovesTheOldVersionAndKeepsTheUsersFiles()
        ' Nothing listens on this free port, so the download cannot succeed, yet the old version
        ' must still be removed.
        RunProgram(FreePort())

        AssertOldVersionGone()
    End Sub

    <Fact>
    Public Sub ReplacesThePreviousDownloadWithTheSitesToolbar()
        ' The 16 random bytes can only match if the file really came from the site.
        Dim newest As Byte() = Guid.NewGuid().ToByteArray()
        File.WriteAllBytes(Path.Combine(SiteFolder, "Fennotra Toolbar.exe"), newest)

        RunProgram(StartSite())

        Assert.Equal(newest, File.ReadAllBytes(Toolbar))
    End Sub

    <Fact>
    Public Sub SiteWithoutTheToolbarLeavesNoDownloadAndStillRemovesTheOldVersion()
        RunProgram(StartSite())

        Assert.False(File.Exists(Toolbar))
        AssertOldVersionGone()
    End Sub

End Class
