Imports System.Security.Principal
Imports System.Xml
Public Class main
    ''' <summary>
    ''' Root install folder with a trailing "/", set once in main_Load; every local path is built by
    ''' appending an optional location plus "/" and then the file name to this string.
    ''' </summary>
    Private InstallPath As String = Nothing
    ''' <summary>
    ''' Raw text of lastversion.txt, used unchanged as a folder segment in every server URL.
    ''' </summary>
    Private currentSvrVersion As String = Nothing
    ''' <summary>
    ''' Base URL of whichever repository answered in GetCurrentServerVersion; it is Nothing if
    ''' neither answered.
    ''' </summary>
    Private current_site As String = Nothing
    ''' <summary>
    ''' Entries from the server's filelist.xml that passed the checks in GetFileList, in document
    ''' order.
    ''' </summary>
    Private filelist As New List(Of file)
    ''' <summary>
    ''' Entry being downloaded, shared between the install thread, singleDownload and the WebClient
    ''' callbacks; it must be set before each download thread starts.
    ''' </summary>
    Private current_download As file
    ''' <summary>
    ''' Count of completed downloads; SetStatus uses it to place the overall progress bar.
    ''' </summary>
    Private DownloadedFiles As Integer = 0

    Delegate Sub dlgSetOpacity(ByVal opacity As Double)
    ''' <summary>
    ''' Lets background threads change the form's opacity through Invoke during the closing fade.
    ''' </summary>
    Dim ptrSetOpacity As New dlgSetOpacity(AddressOf SetOpacity)

    ''' <summary>
    ''' Number of entries selected for download by install; SetStatus divides by it, and it is above
    ''' zero whenever a download runs, because install returns early when it is zero.
    ''' </summary>
    Private filesToInstall As Integer = 0
    Private progressStep As Integer
    ''' <summary>
    ''' True when the install folder already existed before this run.
    ''' </summary>
    Private isInstalled As Boolean
    ''' <summary>
    ''' Handshake flag: install clears it and then waits until the completion callback sets it, so
    ''' only one download runs at a time.
    ''' </summary>
    Private cango As Boolean = False
    Private Sub main_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

    End Sub

    ''' <summary>
    ''' Steps run in order and each depends on the one before: admin check, install folder, server
    ''' version (which also picks current_site), file list, and then the install thread, so the form
    ''' stays responsive while downloading; any failure shows a message and End stops the process.
    ''' </summary>
    Private Sub main_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Docks the overall bar to the bottom edge; both bars start empty and grow from SetStatus.
        Panel1.Top = Me.Height - Panel1.Height
        Panel1.Width = 0
        Panel2.Width = 0

        If IsAdmin() Then
            InstallPath = createfolder()
            log("=================================================================================================================", "phone_installer.log", False)
            log("Launcher avviato...", "phone_installer.log", False)
            If Not InstallPath Is Nothing Then
                currentSvrVersion = GetCurrentServerVersion()
                If Not currentSvrVersion Is Nothing Then

                    GetFileList()

                    Dim thread As New Threading.Thread(AddressOf install)
                    thread.Start()
                Else
                    log(My.Resources._all_repositories_unavailable, "phone_installer.log", True)
                    MsgBox(My.Resources._all_repositories_unavailable, MsgBoxStyle.Critical, My.Resources._critical_error)
                    End
                End If
            Else

                MsgBox(My.Resources._cannot_create_dir, MsgBoxStyle.Critical, My.Resources._critical_error)
                End
            End If
        Else
            log("User is not admin. Ask To restart", "phone_installer.log", False)
            MsgBox(My.Resources._require_admin, MsgBoxStyle.Critical, My.Resources._high_privileges_required)
            End
        End If
    End Sub

    ''' <summary>
    ''' Takes a percentage, so 50 gives an opacity of 0.5.
    ''' </summary>
    Private Sub SetOpacity(opacity As Double)
        Me.Opacity = opacity / 100
    End Sub
    ''' <summary>
    ''' Runs on the install thread, so the fade goes through Invoke; 101 steps of 10 ms give about a
    ''' one-second fade before End closes the process.
    ''' </summary>
    Private Sub StartProgramAndClose()
        Try
            Process.Start(InstallPath & "SwissPhone.exe")
            log(InstallPath & "SwissPhone.exe", "phone_installer.log", False)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        For o = 100 To 0 Step -1
            Me.Invoke(ptrSetOpacity, o)
            Threading.Thread.Sleep(10)
        Next
        End
    End Sub
    Private Sub install()

        ' A file is selected if it is not a directory or shortcut, its local version is missing or
        ' differs from the listed one, and either update is not "no" or the file was not found;
        ' for example, an existing outdated file with update="no" is skipped. Because exists and
        ' localversion are filled only for untyped files, typed files are always selected.
        filesToInstall = filelist.Where(Function(el) el.isDir = False And ((el.localversion <> el.version Or el.localversion Is Nothing) And el.type <> "lnk") And (el.update <> "no" Or el.exists = False)).Count


        ' Nothing to download: the status is shown briefly and the program is started directly.
        If filesToInstall = 0 Then
            log("SwissPhone aggiornato. ", "phone_installer.log", True)
            System.Threading.Thread.Sleep(300)
            log("SwissPhone aggiornato. ", "phone_installer.log", True)
            System.Threading.Thread.Sleep(300)
            log("SwissPhone aggiornato. ", "phone_installer.log", True)
            System.Threading.Thread.Sleep(300)
            log("SwissPhone aggiornato. ", "phone_installer.log", True)
            System.Threading.Thread.Sleep(300)
            Me.StartProgramAndClose()
            Exit Sub
        End If

        If isInstalled Then
            log("Aggiornamento trovato.", "phone_installer.log", True)
        End If

        System.Threading.Thread.Sleep(1000)

        progressStep = (Me.Width - 46) / filesToInstall

        For Each el In filelist.Where(Function(f) f.isDir = False And ((f.localversion <> f.version Or f.localversion Is Nothing) And f.type <> "lnk") And (f.update <> "no" Or f.exists = False))

            ' Set before the thread starts because singleDownload and both callbacks read it.
            current_download = el
            Dim thread As New Threading.Thread(AddressOf singleDownload)
            cango = False
            thread.Start()

            ' Polls every 20 ms; a failed download ends the process in its callback, so the loop
            ' exits only after a success.
            While Not cango
                System.Threading.Thread.Sleep(20)
            End While


            If el.register Then
                Try
                    Dim p As Process = New Process()
                    p.StartInfo.FileName = "regsvr32.exe"
                    p.StartInfo.UseShellExecute = False
                    ' Backslashes replace slashes and quotes are stripped so the path fits in one
                    ' quoted argument; regsvr32 runs silently, its handle is released without
                    ' waiting for it to exit, and any error is ignored.
                    p.StartInfo.Arguments = " /s """ & Replace(Replace(InstallPath & IIf(el.location Is Nothing, Nothing, el.location & "/") & el.name, "/", "\"), """", "") & """"
                    p.Start()
                    p.Close()
                Catch ex As Exception
                End Try
            End If
        Next
        ' Checks every listed .exe.config, not only the ones just downloaded, so the local copy
        ' must exist for Load to succeed.
        For Each el In filelist.Where(Function(f) f.name.EndsWith(".exe.config"))
            Dim doc As New XmlDocument()
            doc.Load(Replace(InstallPath & IIf(el.location Is Nothing, Nothing, el.location & "/") & el.name, "/", "\"))
            Dim li = doc.SelectNodes("/configuration/appSettings/*")
            For Each node As XmlNode In li
                If LCase(node.Name) = "add" Then
                    If Not node.Attributes("key") Is Nothing Then
                        If LCase(node.Attributes("key").Value) = "configversion" Then
                            If Not node.Attributes("value") Is Nothing Then
                                ' The configversion value is lowercased and compared with the
                                ' listed version; any difference downloads the file again.
                                If LCase(node.Attributes("value").Value) <> el.version Then
                                    current_download = el
                                    Dim thread As New Threading.Thread(AddressOf singleDownload)
                                    cango = False
                                    thread.Start()
                                    While Not cango
                                        System.Threading.Thread.Sleep(20)
                                    End While
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next


        ' For shortcut entries, name is the target relative to the install path and version is
        ' used as the shortcut's title and file name; GetFileList has already rejected titles that
        ' contain a path.
        For Each el In filelist.Where(Function(f) f.type = "lnk")
            CreateShortCut(el.name, el.version, Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory) & "\")
            CreateShortCut(el.name, el.version, Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) & "\")
        Next

        log("SwissPhone aggiornato. ", "phone_installer.log", True)
        System.Threading.Thread.Sleep(300)
        log("SwissPhone aggiornato. ", "phone_installer.log", True)
        System.Threading.Thread.Sleep(300)
        log("SwissPhone aggiornato. ", "phone_installer.log", True)
        System.Threading.Thread.Sleep(300)

        log("SwissPhone aggiornato.", "phone_installer.log", True)
        StartProgramAndClose()
    End Sub

    ''' <summary>
    ''' Returns right after starting the asynchronous download; progress and completion arrive
    ''' through the two handlers below.
    ''' </summary>
    Private Sub singleDownload()

        Dim downloader As New System.Net.WebClient
        AddHandler downloader.DownloadProgressChanged, AddressOf downloader_DownloadProgressChanged
        AddHandler downloader.DownloadFileCompleted, AddressOf downloader_DownloadFileCompleted

        CrossSetStatus(current_download.name, 0, 0, 0)
        Dim dest As String = InstallPath & IIf(current_download.location Is Nothing, Nothing, current_download.location & "/")
        log("Download " + current_site + currentSvrVersion + "\" + current_download.location + "\" + current_download.name, "phone_installer.log", True)
        ' Saves to name.tmp, so an existing file is replaced only after a complete download.
        downloader.DownloadFileAsync(New Uri(current_site + currentSvrVersion + "\" + current_download.location + "\" + current_download.name), dest & current_download.name & ".tmp", current_download.name)
    End Sub
    Private Sub downloader_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        CrossSetStatus(current_download.name, e.ProgressPercentage, e.BytesReceived, e.TotalBytesToReceive)
    End Sub

    ''' <summary>
    ''' Success swaps the .tmp file into place and releases the waiting install loop; any error
    ''' reports the file name and ends the whole process.
    ''' </summary>
    Private Sub downloader_DownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        If e.Error Is Nothing Then
            Dim dest As String = InstallPath & IIf(current_download.location Is Nothing, Nothing, current_download.location & "/")
            ' The old file is deleted first because File.Move fails if the destination already
            ' exists.
            System.IO.File.Delete(dest & current_download.name)
            System.IO.File.Move(dest & current_download.name & ".tmp", dest & current_download.name)

            log("Download completato  " + current_site + currentSvrVersion + "\" + current_download.location + "\" + current_download.name, "phone_installer.log", True)
            DownloadedFiles += 1
            cango = True
        Else
            CrossSetStatus(current_download.name + My.Resources._failed, 0, 0, 0)
            log("Download fallito " + current_site + currentSvrVersion + "\" + current_download.location + "\" + current_download.name, "phone_installer.log", True)
            MsgBox(Replace(My.Resources._failed, "@filename", current_download.name), MsgBoxStyle.Critical, My.Resources._critical_error)
            End
        End If
    End Sub
    Private Delegate Sub delegateSetStatus(ByVal filename As String, ByVal progress As String, ByVal received As Integer, ByVal total As Integer)
    Dim PtrdelegateCrossSetStatus As New delegateSetStatus(AddressOf SetStatus)
    ''' <summary>
    ''' Packs the arguments and calls SetStatus synchronously on the UI thread, because callers run
    ''' on worker threads.
    ''' </summary>
    Public Sub CrossSetStatus(ByVal filename As String, ByVal progress As String, ByVal received As Integer, ByVal total As Integer)
        Dim Params(3) As Object
        Params(0) = filename
        Params(1) = progress
        Params(2) = received
        Params(3) = total
        Label1.Invoke(PtrdelegateCrossSetStatus, Params)
    End Sub
    Private Sub SetStatus(ByVal filename As String, ByVal progress As String, ByVal received As Integer, ByVal total As Integer)
        ' Byte counts are shown in thousands, rounded.
        Label1.Text = My.Resources._downloading & " " & filename & " ( " & Math.Round(received / 1000) & " " & My.Resources._of & " " & Math.Round(total / 1000) & "  Kb.) " & progress & " % " & My.Resources._downloaded

        ' The per-file bar spans the form width minus 46 pixels, scaled by the current file's
        ' percentage.
        Panel2.Width = (Me.Width - 46) * CDbl(progress) / 100

        ' The overall bar gives each file an equal slice plus part of the current one; for
        ' example, a width of 446 gives 400, so with 4 files, 1 done and 50%, the bar is 100 + 50
        ' = 150.
        Panel1.Width = ((Me.Width - 46) / filesToInstall) * DownloadedFiles + ((Me.Width - 46) / filesToInstall) * CDbl(progress) / 100
        Panel1.Refresh()
        Console.WriteLine("d=" & DownloadedFiles & " progress=" & Panel1.Width)
    End Sub

    ''' <summary>
    ''' Requires currentSvrVersion and current_site to be set; local state is read and directories
    ''' are created while the entries are collected.
    ''' </summary>
    Private Sub GetFileList()
        Dim doc As New XmlDocument()
        doc.LoadXml(New System.Net.WebClient().DownloadString(current_site + currentSvrVersion + "/filelist.xml"))

        ' Takes the second top-level node as the root, so the XML is expected to begin with a
        ' declaration, and every child of the root is cast to an element.
        For Each el As Xml.XmlElement In doc.ChildNodes.Item(1).ChildNodes
            Dim elem As file = parseNode(el)

            Dim relativePath As String = If(elem.isDir, elem.name, If(elem.location Is Nothing, "", elem.location & "/") & elem.name)
            ' Drops entries whose path leaves the install folder, and shortcut entries whose title
            ' contains a path, such as "sub\Title", where GetFileName returns only "Title".
            If Not IsInsideInstallPath(relativePath) OrElse (elem.type = "lnk" AndAlso elem.version IsNot Nothing AndAlso System.IO.Path.GetFileName(elem.version) <> elem.version) Then
                log("Voce ignorata: " & relativePath, "phone_installer.log", False)
                Continue For
            End If

            If (Not elem.isDir) Then

                ' Only untyped files get a local version, read from the file's version resource,
                ' which may itself be Nothing.
                If (elem.type Is Nothing) AndAlso System.IO.File.Exists(InstallPath & IIf(elem.location Is Nothing, Nothing, elem.location & "/") & elem.name) Then
                    elem.localversion = System.Diagnostics.FileVersionInfo.GetVersionInfo(InstallPath & IIf(elem.location Is Nothing, Nothing, elem.location & "/") & elem.name).FileVersion
                    elem.exists = True
                End If
            Else
                ' A directory's name is taken relative to the install path directly; its location
                ' attribute is not used.
                If Not System.IO.Directory.Exists(InstallPath & elem.name) Then
                    System.IO.Directory.CreateDirectory(InstallPath & elem.name)
                End If
            End If
            filelist.Add(elem)
        Next
    End Sub


    ''' <summary>
    ''' Both paths are normalised by GetFullPath, so "../x" under "C:\a/b/" becomes "C:\a\x", which
    ''' does not start with "C:\a\b\" and is rejected; any path error also returns False.
    ''' </summary>
    Private Function IsInsideInstallPath(ByVal relativePath As String) As Boolean
        Try
            Dim baseFull As String = System.IO.Path.GetFullPath(InstallPath)
            ' The trailing separator stops a sibling such as "C:\a\bc" from matching the base
            ' "C:\a\b".
            If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar) Then baseFull &= System.IO.Path.DirectorySeparatorChar
            Dim full As String = System.IO.Path.GetFullPath(InstallPath & relativePath)
            Return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first six fields come from the file list; localversion and exists are filled from the
    ''' local disk.
    ''' </summary>
    Public Structure file
        Public name As String
        Public location As String
        Public type As String
        Public register As Boolean
        Public isDir As Boolean
        Public version As String
        Public localversion As String
        Public update As String
        Public exists As Boolean
    End Structure

    ''' <summary>
    ''' Missing attributes leave their fields at the default; register must be text that CBool
    ''' accepts, such as "true", or an exception is thrown.
    ''' </summary>
    Private Function parseNode(node As Xml.XmlElement) As file
        Dim elem As New file
        elem.name = node.InnerText

        If (node.HasAttribute("location")) Then elem.location = node.GetAttribute("location")
        If (node.HasAttribute("type")) Then elem.type = node.GetAttribute("type")
        If (node.HasAttribute("register")) Then elem.register = CBool(node.GetAttribute("register"))
        If (node.HasAttribute("version")) Then elem.version = node.GetAttribute("version")
        If (node.HasAttribute("update")) Then elem.update = node.GetAttribute("update")

        ' Any element not named "dir" is treated as a file.
        If node.Name = "dir" Then elem.isDir = True

        Return elem

    End Function
    ''' <summary>
    ''' Tries site1 first, then site2, and sets current_site before each request so that it names
    ''' the site whose answer is returned.
    ''' </summary>
    Private Function GetCurrentServerVersion() As String
        Try
            current_site = site1
            Return (New System.Net.WebClient().DownloadString(site1 + "lastversion.txt"))
        Catch ex As Exception
            Try
                current_site = site2
                Return (New System.Net.WebClient().DownloadString(site2 + "lastversion.txt"))
            Catch ex2 As Exception
                ' With both sites unreachable, main_Load receives Nothing and stops.
                current_site = Nothing
                Return Nothing
            End Try
        End Try


    End Function

    ''' <summary>
    ''' Uses only the first fixed drive in enumeration order; the returned path keeps forward
    ''' slashes and a trailing "/", so callers append names directly.
    ''' </summary>
    Private Function createfolder() As String
        Try

            For Each d As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives
                If d.DriveType = System.IO.DriveType.Fixed Then
                    If System.IO.Directory.Exists(d.RootDirectory.Name & "drarezo/thephone/") = False Then
                        log("SwissPhone non istallato... installazione in corso", "phone_installer.log", True)
                        System.IO.Directory.CreateDirectory(d.RootDirectory.Name & "drarezo/thephone/")
                        isInstalled = False
                    Else
                        isInstalled = True
                    End If

                    Return d.RootDirectory.Name & "drarezo/thephone/"
                End If
            Next

        Catch ex As Exception
            log(" Function createfolder -> " & ex.Message, "phone_installer.log", True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks whether the current token is in the built-in Administrators role.
    ''' </summary>
    Private Function IsAdmin() As Boolean
        Dim Principal As New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent)
        Return Principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function
    Private Delegate Sub dlgLog(ByVal message As String, ByVal filename As String, ByVal updatelabel As Boolean)
    ''' <summary>
    ''' Always marshals to the UI thread with a synchronous Invoke, so calls from the install and
    ''' download threads append to the log one at a time.
    ''' </summary>
    Private Sub log(ByVal message As String, ByVal filename As String, ByVal updatelabel As Boolean)

        Dim Params(2) As Object
        Params(0) = message
        Params(1) = filename
        Params(2) = updatelabel
        Label1.Invoke(ptrLog, Params)
    End Sub

    Dim ptrLog As New dlgLog(AddressOf Privlog)
    ''' <summary>
    ''' The relative file name is resolved against the current directory; AppendAllText creates the
    ''' file if needed.
    ''' </summary>
    Sub Privlog(ByVal message As String, ByVal filename As String, ByVal updatelabel As Boolean)
        If updatelabel Then Label1.Text = message
        System.IO.File.AppendAllText(filename, message & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Any failure, including a missing shortcut folder, is silently ignored.
    ''' </summary>
    Private Sub CreateShortCut(ByVal FileName As String, ByVal Title As String, ByVal directory As String)
        Try
            Dim WshShell As New IWshRuntimeLibrary.WshShell
            Dim MyShortcut As IWshRuntimeLibrary.IWshShortcut
            ' The shortcut is named after Title; WindowStyle 1 opens a normal window and ", 0"
            ' takes the first icon from the target.
            MyShortcut = WshShell.CreateShortcut(directory & Title & ".lnk")
            MyShortcut.TargetPath = Replace(InstallPath & FileName, "/", "\")
            MyShortcut.WindowStyle = 1
            MyShortcut.Description = Title
            MyShortcut.WorkingDirectory = Replace(InstallPath, "/", "\")
            MyShortcut.IconLocation = Replace(InstallPath & FileName, "/", "\") & ", 0"
            MyShortcut.Arguments = String.Empty
            MyShortcut.Save()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)

    End Sub
End Class
