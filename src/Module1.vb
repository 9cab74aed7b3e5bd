Imports System.IO
Imports System.Drawing
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Text

Module Module1
    ''' <summary>
    ''' Package name parsed from the aapt output, kept at module level so the outer catch in Main
    ''' can still send a "failed" state naming the package.
    ''' </summary>
    Dim currentpackagename As String = Nothing
    ''' <summary>
    ''' Set only after the user id passes its checks; the outer catch in Main sends a "failed" state
    ''' only when this is non-Nothing.
    ''' </summary>
    Dim currentuserid As String = Nothing
    ''' <summary>
    ''' Folder holding the input APK; at process exit it is handed to the delayed delete, but only
    ''' when needclean is True.
    ''' </summary>
    Dim currentapkDir As String = Nothing
    Private ReadOnly PngDensities As String() = {"mdpi", "hdpi", "xhdpi", "xxhdpi", "xxxhdpi"}
    ''' <summary>
    ''' Set True on every early error exit and at the start of worker mode, so the upload folder is
    ''' removed then; the launcher's success path leaves it False so the spawned worker can still
    ''' read the APK.
    ''' </summary>
    Private needclean As Boolean = False
    ''' <summary>
    ''' Endpoint that UpdateState posts its JSON state reports to.
    ''' </summary>
    Dim ServerApi_StoreState As String = "http://localhost/pelnobex/private/storeapp_state.php"
    ''' <summary>
    ''' Appends one timestamped line to a per-user, per-day text file under a fixed base folder,
    ''' creating the folder on demand; every exception is swallowed, so logging can never abort the
    ''' caller.
    ''' </summary>
    Private Sub WriteLog(ByVal userId As String, ByVal message As String)
        Try
            Dim baseLogPath As String = "C:\Extractor"
            ' The user id becomes a path segment; with an empty id, Path.Combine returns the base
            ' folder itself, so the entry lands directly under it.
            Dim userLogPath As String = Path.Combine(baseLogPath, userId)

            If Not Directory.Exists(userLogPath) Then
                Directory.CreateDirectory(userLogPath)
            End If

            ' ملف لكل يوم
            Dim logFile As String = Path.Combine(userLogPath, DateTime.Now.ToString("yyyy-MM-dd") & ".txt")

            ' Produces lines such as "[14:05:09] Running aapt..." using 24-hour time.
            Dim logLine As String = String.Format("[{0:HH:mm:ss}] {1}", DateTime.Now, message)

            ' قفل بسيط
            SyncLock GetType(Module1)
                ' The SyncLock on the module type serializes appends within one process only; the
                ' launcher and the worker are separate processes and are not covered by it.
                File.AppendAllText(logFile, logLine & Environment.NewLine)
            End SyncLock

        Catch
            ' لا نكرر الخطأ إذا السجل فشل
        End Try
    End Sub
    ''' <summary>
    ''' Runs from the exit and unhandled-exception handlers; does nothing unless needclean is set
    ''' and the APK folder is known, and hands the folder to a delayed external delete instead of
    ''' removing it here.
    ''' </summary>
    Private Sub SafeCleanup()
        Try
            If Not needclean Then
                Return
            End If
            If String.IsNullOrWhiteSpace(currentapkDir) Then
                Return
            End If
            ScheduleSafeDelete(currentapkDir)
        Catch
            ' لا نعمل crash أثناء الإغلاق
        End Try
    End Sub
    Public Sub OnProcessExit(sender As Object, e As EventArgs)
        SafeCleanup()
    End Sub

    Public Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        SafeCleanup()
    End Sub
    <STAThread()>
    Sub Main(args As String())
        Try
            ' Runs before anything else so aapt, 7z and apktool exist beside the executable; if it
            ' throws, the outer catch prints ERR with no state report, because currentuserid is
            ' still Nothing.
            EnsureBinaries()
            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf OnProcessExit
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException

            ' The flag may appear at any position; the launcher passes it as the fourth argument.
            Dim isWorker As Boolean = args IsNot Nothing _
                              AndAlso args.Any(Function(a) a.Equals("--worker", StringComparison.OrdinalIgnoreCase))

            If args Is Nothing OrElse args.Length < 2 Then
                Console.WriteLine("ERR|Missing arguments.")
                Environment.ExitCode = 1
                needclean = True
                Return
            End If
            Dim rawApkPath As String = args(0)
            Try
                ' Computed before any validation so cleanup targets the upload folder even when
                ' later checks fail; a path that cannot be resolved leaves it Nothing, and cleanup
                ' then skips.
                currentapkDir = Path.GetDirectoryName(Path.GetFullPath(rawApkPath))
            Catch
                currentapkDir = Nothing
            End Try

            Dim userId As String = args(1).Trim()
            WriteLog(userId, "=== START PROCESS ===")
            WriteLog(userId, "APK: " & rawApkPath)
            Dim storeRoot As String = ""
            ' When absent, storeRoot stays empty and the worker builds "user\store" relative to
            ' the current directory.
            If (args.Length >= 3) Then
                storeRoot = args(2)
            End If


            If String.IsNullOrWhiteSpace(rawApkPath) Then
                needclean = True
                WriteLog(userId, "ERR|APK path is empty.")
                Console.WriteLine("ERR|APK path is empty.")
                Environment.ExitCode = 1
                Return
            End If
            If String.IsNullOrWhiteSpace(userId) Then
                needclean = True
                WriteLog(userId, "ERR|User ID is empty.")
                Console.WriteLine("ERR|User ID is empty.")
                Environment.ExitCode = 1
                Return
            End If

            ' Assigned only here, after both emptiness checks, so the outer catch never reports
            ' state for a request with an empty user id.
            currentuserid = userId
            ' Relative APK paths are resolved against the executable's folder, not the current
            ' working directory.
            If Not Path.IsPathRooted(rawApkPath) Then
                rawApkPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, rawApkPath)
            End If
            rawApkPath = Path.GetFullPath(rawApkPath)

            ' The validator's message is passed through unchanged after the "ERR|" prefix.
            Dim validation = ApkValidator.ValidateApk(rawApkPath)
            If Not validation.IsValid Then
                needclean = True
                WriteLog(userId, "APK validation FAILED: " & validation.Message)
                Console.WriteLine("ERR|" & validation.Message)
                Environment.ExitCode = 1
                Return
            End If

            Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
            Dim aaptPath = Path.Combine(baseDir, "aapt.exe")
            Dim sevenZipPath = Path.Combine(baseDir, "7z.exe")

            If Not File.Exists(aaptPath) Then
                needclean = True
                WriteLog(userId, "ERR|aapt.exe not found.")
                Console.WriteLine("ERR|aapt.exe not found.")
                Environment.ExitCode = 1
                Return
            End If
            If Not File.Exists(sevenZipPath) Then
                needclean = True
                WriteLog(userId, "ERR|7z.exe not found.")
                Console.WriteLine("ERR|7z.exe not found.")
                Environment.ExitCode = 1
                Return
            End If

            Dim fi = New FileInfo(rawApkPath)
            ' Size and date are computed in both phases, but only the worker's values reach the
            ' server and the OK line; the date format is day-month-year without zero padding.
            Dim strSize = FormatSize(fi.Length)
            Dim strDate = DateTime.Now().ToString("d-M-yyyy")

            ' Badging output is stdout followed by stderr, with a 15 second wait; an empty result
            ' means aapt could not run or printed nothing.
            Dim aaptOutput = CommandWithOutput(aaptPath, "dump badging " & QuoteArg(rawApkPath), 15000)
            If String.IsNullOrWhiteSpace(aaptOutput) Then
                needclean = True
                WriteLog(userId, "ERR|Failed to read APK badging info.")
                Console.WriteLine("ERR|Failed to read APK badging info.")
                Environment.ExitCode = 1
                Return
            End If
            ' The lookbehind and lookahead leave only the quoted text, and the lazy match stops at
            ' the first closing quote: "package: name='com.example.app' versionCode=..." gives
            ' "com.example.app".
            Dim packageName = RegexMatch("(?<=package: name=\')(.*?)(?=\')", aaptOutput)
            currentpackagename = packageName
            Dim appVer = RegexMatch("(?<=versionName=\')(.*?)(?=\')", aaptOutput)
            ' The log lines below record the raw label before the "-en" fallback and the "Unknown"
            ' default are applied.
            Dim appName = RegexMatch("(?<=application-label:\')(.*?)(?=\')", aaptOutput)
            WriteLog(userId, "Running aapt...")
            WriteLog(userId, "Package: " & packageName)
            WriteLog(userId, "Version: " & appVer)
            WriteLog(userId, "AppName: " & appName)
            If String.IsNullOrWhiteSpace(appName) Then
                appName = RegexMatch("(?<=application-label-en:\')(.*?)(?=\')", aaptOutput)
            End If
            If String.IsNullOrWhiteSpace(appName) Then
                appName = "Unknown"
            End If
            ' The package name is required because it names both the bundle folder and the zip.
            If String.IsNullOrWhiteSpace(packageName) Then
                needclean = True
                WriteLog(userId, "ERR|Package name not found.")
                Console.WriteLine("ERR|Package name not found.")
                Environment.ExitCode = 1
                Return
            End If

            ' Launcher branch: the worker is started through the shell with a hidden window and
            ' not waited on, so the caller gets WAIT at once while the build continues in the
            ' background.
            If Not isWorker Then
                WriteLog(userId, "Starting background worker...")
                Dim exePath As String = Process.GetCurrentProcess().MainModule.FileName

                ' storeRoot is quoted even when empty, so the worker receives an empty third
                ' argument and "--worker" stays fourth.
                Dim workerArgs As String =
                                         QuoteArg(rawApkPath) & " " &
                                         QuoteArg(userId) & " " &
                                         QuoteArg(storeRoot) & " --worker"
                Dim psi As New ProcessStartInfo() With {
                                                        .FileName = exePath,
                                                        .Arguments = workerArgs,
                                                        .UseShellExecute = True,
                                                        .CreateNoWindow = True,
                                                        .WindowStyle = ProcessWindowStyle.Hidden
                                        }

                Process.Start(psi)
                WriteLog(userId, "Worker started, returning WAIT to PHP")
                Console.WriteLine("WAIT")
                ' Flushed so the caller reads WAIT before this process exits.
                Console.Out.Flush()
                Return
            End If

            WriteLog(userId, "Running in WORKER mode")
            ' =========================
            ' WORKER ONLY
            ' =========================
            needclean = True
            WriteLog(userId, "Update Server state")
            ' Empty folder and icon values are dropped by UpdateState, so this "onbuild" report
            ' omits those keys.
            UpdateState("onbuild", userId, packageName, "", "", appName, appVer, Nothing, strSize, strDate)

            storeRoot = Path.Combine(storeRoot, "user", "store")
            WriteLog(userId, "storeRoot: " & storeRoot)
            Dim appsDir = Path.Combine(storeRoot, userId, "apps")
            Dim bundleDir = Path.Combine(appsDir, packageName)
            ' Containment check: the bundle's parent must be exactly the apps folder. A package
            ' name with a separator or "..", such as "a\b", gives the parent apps\a and is
            ' rejected before any folder is created.
            Dim appsDirFull As String = Path.GetFullPath(appsDir).TrimEnd(Path.DirectorySeparatorChar)
            Dim bundleParent As String = Path.GetDirectoryName(Path.GetFullPath(bundleDir))
            If Not String.Equals(bundleParent, appsDirFull, StringComparison.OrdinalIgnoreCase) Then
                UpdateState("failed", userId, packageName, Nothing, Nothing, Nothing, Nothing, Nothing)
                WriteLog(userId, "ERR|Invalid package name.")
                Console.WriteLine("ERR|Invalid package name.")
                Environment.ExitCode = 1
                Return
            End If
            WriteLog(userId, "BundleDir: " & bundleDir)
            Directory.CreateDirectory(bundleDir)
            WriteLog(userId, "Extracting icon...")
            Dim iconPath = ExtractIconToBundle(sevenZipPath, rawApkPath, aaptOutput, packageName, bundleDir)
            WriteLog(userId, "IconPath: " & iconPath)
            Dim zipPath As String = ""
            Dim decompiledDir As String = ""
            Dim main_activityPath As String = ""
            Try
                WriteLog(userId, "Decompiling APK...")
                Dim result = DecompileAndZip(rawApkPath, packageName, bundleDir, baseDir)
                zipPath = result.Item1
                decompiledDir = result.Item2
                WriteLog(userId, "DecompiledDir: " & decompiledDir)
            Catch ex As Exception
                UpdateState("failed", userId, packageName, Nothing, Nothing, Nothing, Nothing, Nothing)
                WriteLog(userId, $"ERR|Create store bundle: {ex.Message}.")
                Console.WriteLine($"ERR|Create store bundle.")
                Environment.ExitCode = 1
                Return
            End Try
            Try

                Dim manifestPath As String = Path.Combine(decompiledDir, "AndroidManifest.xml")
                WriteLog(userId, "Finding MainActivity...")
                Dim manifest As ManifestInfo = ManifestReader.Parse(manifestPath)
                main_activityPath = FindMainActivity(decompiledDir, packageName, manifest.MainActivity)
                If main_activityPath = Nothing Then
                    UpdateState("failed", userId, packageName, Nothing, Nothing, Nothing, Nothing, Nothing)
                    WriteLog(userId, $"ERR|Can't find main activity.")
                    Environment.ExitCode = 1
                    Return
                End If
                WriteLog(userId, "MainActivity: " & manifest.MainActivity)
                WriteLog(userId, "Resolved Path: " & main_activityPath)
            Catch ex As Exception
                UpdateState("failed", userId, packageName, Nothing, Nothing, Nothing, Nothing, Nothing)
                WriteLog(userId, $"ERR|{ex.Message}.")
                Console.WriteLine($"ERR|find main activity.")
                Environment.ExitCode = 1
                Return
            End Try
            Try
                If Directory.Exists(decompiledDir) Then
                    WriteLog(userId, "Cleaning temp directory...")
                    Directory.Delete(decompiledDir, True)
                End If
            Catch ex As Exception
                WriteLog(userId, $"ERR|Cleaning temp Error:{ex.Message}.")
            End Try

            Dim topDir = Directory.GetParent(storeRoot)
            If topDir Is Nothing Then Throw New Exception("Invalid storeRoot (level 1)")

            Dim rootDir = Directory.GetParent(topDir.FullName)
            If rootDir Is Nothing Then Throw New Exception("Invalid storeRoot (level 2)")

            Dim rootPath As String = rootDir.FullName

            Dim iconUrl As String = ToWebPath(iconPath, rootPath)
            Dim relativeBundleDir = ToRelativePath(bundleDir, rootPath)
            relativeBundleDir = relativeBundleDir.Trim("\"c)
            ' Field order for the consumer: package, main activity path, version, name, size,
            ' date, icon URL, bundle path, all separated by "|".
            Dim okLine = "OK|" & packageName & "|" & main_activityPath & "|" & appVer & "|" & appName & "|" & strSize & "|" & strDate & "|" & iconUrl & "|" & relativeBundleDir

            WriteLog(userId, $"SUCCESS: {okLine}")
            Console.WriteLine(okLine)
            UpdateState("finished", userId, packageName, relativeBundleDir, iconUrl, appName, appVer, main_activityPath, strSize, strDate)
            Environment.ExitCode = 0
        Catch ex As Exception
            If currentuserid IsNot Nothing Then
                UpdateState("failed", currentuserid, If(currentpackagename Is Nothing, "com.unkown", currentpackagename), Nothing, Nothing, Nothing, Nothing, Nothing)
            End If
            Console.WriteLine("ERR|" & CleanOneLine(ex.Message))
            Environment.ExitCode = 1
        End Try

    End Sub
    ''' <summary>
    ''' Deletes only folders that sit below a "temp_uploads" path segment, have names like
    ''' "123_apk_9f2c" and have full paths of at least 20 characters. cmd.exe waits three seconds
    ''' before rmdir, so removal happens after this process has exited, and the delete is never
    ''' awaited.
    ''' </summary>
    Private Sub ScheduleSafeDelete(ByVal baseDir As String)
        Try
            If String.IsNullOrWhiteSpace(baseDir) Then Return

            ' تطبيع المسار
            Dim fullPath As String = Path.GetFullPath(baseDir).TrimEnd("\"c)
            ' Lower-casing makes the segment test case-insensitive; the segment must have
            ' backslashes on both sides, so a path ending in temp_uploads itself does not pass.
            If Not fullPath.ToLower().Contains("\temp_uploads\") Then Return
            Dim folderName As String = Path.GetFileName(fullPath)
            ' السماح بالأرقام + _apk_ + md5 فقط
            If Not Regex.IsMatch(folderName, "^[0-9]+_apk_[a-f0-9\.]+$") Then
                Return
            End If
            If fullPath.Length < 20 Then
                Return
            End If
            ' نبني أمر حذف مؤجل
            ' نستخدم timeout لتأخير الحذف ريثما يخرج السيرفر
            Dim delayCmd As String = "/C timeout /t 3 /nobreak >nul && rmdir /s /q """ & fullPath & """"
            Dim psi As New ProcessStartInfo With {
            .FileName = "cmd.exe",
            .Arguments = delayCmd,
           .CreateNoWindow = True,
         .UseShellExecute = False
        }

            Process.Start(psi)

        Catch
            ' تجاهل تمامًا – لا logging هنا
        End Try
    End Sub
    ''' <summary>
    ''' Backslashes are escaped before quotes so the backslashes added for quotes are not doubled
    ''' again: a"b becomes a\"b.
    ''' </summary>
    Private Function JsonEscape(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("""", "\""")
    End Function
    ''' <summary>
    ''' Always sends userid, appid and subcom, and adds each optional key only when its value is
    ''' non-blank. The post blocks on .Result with a 20 second timeout, and a non-success status
    ''' throws through EnsureSuccessStatusCode. Every error is only logged, so a state report never
    ''' stops the build. Because userid is declared Integer, it is serialized as a JSON number.
    ''' </summary>
    Private Sub UpdateState(ByVal subCommand As String, ByVal userid As Integer, ByVal appid As String, Optional ByVal appFolder As String = Nothing, Optional ByVal appIco As String = Nothing, Optional ByVal appName As String = Nothing, Optional ByVal appVer As String = Nothing, Optional ByVal MainActivity As String = Nothing, Optional ByVal appsize As String = Nothing, Optional ByVal appdate As String = Nothing)
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(20)
                Dim data = New Dictionary(Of String, Object) From {
                 {"userid", userid},
                 {"appid", appid},
                 {"subcom", subCommand}
                }

                If Not String.IsNullOrWhiteSpace(appFolder) Then
                    data("appfolder") = appFolder
                End If

                If Not String.IsNullOrWhiteSpace(appIco) Then
                    data("appico") = appIco
                End If
                If Not String.IsNullOrWhiteSpace(appName) Then
                    data("appname") = appName
                End If
                If Not String.IsNullOrWhiteSpace(appVer) Then
                    data("appver") = appVer
                End If
                If Not String.IsNullOrWhiteSpace(MainActivity) Then
                    data("mainactivity") = MainActivity
                End If
                If Not String.IsNullOrWhiteSpace(appsize) Then
                    data("appsize") = appsize
                End If
                If Not String.IsNullOrWhiteSpace(appdate) Then
                    data("appdate") = appdate
                End If

                Dim json = JsonConvert.SerializeObject(data)

                Dim content = New StringContent(json, Encoding.UTF8, "application/json")

                Dim response = client.PostAsync(ServerApi_StoreState, content).Result
                response.EnsureSuccessStatusCode()

                Dim responseText = response.Content.ReadAsStringAsync().Result
                WriteLog(userid, ">Server UpdateState(" & subCommand & "): " & responseText)
            End Using
        Catch ex As Exception
            WriteLog(userid, ">UpdateState Error(" & subCommand & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every occurrence of rootPath (case-sensitive), turns backslashes into slashes and
    ''' forces a leading slash; an empty icon path becomes "/".
    ''' </summary>
    Private Function ToWebPath(ByVal fullPath As String, ByVal rootPath As String) As String
        ' remove root
        Dim path As String = fullPath.Replace(rootPath, "")

        ' convert windows path to url path
        path = path.Replace("\", "/")

        ' ensure leading slash
        If Not path.StartsWith("/") Then
            path = "/" & path
        End If

        Return path
    End Function


    ''' <summary>
    ''' Same case-sensitive root removal, then strips one leading separator; Main additionally trims
    ''' backslashes from both ends.
    ''' </summary>
    Private Function ToRelativePath(ByVal fullPath As String, ByVal rootPath As String) As String
        Dim path As String = fullPath.Replace(rootPath, "")
        If path.StartsWith("\") Or path.StartsWith("/") Then
            path = path.Substring(1)
        End If
        Return path
    End Function

    ''' <summary>
    ''' Writes each embedded resource beside the executable only when no file exists there, so
    ''' existing files are never replaced; write errors propagate to the outer catch in Main.
    ''' </summary>
    Private Sub EnsureBinaries()
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
        WriteIfMissing(Path.Combine(baseDir, "apktool.jar"), My.Resources.apktool_3_0_1)
        WriteIfMissing(Path.Combine(baseDir, "aapt.exe"), My.Resources.aapt)
        WriteIfMissing(Path.Combine(baseDir, "7z.exe"), My.Resources._7)
        WriteIfMissing(Path.Combine(baseDir, "libwinpthread-1.dll"), My.Resources.libwinpthread_1)
        WriteIfMissing(Path.Combine(baseDir, "Newtonsoft.Json.dll"), My.Resources.Newtonsoft_Json)
    End Sub

    Private Sub WriteIfMissing(ByVal filePath As String, ByVal data As Byte())
        If File.Exists(filePath) Then
            Return
        End If
        File.WriteAllBytes(filePath, data)
    End Sub

    ''' <summary>
    ''' Takes the first icon entry aapt reports, searching from the 640 density down to 160. It
    ''' lists the APK with 7z and extracts the first res entry whose name ends with that icon's file
    ''' name into a temporary "_icon" folder, then copies the first PNG found to ico.png. If no icon
    ''' is copied, it saves a built-in image instead, and the temporary folder is removed either
    ''' way.
    ''' </summary>
    Private Function ExtractIconToBundle(ByVal sevenZipPath As String, ByVal apkPath As String, ByVal apkInfo As String, ByVal packageName As String, ByVal bundleDir As String) As String
        Dim tempDir As String = Path.Combine(bundleDir, "_icon")
        Directory.CreateDirectory(tempDir)
        Dim outputIcon As String = Path.Combine(bundleDir, "ico.png")
        Dim lines As String() = {
        "application-icon-640:",
        "application-icon-480:",
        "application-icon-320:",
        "application-icon-240:",
        "application-icon-160:"
    }
        Dim resFile As String = Nothing

        For Each line As String In lines
            resFile = RegexMatch("(?<=" & line & "\')(.*?)(?=\')", apkInfo)
            If Not String.IsNullOrWhiteSpace(resFile) Then
                Exit For
            End If
        Next

        Dim iconCopied As Boolean = False
        If Not String.IsNullOrWhiteSpace(resFile) Then
            If resFile.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                ' An XML icon is swapped for a PNG of the same name:
                ' "res/mipmap-anydpi-v26/ic_launcher.xml" becomes ".../ic_launcher.png". Only the
                ' file name is used below, so a PNG from any density folder can match.
                resFile = resFile.Replace(".xml", ".png")
            End If
            Dim iconName As String = Path.GetFileName(resFile)
            If Not String.IsNullOrWhiteSpace(iconName) Then
                Dim iconExtracted As Boolean = False
                Dim listOutput As String = CommandWithOutput(sevenZipPath, $"l {QuoteArg(apkPath)}", 10000)
                Dim listLines As String() = listOutput.Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each line As String In listLines
                    ' Matching relies on 7z printing Windows-style "res\" paths and on the file
                    ' name alone, so the first listed match wins.
                    If line.Contains("res\") AndAlso line.EndsWith(iconName, StringComparison.OrdinalIgnoreCase) Then
                        Dim parts As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        ' The entry path is taken as the last space-separated column of the 7z
                        ' listing line.
                        Dim path As String = parts(parts.Length - 1)

                        Dim extractCmd As String = $"e {QuoteArg(apkPath)} {QuoteArg(path)} " &
                                                          $"-o{QuoteArg(tempDir)} -aoa"
                        CommandWithOutput(sevenZipPath, extractCmd, 10000)
                        If Directory.GetFiles(tempDir, "*.png", SearchOption.AllDirectories).Length > 0 Then
                            iconExtracted = True
                            Exit For
                        End If
                    End If
                Next

                If iconExtracted Then
                    Dim bestIcon As String = Nothing
                    For Each f In Directory.GetFiles(tempDir, "*.png", SearchOption.AllDirectories)
                        bestIcon = f
                        Exit For
                    Next

                    If bestIcon IsNot Nothing Then
                        File.Copy(bestIcon, outputIcon, True)
                        iconCopied = True
                    End If
                End If
            End If
        End If

        If Not iconCopied Then
            Try
                My.Resources.a_removebg_preview.Save(outputIcon)
            Catch
                ' An empty return makes ToWebPath produce "/" as the icon URL in the OK line.
                Return ""
            End Try
        End If

        Try
            If Directory.Exists(tempDir) Then
                Directory.Delete(tempDir, True)
            End If
        Catch
        End Try


        Return outputIcon

    End Function
    ''' <summary>
    ''' Reads stderr asynchronously while reading stdout to its end, so neither pipe can fill and
    ''' stall the child. Because both reads finish first, WaitForExit runs only after the child
    ''' closes its output, and a waitFor of 0 waits without limit. The result is stdout followed by
    ''' stderr, trimmed; any exception, such as a missing executable, yields an empty string.
    ''' </summary>
    Public Function CommandWithOutput(ByVal fileName As String, ByVal arguments As String, Optional ByVal waitFor As Integer = 5000) As String
        Dim output As String = String.Empty
        Try
            Using process As New Process()
                process.StartInfo.FileName = fileName
                process.StartInfo.Arguments = arguments
                process.StartInfo.CreateNoWindow = True
                process.StartInfo.RedirectStandardOutput = True
                process.StartInfo.RedirectStandardError = True
                process.StartInfo.UseShellExecute = False
                process.Start()
                Dim stdErrRead = process.StandardError.ReadToEndAsync()
                Dim stdOut As String = process.StandardOutput.ReadToEnd()
                Dim stdErr As String = stdErrRead.Result
                If waitFor = 0 Then
                    process.WaitForExit()
                Else
                    process.WaitForExit(waitFor)
                End If
                output = (stdOut & stdErr).Trim()
            End Using
        Catch ex As Exception
            output = ""
        End Try
        Return output
    End Function
    ''' <summary>
    ''' Returns the whole match, which with lookaround patterns is just the captured text, or an
    ''' empty string when nothing matches.
    ''' </summary>
    Private Function RegexMatch(ByVal pattern As String, ByVal input As String) As String
        Dim m As Match = Regex.Match(input, pattern)
        If m.Success Then
            Return m.Value
        End If
        Return ""
    End Function
    ''' <summary>
    ''' An empty value becomes "", which still passes an empty argument to the child.
    ''' </summary>
    Private Function QuoteArg(ByVal value As String) As String
        Return """" & value & """"
    End Function
    Private Function CleanOneLine(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        Return text.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>
    ''' Divides by 1,048,576 as a Double and rounds with Math.Round's default half-to-even rule: 5.5
    ''' MB gives "6 MB", 2.5 MB gives "2 MB", and anything under 0.5 MB gives "0 MB".
    ''' </summary>
    Private Function FormatSize(ByVal bytes As Long) As String
        Dim s = bytes / (1024 * 1024)
        Return Math.Round(s, 0).ToString() & " MB"
    End Function

    ''' <summary>
    ''' Runs apktool through "java" (resolved from PATH) into bundle\_d with -f, waiting up to three
    ''' minutes. Success is judged only by AndroidManifest.xml existing afterwards. The folder's
    ''' contents, without the folder itself, are zipped to &lt;package&gt;.zip in the bundle, and
    ''' Main deletes the _d folder afterwards.
    ''' </summary>
    Private Function DecompileAndZip(ByVal apkPath As String, ByVal packageName As String, ByVal bundleDir As String, ByVal baseDir As String) As Tuple(Of String, String)
        Dim apktoolPath As String = Path.Combine(baseDir, "apktool.jar")
        If Not File.Exists(apktoolPath) Then
            Throw New Exception("apktool.jar not found.")
        End If
        Dim decompileDir As String = Path.Combine(bundleDir, "_d")

        Directory.CreateDirectory(decompileDir)
        Dim args As String = "-jar " & QuoteArg(apktoolPath) & " d " & QuoteArg(apkPath) & " -o " & QuoteArg(decompileDir) & " -f"
        CommandWithOutput("java", args, 180000)

        Dim manifestPath As String = Path.Combine(decompileDir, "AndroidManifest.xml")
        If Not File.Exists(manifestPath) Then
            Throw New Exception("apktool failed to decompile APK.")
        End If
        Dim zipPath As String = Path.Combine(bundleDir, packageName & ".zip")

        If File.Exists(zipPath) Then
            ' ZipFile.CreateFromDirectory throws when the target exists, so an earlier zip is
            ' removed first.
            File.Delete(zipPath)
        End If
        ZipFile.CreateFromDirectory(decompileDir, zipPath, CompressionLevel.Optimal, False)

        Return Tuple.Create(zipPath, decompileDir)
    End Function

    ''' <summary>
    ''' Normalizes the activity name, then tries "smali" and "smali_classes2" through
    ''' "smali_classes25" in that order, returning the first hit; later-numbered folders are never
    ''' searched.
    ''' </summary>
    Public Function FindMainActivity(ByVal decompiledDir As String, ByVal packageName As String, ByVal mainActivity As String) As String
        If String.IsNullOrWhiteSpace(mainActivity) Then
            Return Nothing
        End If

        mainActivity = NormalizeFullActivityName(packageName, mainActivity)

        Dim smaliFolders As New List(Of String)()
        smaliFolders.Add("smali")
        For i As Integer = 2 To 25
            smaliFolders.Add("smali_classes" & i.ToString())
        Next

        For Each folder As String In smaliFolders
            Dim fullFolder As String = Path.Combine(decompiledDir, folder)
            If Not Directory.Exists(fullFolder) Then
                Continue For
            End If
            Dim result As String = FindActivityInFolder(fullFolder, folder, mainActivity)
            If result IsNot Nothing Then
                Return result
            End If
        Next

        Return Nothing
    End Function

    Private Function FindActivityInFolder(ByVal basePath As String, ByVal folderName As String, ByVal activityName As String) As String
        ' Dots become separators: "com.example.app.MainActivity" maps to
        ' "com\example\app\MainActivity.smali".
        Dim relativePath As String = activityName.Replace("."c, Path.DirectorySeparatorChar) & ".smali"
        Dim fullPath As String = Path.Combine(basePath, relativePath)
        If File.Exists(fullPath) Then
            Return folderName & "\" & relativePath
        End If
        Dim justFileName As String = Path.GetFileName(relativePath)
        Try
            ' Fallback when the exact path is missing: the first file with the same name anywhere
            ' under the folder is returned, relative to basePath and without the folder prefix;
            ' enumeration errors are swallowed.
            For Each smaliFile As String In Directory.EnumerateFiles(basePath, justFileName, SearchOption.AllDirectories)

                ' The +1 skips the separator after basePath, which has no trailing separator
                ' because it comes from Path.Combine.
                Dim rel As String = smaliFile.Substring(basePath.Length + 1)
                Return rel

            Next
        Catch
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' With package "com.example.app", ".MainActivity" and "MainActivity" both become
    ''' "com.example.app.MainActivity", while a dotted name such as "org.other.Main" is returned
    ''' trimmed but unchanged.
    ''' </summary>
    Private Function NormalizeFullActivityName(ByVal packageName As String, ByVal activityName As String) As String
        If String.IsNullOrWhiteSpace(activityName) Then
            Return activityName
        End If
        activityName = activityName.Trim()
        If activityName.StartsWith(".") Then
            Return packageName & activityName
        End If
        If activityName.Contains(".") Then
            Return activityName
        End If

        Return packageName & "." & activityName
    End Function
    ''' <summary>
    ''' Appends a separator so Uri treats the base as a folder, then unescapes sequences such as %20
    ''' and converts slashes: base "C:\a" with "C:\a\b\c.txt" gives "b\c.txt". Relative inputs make
    ''' the Uri constructor throw.
    ''' </summary>
    Private Function MakeRelativePath(ByVal baseDir As String, ByVal fullPath As String) As String
        If String.IsNullOrEmpty(baseDir) OrElse String.IsNullOrEmpty(fullPath) Then
            Return fullPath
        End If

        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseDir &= Path.DirectorySeparatorChar
        End If

        Dim uriBase As New Uri(baseDir)
        Dim uriFull As New Uri(fullPath)

        Dim relativeUri As Uri = uriBase.MakeRelativeUri(uriFull)
        Dim relativePath As String = Uri.UnescapeDataString(relativeUri.ToString())

        Return relativePath.Replace("/"c, "\"c)
    End Function

End Module
