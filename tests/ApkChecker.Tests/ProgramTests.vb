' The program's jobs, run as the README starts them: mono with the exe in MONO_ENV_OPTIONS,
' against the stand-in store server served by php on localhost:80.
Public Class StoreServer
    Implements IDisposable

    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    Private ReadOnly server As Process

    Public Sub New()
        server = Process.Start(New ProcessStartInfo("php", "-S localhost:80 -t " & Path.Combine(RepoRoot, "stubs", "www")) With {.UseShellExecute = False})
        Threading.Thread.Sleep(1000)
    End Sub

    Private Shared Function FindRepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not server.HasExited Then server.Kill()
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of StoreServer)
End Class

<Collection("program")>
Public Class ProgramTests
    Private ReadOnly workDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly storeRoot As String = Path.Combine(workDir, "www")

    Public Sub New(server As StoreServer)
        Directory.CreateDirectory(storeRoot)
    End Sub

    Private Function Apk(ByVal name As String) As String
        Return Path.Combine(StoreServer.RepoRoot, "tests", "data", name)
    End Function

    Private Function Run(ParamArray args As String()) As Tuple(Of Integer, String)
        Dim psi As New ProcessStartInfo("mono", String.Join(" ", args.Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = workDir}
        psi.EnvironmentVariables("MONO_ENV_OPTIONS") = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ApkChecker.exe")
        Using program As Process = Process.Start(psi)
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return Tuple.Create(program.ExitCode, output)
        End Using
    End Function

    ' The user's log, where the program writes each answer of the store server.
    Private Function Log(ByVal userId As String) As String
        Dim logDir As String = Path.Combine(workDir, "C:\Extractor", userId)
        Return String.Concat(Directory.GetFiles(logDir).Select(Function(f) File.ReadAllText(f)))
    End Function

    Private Function Bundle(ByVal userId As String, ByVal packageName As String) As String
        Return Path.Combine(storeRoot, "user", "store", userId, "apps", packageName)
    End Function

    <Fact>
    Public Sub FrontPrintsWaitAndItsWorkerReportsFinished()
        Dim result = Run(Apk("hello.apk"), "41", storeRoot)
        Assert.Equal(0, result.Item1)
        Assert.StartsWith("WAIT", result.Item2)
        Dim deadline As Date = Date.Now.AddSeconds(120)
        Do Until Log("41").Contains(">Server UpdateState(finished): {") OrElse Date.Now > deadline
            Threading.Thread.Sleep(500)
        Loop
        Assert.Contains(""",""state"":""finished""", Log("41"))
    End Sub

    <Fact>
    Public Sub FrontWithOneArgumentFails()
        Dim result = Run(Apk("hello.apk"))
        Assert.Equal(1, result.Item1)
        Assert.Equal("ERR|Missing arguments.", result.Item2.Trim())
    End Sub

    <Fact>
    Public Sub WorkerBuildsTheStoreBundle()
        Dim result = Run(Apk("hello.apk"), "42", storeRoot, "--worker")
        Dim bundleDir As String = Bundle("42", "com.example.hello")
        Assert.Equal(0, result.Item1)
        Assert.Equal("OK|com.example.hello|smali\com/example/hello/MainActivity.smali|1.2.3|Hello App|0 MB|" & Date.Now.ToString("d-M-yyyy") &
                     "|/user/store/42/apps/com.example.hello/ico.png|user/store/42/apps/com.example.hello", result.Item2.Trim())
        Assert.Equal({"com.example.hello.zip", "ico.png"}, Directory.GetFileSystemEntries(bundleDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Using archive As ZipArchive = ZipFile.OpenRead(Path.Combine(bundleDir, "com.example.hello.zip"))
            For Each entry As String In {"AndroidManifest.xml", "apktool.yml", "smali/com/example/hello/MainActivity.smali"}
                Assert.NotNull(archive.GetEntry(entry))
            Next
        End Using
        Using original As ZipArchive = ZipFile.OpenRead(Apk("hello.apk")), icon As New MemoryStream()
            original.GetEntry("res/drawable/icon.png").Open().CopyTo(icon)
            Assert.Equal(icon.ToArray(), File.ReadAllBytes(Path.Combine(bundleDir, "ico.png")))
        End Using
        Assert.Contains(">Server UpdateState(onbuild): {""userid"":42,""appid"":""com.example.hello""", Log("42"))
        Assert.Contains("""state"":""finished"",""appfolder"":""user\/store\/42\/apps\/com.example.hello"",""appico"":""\/user\/store\/42\/apps\/com.example.hello\/ico.png"",""mainactivity"":""smali\\com\/example\/hello\/MainActivity.smali""", Log("42"))
    End Sub

    <Fact>
    Public Sub WorkerGivesTheDefaultIconToAnApkWithout()
        Dim result = Run(Apk("noicon.apk"), "43", storeRoot, "--worker")
        Assert.Equal(0, result.Item1)
        Using icon As New Bitmap(Path.Combine(Bundle("43", "com.example.noicon"), "ico.png"))
            Assert.Equal(48, icon.Width)
        End Using
    End Sub

    <Fact>
    Public Sub WorkerFailsWithoutLauncherActivity()
        Dim result = Run(Apk("nolauncher.apk"), "44", storeRoot, "--worker")
        Assert.Equal(1, result.Item1)
        Assert.Contains(""",""state"":""failed""}", Log("44"))
        Assert.Contains("ERR|Can't find main activity.", Log("44"))
    End Sub
End Class
