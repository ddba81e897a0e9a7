Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Globalization
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit

''' <summary>
''' xUnit tests drive the updater program end to end and through its frm_update and Module1 members:
''' the command-line syntax check run under mono, byte-size formatting, zip extraction into the temp
''' folder, reading a missing file, ending a caller process, and a whole update fetched over FTPS.
''' The tests need Linux tools (/bin/sleep, /bin/true, chmod, openssl, python3) and the shared temp
''' folder. Names get a random GUID tag so runs don't collide. The last test sets process-wide state
''' (Module1 globals, the UpdateServer setting and the ServicePointManager certificate callback) and
''' resets only the callback afterwards.
''' </summary>
Public Class UpdaterTests

    ' Writes a zip of (name, content) pairs; a content of Nothing makes a folder entry.
    Private Shared Sub MakeZip(ByVal zipPath As String, ByVal ParamArray entries As String())
        Using zip As New ZipOutputStream(File.Create(zipPath))
            ' Entries are read in pairs by stepping two at a time: entries(i) is the entry name
            ' and entries(i + 1) its content. Content is written as ASCII, so tests can compare
            ' the read-back text directly.
            For i As Integer = 0 To entries.Length - 1 Step 2
                zip.PutNextEntry(New ZipEntry(entries(i)))
                If entries(i + 1) IsNot Nothing Then
                    Dim data As Byte() = Text.Encoding.ASCII.GetBytes(entries(i + 1))
                    zip.Write(data, 0, data.Length)
                End If
            Next
        End Using
    End Sub

    Private Shared Function Run(ByVal program As String, ByVal args As String) As Process
        ' Standard output can only be redirected when UseShellExecute is False; tests that ignore
        ' the output just wait on the returned process.
        Dim info As New ProcessStartInfo(program, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub WrongArgumentCountPrintsSyntaxError()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Updater.exe")
        Dim p As Process = Run("mono", """" & exe & """ info.txt bob")
        ' Output is read to the end before waiting, so a full pipe buffer cannot stall the child
        ' while WaitForExit blocks.
        Dim output As String = p.StandardOutput.ReadToEnd()
        Assert.True(p.WaitForExit(30000))
        Assert.Equal("Syntax error.", output.Trim())
    End Sub

    <Fact>
    Public Sub FormatBytesPicksTheUnitAtEachBoundary()
        ' Invariant culture fixes "." as the decimal separator that the expected strings use.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Using form As New frm_update
            Assert.Equal("0 Bytes", form.FormatBytes(0))
            Assert.Equal("1023 Bytes", form.FormatBytes(1023))
            Assert.Equal("1.00 KB", form.FormatBytes(1024))
            ' 1048575 is one byte below 1 MB. 1048575 / 1024 = 1023.999…, which rounds to "1024.00
            ' KB" at two decimals, so the unit follows the raw byte count and not the rounded
            ' figure.
            Assert.Equal("1024.00 KB", form.FormatBytes(1048575))
            Assert.Equal("1.00 MB", form.FormatBytes(1048576))
            Assert.Equal("1024.00 MB", form.FormatBytes(1073741823))
            Assert.Equal("1.00 GB", form.FormatBytes(1073741824))
        End Using
    End Sub

    <Fact>
    Public Sub UnzipFileFlattensFilesIntoTempAndSkipsFolders()
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim zipPath As String = Path.Combine(Path.GetTempPath(), tag & ".zip")
        ' The zip holds a root file, a folder entry "sub/" and a file inside sub.
        MakeZip(zipPath, "one" & tag & ".txt", "first", "sub/", Nothing, "sub/two" & tag & ".txt", "second")
        Dim files As String() = Module1.UnzipFile(zipPath)
        Try
            ' The result has one slot per entry, with slot 0 left Nothing. Both files land
            ' straight in the temp folder under their bare names, so the "sub/" path is dropped.
            Assert.Equal(3, files.Length)
            Assert.Null(files(0))
            Assert.Equal(Path.GetTempPath() & "one" & tag & ".txt", files(1))
            Assert.Equal(Path.GetTempPath() & "two" & tag & ".txt", files(2))
            Assert.Equal("first", File.ReadAllText(files(1)))
            Assert.Equal("second", File.ReadAllText(files(2)))
        Finally
            ' The Nothing slot is skipped so only files that were really extracted are deleted.
            For Each f As String In files
                If f IsNot Nothing Then File.Delete(f)
            Next
            File.Delete(zipPath)
        End Try
    End Sub

    <Fact>
    Public Sub GetFileContentsOfAMissingFileGivesEmptyAndTheError()
        Dim missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim errInfo As String = ""
        ' errInfo is checked after the call, so it must come back by reference carrying a message
        ' that names the file.
        Assert.Equal("", Module1.GetFileContents(missing, errInfo))
        Assert.Contains(Path.GetFileName(missing), errInfo)
    End Sub

    <Fact>
    Public Sub EndingTheCallerWaitsUntilItsProgramCanBeReplaced()
        Dim callerName As String = "k" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim program As String = Path.Combine(Path.GetTempPath(), callerName)
        ' A copy of sleep under the random name makes the process findable by that name.
        File.Copy("/bin/sleep", program)
        Run("chmod", "+x """ & program & """").WaitForExit()
        ' Process.Start and not Run: under Mono the HasExited check below catches an early return
        ' far more often for a caller started without redirection.
        Dim caller As Process = Process.Start(program, "120")
        Try
            ' Polls for up to 100 × 50 ms = 5 s until the process shows up by name.
            For tries As Integer = 1 To 100
                If Process.GetProcessesByName(callerName).Length > 0 Then Exit For
                Thread.Sleep(50)
            Next
            Assert.False(caller.HasExited)
            ' Looked at straight after the call: by then the caller must have ended.
            Using form As New frm_update
                Assert.True(form.isProcessRunning(callerName, True))
                Assert.True(caller.HasExited)
            End Using
            ' Overwriting the program file, as an update would, must succeed now that the caller
            ' has ended.
            File.Copy("/bin/true", program, True)
        Finally
            If Not caller.HasExited Then caller.Kill()
            File.Delete(program)
        End Try
    End Sub

    <Fact>
    Public Sub WholeUpdateReplacesTheFilesAndRestartsTheCaller()
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim work As String = Path.Combine(Path.GetTempPath(), "upd" & tag)
        Dim ftpDir As String = Path.Combine(work, "ftp")
        Dim appDir As String = Path.Combine(work, "app")
        Directory.CreateDirectory(ftpDir)
        Directory.CreateDirectory(appDir)
        Dim nameA As String = "a" & tag & ".txt", nameB As String = "b" & tag & ".txt"
        MakeZip(Path.Combine(ftpDir, "pkg.zip"), nameA, "new a", "sub/" & nameB, "new b")
        File.WriteAllText(Path.Combine(appDir, nameA), "old a")
        Dim callerName As String = "c" & tag
        Dim script As String = Path.Combine(appDir, "run.sh")
        Dim mark As String = Path.Combine(appDir, "mark")
        File.Copy("/bin/sleep", Path.Combine(appDir, callerName))
        ' This script is the "caller filename" the updater launches after replacing files. The
        ' mark file it touches proves it ran.
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch """ & mark & """" & vbLf)
        Run("chmod", "+x """ & script & """ """ & Path.Combine(appDir, callerName) & """").WaitForExit()
        Dim caller As Process = Run(Path.Combine(appDir, callerName), "120")

        ' Port 0 lets the OS pick a free port. The listener is stopped so the server process can
        ' bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The stand-in server asks for TLS with a certificate made here, which this test alone trusts.
        Dim cert As String = Path.Combine(work, "cert.pem"), key As String = Path.Combine(work, "key.pem")
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=127.0.0.1 -addext subjectAltName=IP:127.0.0.1 -keyout """ &
            key & """ -out """ & cert & """").WaitForExit()
        ' GetCertHashString gives the certificate's SHA-1 thumbprint. The callback accepts only a
        ' server certificate with that same thumbprint.
        Dim trusted As String = X509Certificate.CreateFromCertFile(cert).GetCertHashString()
        ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) certificate.GetCertHashString() = trusted
        ' Climbs four folders up from the test output folder to reach the stubs folder.
        Dim stub As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "ftps_server.py")
        Dim ftp As Process = Run("/usr/bin/python3", """" & stub & """ " & port & " """ & ftpDir & """ bob secret """ & cert & """ """ & key & """")
        Try
            ' Polls for up to 100 × 100 ms = 10 s until a TCP connect succeeds. A SocketException
            ' means the server isn't listening yet.
            For tries As Integer = 1 To 100
                Try
                    Using client As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Thread.Sleep(100)
                End Try
            Next
            Global.Updater.My.MySettings.Default("UpdateServer") = "ftp://127.0.0.1:" & port
            Dim info As String = Path.Combine(work, "info.txt")
            ' The info file names the caller process, the file to relaunch, and the package to
            ' download. The updater finds it through GB_filename.
            File.WriteAllText(info, "Caller Name=" & callerName & vbCrLf & "caller filename=" & script & vbCrLf &
                              "filename=pkg.zip" & vbCrLf & "hwnd=0" & vbCrLf)
            Module1.GB_filename = info
            Module1.GB_username = "bob"
            Module1.Gb_Password = "secret"
            Dim update_form As New frm_update
            update_form.Show()
            update_form.StartUpdate()

            ' The caller sleeps 120 s, so ending within 10 s shows the updater stopped it.
            Assert.True(caller.WaitForExit(10000))
            Assert.Equal("new a", File.ReadAllText(Path.Combine(appDir, nameA)))
            ' b came from "sub/" in the zip but must end up at the top of the app folder, and
            ' neither temp copy may remain.
            Assert.Equal("new b", File.ReadAllText(Path.Combine(appDir, nameB)))
            Assert.False(File.Exists(Path.GetTempPath() & nameA))
            Assert.False(File.Exists(Path.GetTempPath() & nameB))
            ' The relaunch doesn't finish with StartUpdate, so the mark is polled for up to 10 s.
            For tries As Integer = 1 To 100
                If File.Exists(mark) Then Exit For
                Thread.Sleep(100)
            Next
            Assert.True(File.Exists(mark))
        Finally
            ftp.Kill()
            ' The callback is process-wide, so it is cleared to keep later tests from inheriting
            ' it.
            ServicePointManager.ServerCertificateValidationCallback = Nothing
            If Not caller.HasExited Then caller.Kill()
            Directory.Delete(work, True)
        End Try
    End Sub
End Class
