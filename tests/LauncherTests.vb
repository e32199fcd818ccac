<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test runs the built launcher under Mono, as its users start it, in a working folder of its own,
' against stubs/site copied and served on 127.0.0.1; it installs into /drarezo/thephone/.
Public Class LauncherTests
    Implements IDisposable

    ''' <summary>
    ''' Root is four folders above the test binaries' folder: for a base folder
    ''' R/tests/bin/Debug/&lt;framework&gt;/ the four steps up give R, from which src and the site
    ''' tree are read.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' Absolute install folder the launcher is expected to create; the tests join file names to it
    ''' by plain concatenation, so it keeps its trailing slash.
    ''' </summary>
    Const Install As String = "/drarezo/thephone/"
    ''' <summary>
    ''' Nothing listens on port 1 of loopback, so every request the launcher sends to this address
    ''' fails.
    ''' </summary>
    Const Nowhere As String = "http://127.0.0.1:1/"
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own fresh temporary
    ''' working folder and site copy.
    ''' </summary>
    ReadOnly Work As String = Directory.CreateTempSubdirectory("launcher").FullName
    ReadOnly Site As String = Path.Combine(Work, "site")
    ''' <summary>
    ''' Every process started through Start is kept here so Dispose can end whatever is still
    ''' running, such as the HTTP server or a launcher waiting on a message box.
    ''' </summary>
    ReadOnly Started As New List(Of Process)

    ''' <summary>
    ''' Tests share absolute paths like /drarezo and /SwissPhone.lnk, which is why the assembly
    ''' disables parallel runs and each setup removes what earlier tests left.
    ''' </summary>
    Sub New()
        ' One test makes /drarezo a plain file, so both the file and the folder form are removed.
        If File.Exists("/drarezo") Then File.Delete("/drarezo")
        If Directory.Exists("/drarezo") Then Directory.Delete("/drarezo", True)
        File.Delete("/SwissPhone.lnk")
        ' Open to every user so a launcher run as nobody can still write its log into the working
        ' folder.
        File.SetUnixFileMode(Work, CType(&O777, UnixFileMode))
        ' Copying the site keeps its subfolders, such as 1.0/dati, and lets EditSite and deletions
        ' change only this test's copy.
        For Each f In Directory.GetFiles(Path.Combine(Root, "stubs/site"), "*", SearchOption.AllDirectories)
            Dim dest = Path.Combine(Site, Path.GetRelativePath(Path.Combine(Root, "stubs/site"), f))
            Directory.CreateDirectory(Path.GetDirectoryName(dest))
            File.Copy(f, dest)
        Next
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        For Each p In Started
            ' Kill(True) ends the whole tree, so mono started under env or runuser goes too.
            If Not p.HasExited Then p.Kill(True)
        Next
    End Sub

    ''' <summary>
    ''' Looks up a launcher string by its name attribute in the resource file, so assertions follow
    ''' the exact messages shown; First throws if no entry has that name.
    ''' </summary>
    Shared Function Res(name As String) As String
        Return XDocument.Load(Path.Combine(Root, "src/My Project/Resources.resx")).Root.Elements("data").First(Function(d) d.@name = name).Value
    End Function

    Function Start(fileName As String, ParamArray args As String()) As Process
        Dim info As New ProcessStartInfo(fileName, args) With {.WorkingDirectory = Work, .RedirectStandardOutput = True}
        ' Programs in that folder are found before same-named ones elsewhere on PATH.
        info.Environment("PATH") = Path.Combine(Root, "stubs") & ":" & info.Environment("PATH")
        ' MONO_IOMAP=all makes Mono map Windows-style paths, with backslashes and any letter case,
        ' onto the Unix file system.
        info.Environment("MONO_IOMAP") = "all"
        Dim p = Process.Start(info)
        Started.Add(p)
        Return p
    End Function

    ' Serves the test's site tree; gives its address.
    Function Serve() As String
        ' Port 0 lets the system choose a free port; the listener is stopped only so the Python
        ' server can take that number.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Start("python3", "-m", "http.server", port.ToString(), "--bind", "127.0.0.1", "--directory", Site)
        ' Polls up to 100 times at 100 ms, about ten seconds, until a connection succeeds, so the
        ' launcher is not started before the server listens; if none succeeds the address is
        ' returned anyway.
        For i = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return "http://127.0.0.1:" & port & "/"
    End Function

    Function Launch(site1 As String, site2 As String, Optional asUser As String = Nothing) As Process
        ' Deleting the previous log makes Log() show only this run.
        File.Delete(Path.Combine(Work, "phone_installer.log"))
        Dim args As New List(Of String) From {"env", "SITE1=" & site1, "SITE2=" & site2, "mono", Path.Combine(Root, "src/bin/Debug/net48/swissPhoneUpdate.exe")}
        ' With asUser the command becomes runuser -u user -- env ..., running the launcher as that
        ' user; runuser requires the tests themselves to run as root.
        If asUser IsNot Nothing Then args.InsertRange(0, {"runuser", "-u", asUser, "--"})
        ' args(0) is env or runuser, and everything after it becomes its arguments.
        Return Start(args(0), args.Skip(1).ToArray())
    End Function

    ' Runs the launcher to its end; gives what it wrote to standard output.
    Function RunToEnd(site1 As String, site2 As String) As String
        Dim p = Launch(site1, site2)
        ' Reading standard output while waiting keeps the launcher from blocking on a full pipe.
        Dim output = p.StandardOutput.ReadToEndAsync()
        ' A launcher stuck on a message box fails this assertion after 90 seconds instead of
        ' hanging the test.
        Assert.True(p.WaitForExit(90000), "the launcher did not end by itself")
        Return output.Result
    End Function

    ''' <summary>
    ''' Helper commands get five seconds each; standard error is captured so it stays out of test
    ''' output, and a hung helper is killed.
    ''' </summary>
    Shared Function Run(fileName As String, ParamArray args As String()) As String
        Using p = Process.Start(New ProcessStartInfo(fileName, args) With {.RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim output = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(5000) Then p.Kill()
            Return output.Result
        End Using
    End Function

    ' Waits for the message box with this caption; gives its text, copied as a user would, with a click and Ctrl+C.
    Function MessageBoxText(caption As String) As String
        ' Up to 120 tries at 500 ms: xdotool finds the window named exactly as the caption, clicks
        ' inside it at 50,30 and presses Ctrl+C, then xclip reads the clipboard; text lacking the
        ' caption means the box is not there yet.
        For i = 1 To 120
            Run("xdotool", "search", "--name", "^" & caption & "$", "mousemove", "--window", "%1", "50", "30", "click", "1", "key", "ctrl+c")
            Dim text = Run("xclip", "-o", "-selection", "clipboard")
            If text.Contains(caption) Then Return text
            Threading.Thread.Sleep(500)
        Next
        Throw New Xunit.Sdk.XunitException("no message box titled " & caption)
    End Function

    Function Log() As String
        Return File.ReadAllText(Path.Combine(Work, "phone_installer.log"))
    End Function

    Sub EditSite(file As String, oldText As String, newText As String)
        Dim p = Path.Combine(Site, file)
        Dim text = IO.File.ReadAllText(p)
        ' Fails at once if the text is absent, so a changed site file cannot make the edit
        ' silently do nothing.
        Assert.Contains(oldText, text)
        IO.File.WriteAllText(p, text.Replace(oldText, newText))
    End Sub

    <Fact>
    Sub AsRootWithNoSiteAnswering_LogsTheStartMakesTheFolderAndSaysNoRepository()
        ' With both sites unreachable, the install folder must already exist, so it is made before
        ' any site is tried.
        Launch(Nowhere, Nowhere)
        Assert.Contains(Res("_all_repositories_unavailable"), MessageBoxText(Res("_critical_error")))
        Assert.Contains("=====" & Environment.NewLine & "Launcher avviato..." & Environment.NewLine & Res("_all_repositories_unavailable"), Log())
        Assert.True(Directory.Exists(Install))
    End Sub

    <Fact>
    Sub AsUserWithoutAdminRights_AsksForThemAndMakesNoFolder()
        ' Run as nobody, the launcher must stop at the admin check: the log holds only that line
        ' and /drarezo is never made.
        Launch(Nowhere, Nowhere, "nobody")
        Assert.Contains(Res("_require_admin"), MessageBoxText(Res("_high_privileges_required")))
        Assert.Equal("User is not admin. Ask To restart" & Environment.NewLine, Log())
        Assert.False(Directory.Exists("/drarezo"))
    End Sub

    <Fact>
    Sub WhenTheFolderCannotBeMade_SaysSo()
        ' A file at /drarezo blocks creating the install folder beneath it.
        File.WriteAllText("/drarezo", "")
        Launch(Nowhere, Nowhere)
        Assert.Contains(Res("_cannot_create_dir"), MessageBoxText(Res("_critical_error")))
        Assert.Contains(" Function createfolder -> ", Log())
    End Sub

    <Fact>
    Sub FreshInstall_FetchesEveryEntryRegistersMakesTheShortcutAndStartsTheProgram()
        ' Adds a registered control in dati, so registration is checked for a top-level and a
        ' nested file, in that order.
        File.Copy(Path.Combine(Site, "1.0/telefono.ocx"), Path.Combine(Site, "1.0/dati/scheda.ocx"))
        EditSite("1.0/filelist.xml", "</files>", "<file location=""dati"" register=""true"" update=""no"">scheda.ocx</file></files>")
        Dim output = RunToEnd(Serve(), Nowhere)
        For Each f In {"SwissPhone.exe", "SwissPhone.exe.config", "telefono.ocx", "dati/rubrica.xml"}
            Assert.Equal(File.ReadAllBytes(Path.Combine(Site, "1.0", f)), File.ReadAllBytes(Install & f))
        Next
        ' Lines starting d= are the progress report on standard output; the first must be d=0
        ' progress=0 and some later one must start with d=3.
        Dim bars = output.Split(Chr(10)).Where(Function(l) l.StartsWith("d=")).ToList()
        Assert.Equal("d=0 progress=0", bars.First().Trim())
        Assert.Contains(bars, Function(l) l.StartsWith("d=3 "))
        Assert.Equal("/s \drarezo\thephone\telefono.ocx" & Chr(10) & "/s \drarezo\thephone\dati\scheda.ocx" & Chr(10), File.ReadAllText(Path.Combine(Work, "regsvr32.log")))
        Assert.Contains("TargetPath=\drarezo\thephone\SwissPhone.exe", File.ReadAllText("/SwissPhone.lnk"))
        Assert.Equal("Avviato da " & Install & "SwissPhone.exe" & Environment.NewLine, File.ReadAllText(Path.Combine(Work, "swissphone_avviato.log")))
    End Sub

    <Fact>
    Sub SecondRun_FetchesOnlyWhatChangedOnTheSite()
        ' One server serves every run, so later edits to Site are seen by the next run.
        Dim url = Serve()
        RunToEnd(url, Nowhere)
        RunToEnd(url, Nowhere)
        Assert.StartsWith("=====", Log())
        Assert.DoesNotContain("Download", Log())
        Assert.Contains("SwissPhone aggiornato.", Log())
        Assert.Equal(2, File.ReadAllLines(Path.Combine(Work, "swissphone_avviato.log")).Length)

        ' Raising only SwissPhone.exe's version must fetch that file alone.
        EditSite("1.0/filelist.xml", "version=""1.0.0.0"">SwissPhone.exe", "version=""1.0.0.1"">SwissPhone.exe")
        RunToEnd(url, Nowhere)
        Assert.Contains("Aggiornamento trovato.", Log())
        Assert.Contains("Download completato  " & url & "1.0\\SwissPhone.exe" & Environment.NewLine, Log())
        Assert.DoesNotContain("rubrica.xml", Log())
        Assert.DoesNotContain("telefono.ocx", Log())
    End Sub

    <Fact>
    Sub WithTheFirstSiteDown_InstallsFromTheMirror()
        Dim mirror = Serve()
        RunToEnd(Nowhere, mirror)
        Assert.Contains("Download completato  " & mirror & "1.0\dati\rubrica.xml", Log())
        Assert.True(File.Exists(Install & "dati/rubrica.xml"))
    End Sub

    <Fact>
    Sub AFileMissingOnTheSite_FailsWithItsName()
        ' Without telefono.ocx the server answers not found; the launcher must name the file and
        ' leave no copy in the install folder.
        File.Delete(Path.Combine(Site, "1.0/telefono.ocx"))
        Dim url = Serve()
        Launch(url, Nowhere)
        Assert.Contains(Res("_failed").Replace("@filename", "telefono.ocx"), MessageBoxText(Res("_critical_error")))
        Assert.Contains("Download fallito " & url & "1.0\\telefono.ocx", Log())
        Assert.False(File.Exists(Install & "telefono.ocx"))
    End Sub

    <Fact>
    Sub EntriesLeavingTheInstallFolder_AreIgnored()
        File.WriteAllText(Path.Combine(Site, "fuori.txt"), "fuori")
        ' Both entries point outside: location .. and a lnk entry with version ../fuori, which
        ' would give /fuori.lnk; both must be logged as ignored while the normal shortcut is still
        ' made.
        EditSite("1.0/filelist.xml", "</files>", "<file location="".."">fuori.txt</file><file type=""lnk"" version=""../fuori"">SwissPhone.exe</file></files>")
        RunToEnd(Serve(), Nowhere)
        Assert.Contains("Voce ignorata: ../fuori.txt" & Environment.NewLine & "Voce ignorata: SwissPhone.exe", Log())
        Assert.False(File.Exists("/drarezo/fuori.txt"))
        Assert.False(File.Exists("/fuori.lnk"))
        Assert.True(File.Exists("/SwissPhone.lnk"))
    End Sub

    <Fact>
    Sub AConfigKeptByUpdateNo_IsFetchedAgainOnlyWhenItsConfigversionDiffers()
        ' Both update="no" configs get their version and content raised from 1 to 2, so the second
        ' run must fetch both; the third run, unchanged, must not fetch them again.
        File.Copy(Path.Combine(Site, "1.0/SwissPhone.exe.config"), Path.Combine(Site, "1.0/dati/Strumento.exe.config"))
        EditSite("1.0/filelist.xml", "</files>", "<file location=""dati"" version=""1"" update=""no"">Strumento.exe.config</file></files>")
        Dim url = Serve()
        RunToEnd(url, Nowhere)
        EditSite("1.0/filelist.xml", "version=""1.0.0.0"">SwissPhone.exe", "version=""1.0.0.1"">SwissPhone.exe")
        EditSite("1.0/filelist.xml", "version=""1"" update=""no"">SwissPhone.exe.config", "version=""2"" update=""no"">SwissPhone.exe.config")
        EditSite("1.0/filelist.xml", "version=""1"" update=""no"">Strumento.exe.config", "version=""2"" update=""no"">Strumento.exe.config")
        EditSite("1.0/SwissPhone.exe.config", "value=""1""", "value=""2""")
        EditSite("1.0/dati/Strumento.exe.config", "value=""1""", "value=""2""")
        RunToEnd(url, Nowhere)
        Assert.Contains("Download completato  " & url & "1.0\\SwissPhone.exe.config", Log())
        Assert.Contains("value=""2""", File.ReadAllText(Install & "SwissPhone.exe.config"))
        Assert.Contains("Download completato  " & url & "1.0\dati\Strumento.exe.config", Log())
        Assert.Contains("value=""2""", File.ReadAllText(Install & "dati/Strumento.exe.config"))

        RunToEnd(url, Nowhere)
        Assert.Contains("SwissPhone.exe" & Environment.NewLine, Log())
        Assert.DoesNotContain("SwissPhone.exe.config", Log())
    End Sub
End Class
