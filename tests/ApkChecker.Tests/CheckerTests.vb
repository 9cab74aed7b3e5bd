Public Class ApkValidatorTests
    <Fact>
    Public Sub RejectsWhatIsNoApkAndTakesAnApk()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim notZip As String = Path.Combine(dir, "text.apk")
        File.WriteAllText(notZip, "not a zip")
        Dim noManifest As String = Path.Combine(dir, "empty.apk")
        Using archive As ZipArchive = ZipFile.Open(noManifest, ZipArchiveMode.Create)
            archive.CreateEntry("classes.dex")
        End Using

        Assert.Equal("APK file not found.", ApkValidator.ValidateApk(Path.Combine(dir, "missing.apk")).Message)
        Assert.Equal("File is not a valid APK (ZIP) archive.", ApkValidator.ValidateApk(notZip).Message)
        Assert.Equal("AndroidManifest.xml not found in APK.", ApkValidator.ValidateApk(noManifest).Message)
        Assert.False(ApkValidator.ValidateApk(noManifest).IsValid)
        Assert.True(ApkValidator.ValidateApk(Path.Combine(StoreServer.RepoRoot, "tests", "data", "hello.apk")).IsValid)
    End Sub
End Class

Public Class ManifestReaderTests
    Private Function Parse(ByVal application As String) As String
        Dim manifest As String = Path.GetTempFileName()
        File.WriteAllText(manifest, "<manifest xmlns:android=""http://schemas.android.com/apk/res/android"" package=""com.example.app""><application>" &
                                    application & "</application></manifest>")
        Return ManifestReader.Parse(manifest).MainActivity
    End Function

    Private Const Launcher As String = "<intent-filter><action android:name=""android.intent.action.MAIN""/><category android:name=""android.intent.category.LAUNCHER""/></intent-filter>"

    <Fact>
    Public Sub FindsTheLauncherActivity()
        Assert.Equal(".MainActivity", Parse("<activity android:name="".Settings""><intent-filter><action android:name=""android.intent.action.MAIN""/></intent-filter></activity>" &
                                            "<service android:name="".Sync""/><activity android:name="".MainActivity"">" & Launcher & "</activity>"))
        Assert.Equal("com.example.app.Home", Parse("<activity android:name=""com.example.app.Home""/>" &
                                                   "<activity-alias android:name="".Alias"" android:targetActivity=""com.example.app.Home"">" & Launcher & "</activity-alias>"))
        Assert.Null(Parse("<activity android:name="".MainActivity""/>"))
    End Sub
End Class

Public Class CommandWithOutputTests
    <Fact>
    Public Sub ReadsAToolThatWritesMuchToStandardError()
        Dim command = Task.Run(Function() Module1.CommandWithOutput("sh", "-c ""head -c 200000 /dev/zero | tr '\0' x >&2; echo done""", 10000))
        Assert.True(command.Wait(30000))
        Assert.Equal("done" & vbLf & New String("x"c, 200000), command.Result)
    End Sub
End Class
