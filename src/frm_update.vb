Imports System.IO
Imports System.Net
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core


Public Class frm_update
    ''' <summary>
    ''' Sets the label text, then forces an immediate repaint and a message pump, because the
    ''' calling code blocks the UI thread between status updates.
    ''' </summary>
    Private Sub Status(ByVal mystatus As String)
        Me.lbl_status.Text = mystatus
        Me.lbl_status.Refresh()
        Doevents()
    End Sub
    ''' <summary>
    ''' Runs the update in this order: parse the info file, download the archive to a fresh temp
    ''' file, extract it, end every process with the caller's name, copy the extracted files next to
    ''' the caller's executable, then start the caller again. Later steps are skipped when reading,
    ''' downloading, ending processes or copying reports failure. Any other exception is shown in a
    ''' message box.
    ''' </summary>
    Public Sub StartUpdate()
        Dim file_to_download As String = ""
        Dim caller_name As String = ""
        Dim caller_filename As String = ""
        Me.Cursor = Cursors.Default
        Dim process_id_to_kill As Integer
        Try
            Status("Reading..")
            If ReadInfoFile(GB_filename, file_to_download, process_id_to_kill, caller_name, caller_filename) Then
                Doevents()

                Dim Temp_filename As String = IO.Path.GetTempFileName()
                Status("Connecting.." & file_to_download)


                If DownloadFile(Temp_filename, file_to_download) Then
                    Status("Unzipping..")
                    Dim myfiles() As String = UnzipFile(Temp_filename)
                    Status("Closing..")
                    ' Windows does not allow a running executable to be overwritten, so all
                    ' processes with the caller's name are ended before copying. If ending them
                    ' fails, the form closes without restoring any files.
                    If isProcessRunning(caller_name, True) Then
                        Status("Restoring..")
                        If Restorefile(myfiles, caller_filename) Then
                            Status("Rerun..")
                            ' Restarts the caller only when every file was copied; the form closes
                            ' either way.
                            Shell(caller_filename, AppWinStyle.NormalFocus)
                        End If
                        Me.Close()
                    Else
                        Me.Close()
                    End If


                End If


            End If

        Catch ex As Exception
            MsgBox(Err.Description)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub
    Private Sub frm_update_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub
    ''' <summary>
    ''' Returns True whether or not matching processes exist, and ends them all first when
    ''' endprocess is True. It returns False only when listing the processes fails or a process
    ''' cannot be ended, and it stops at the first such failure.
    ''' </summary>
    Function isProcessRunning(ByVal proc As String, ByVal endprocess As Boolean, Optional ByVal MachineName As String = "") As Boolean
        'proc = process name
        'by default Machinename will be blank this means chk process against your machine. You can also check against remote machine give the machine name instead of blank
        'endprocess true will terminate the process
        Dim Processes() As Process
        Dim instance As Integer = 0
        Try
            If MachineName = "" Then
                ' GetProcessesByName matches the name without the .exe extension; the caller name
                ' from the info file is passed exactly as given.
                Processes = System.Diagnostics.Process.GetProcessesByName(proc)
            Else
                Processes = System.Diagnostics.Process.GetProcessesByName(proc, MachineName)
            End If
            If Processes.Length >= 1 Then
                If endprocess = True Then
                    For instance = 0 To Processes.Length - 1
                        Try
                            Processes(instance).Kill()
                            ' Waits for each process to exit so its files are released before
                            ' Restorefile copies over them.
                            Processes(instance).WaitForExit()
                        Catch ex As Exception
                            MsgBox("An error occurred while trying to kill the processes." & vbCrLf & ex.ToString())
                            Return False
                        End Try
                    Next
                End If
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    Function KillProcess(ByVal proc_id) As Boolean
        Dim Myp As System.Diagnostics.Process
        Try
            Myp = Process.GetProcessById(proc_id)
            MsgBox(Myp.ProcessName)
            Myp.Kill()
            Myp.WaitForExit()
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses the info file as CRLF-separated name=value lines and returns the values found through
    ''' the ByRef parameters. Lines without '=' and unknown names are ignored, and a name missing
    ''' from the file leaves its parameter unchanged. Returns False if the file cannot be read or a
    ''' value fails conversion.
    ''' </summary>
    Private Function ReadInfoFile(ByVal filename As String, ByRef file_to_download As String, ByRef process_id_to_kill As Integer, ByRef caller_name As String, ByRef caller_filename As String) As Boolean
        Dim a_line As String
        Dim read_error As String = ""
        Dim file_contents As String = Module1.GetFileContents(filename, read_error)
        Dim values() As Object = Split(file_contents, vbCrLf)
        Me.Cursor = Cursors.WaitCursor
        Try
            If read_error <> "" Then
                MsgBox(read_error)
                Return False
            End If
            For i As Integer = 0 To UBound(values)

                a_line = values(i)
                ' Only the first '=' splits the line, so a value may itself contain '='
                ' characters.
                Dim equals_pos As Integer = InStr(a_line, "=")
                If equals_pos > 0 Then
                    ' The name is lowercased and trimmed, but the value is not trimmed. For
                    ' example, "Caller Name = app" gives the name "caller name" and the value "
                    ' app", with its leading space kept.
                    Dim myname As Object = Trim(LCase(Mid(a_line, 1, equals_pos - 1)))
                    ' Mid takes at most 500 characters after the '=', so longer values are cut
                    ' off.
                    Dim myvalue As String = Mid(a_line, equals_pos + 1, 500)
                    If myname = "hwnd" Then
                        ' CInt throws on non-numeric text, and the catch turns that into a False
                        ' result.
                        process_id_to_kill = CInt(myvalue)

                    ElseIf myname = "caller name" Then
                        caller_name = myvalue
                    ElseIf myname = "caller filename" Then
                        caller_filename = myvalue
                    ElseIf myname = "filename" Then
                        file_to_download = myvalue
                    End If

                End If
            Next
            Return True
        Catch ex As Exception
            MsgBox(Err.Description)
            Return False
        Finally
            Me.Cursor = Cursors.Default
        End Try

    End Function
    Private Function DownloadFileHTTP() As Boolean
        Dim local_file As String = "c:\ddd.exe"
        Dim right_file_size As Long = 0
        Dim totBytes As Long = 0

        Dim myHttpWebPageReq As System.Net.HttpWebRequest
        myHttpWebPageReq = WebRequest.Create("https://www.updates.example/Download/Converter.exe")
        myHttpWebPageReq.Credentials = New NetworkCredential(GB_username, Gb_Password)
        myHttpWebPageReq.KeepAlive = True
        Using myHttpWebPageResp As Net.HttpWebResponse = myHttpWebPageReq.GetResponse()
            right_file_size = myHttpWebPageResp.ContentLength
            Using myHttpWebPageStream As IO.Stream = myHttpWebPageResp.GetResponseStream()
                Using myFileStream As New IO.FileStream(local_file, IO.FileMode.Create)

                    Dim nReadBytes() As Byte = New Byte(2047) {}
                    Dim numBytesRead As Integer = 0
                    Do
                        numBytesRead = myHttpWebPageStream.Read(nReadBytes, 0, nReadBytes.Length)
                        totBytes += numBytesRead
                        myFileStream.Write(nReadBytes, 0, numBytesRead)
                    Loop Until numBytesRead = 0
                    myHttpWebPageStream.Close()
                    myFileStream.Flush()
                    myFileStream.Close()
                End Using
                myHttpWebPageStream.Close()
            End Using
            myHttpWebPageResp.Close()
        End Using
        Return True
    End Function
    ''' <summary>
    ''' Downloads file_to_download from the server named in the UpdateServer setting. It uses FTP
    ''' with SSL, binary mode and the global credentials, and streams the file into tmp_filename in
    ''' 2048-byte chunks. Returns True only if no exception occurred; otherwise it shows the failure
    ''' message.
    ''' </summary>
    Private Function DownloadFile(ByVal tmp_filename As String, ByVal file_to_download As String) As Boolean
        Dim ftp_location_file As String = "/" & file_to_download
        Me.Cursor = Cursors.WaitCursor
        Try


            Dim ftp_url As String
            ' The URL is the setting followed by "/" and the file name, so a trailing slash in the
            ' setting produces a double slash in the path.
            ftp_url = My.Settings.UpdateServer & ftp_location_file
            Dim myFtpWebRequest As System.Net.FtpWebRequest 'FTPWebRequest object  
            myFtpWebRequest = WebRequest.Create(ftp_url)
            myFtpWebRequest.Credentials = New NetworkCredential(GB_username, Gb_Password)
            myFtpWebRequest.KeepAlive = False
            myFtpWebRequest.UseBinary = True
            myFtpWebRequest.EnableSsl = True
            myFtpWebRequest.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
            Using myFtpWebResponse As Net.FtpWebResponse = myFtpWebRequest.GetResponse()
                Using myFtpStream As System.IO.Stream = myFtpWebResponse.GetResponseStream()
                    Using myFileStream As New IO.FileStream(tmp_filename, System.IO.FileMode.Create)
                        Dim nReadBytes() As Byte = New Byte(2047) {}
                        Dim numBytesRead As Integer = 0
                        Dim totBytes As Integer = 0

                        Do
                            numBytesRead = myFtpStream.Read(nReadBytes, 0, nReadBytes.Length)
                            totBytes += numBytesRead
                            ' Updates the status after every chunk with the running total; for
                            ' example, 3072 bytes shows "3.00 KB".
                            Status("Downloading.." & FormatBytes(totBytes))

                            ' The final read returns 0, so the last write adds nothing before the
                            ' loop exits.
                            myFileStream.Write(nReadBytes, 0, numBytesRead)

                        Loop Until numBytesRead = 0
                        myFtpStream.Close()
                        myFileStream.Flush()

                        myFileStream.Close()
                    End Using
                    myFtpStream.Close()
                End Using
                myFtpWebResponse.Close()
            End Using

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            Me.Cursor = Cursors.Default
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Scales by powers of 1024 and formats with two decimals: 1536 gives "1.50 KB" and 1048576
    ''' gives "1.00 MB", while values under 1024 are shown as whole bytes. Because the parameter is
    ''' an Integer, the GB branch only covers values up to about 2 GB.
    ''' </summary>
    Public Function FormatBytes(ByVal bytes As Integer) As String
        Dim Result As String = "0 Bytes"
        Try
            If (bytes >= 1073741824) Then
                Result = Format((bytes / 1024 / 1024 / 1024), "#0.00") & " GB"

            ElseIf (bytes >= 1048576) Then
                Result = Format((bytes / 1024 / 1024), "#0.00") & " MB"
            ElseIf (bytes >= 1024) Then
                Result = Format((bytes / 1024), "#0.00") & " KB"

            ElseIf (bytes < 1024) Then
                Result = bytes & " Bytes"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Result
    End Function

    Private Sub lbl_status_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbl_status.Click

    End Sub
End Class
