Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports System.IO.Path
Imports System.IO.File
Module Module1
    ''' <summary>
    ''' Shared state that Main fills and the form reads: GB_filename names the info file, and the
    ''' user name and password are passed to the download request.
    ''' </summary>
    Public GB_filename As String
    Public GB_Caller As String
    Public GB_username As String
    Public Gb_Password As String
    Sub Main()
        ' GetCommandLineArgs puts the executable path at index 0, so the overload below receives
        ' that path along with the user arguments.
        Call Main(Environment.GetCommandLineArgs)
    End Sub
    Private Sub Main(ByVal args As String())
        ' Exactly three user arguments must follow the executable path: the info file, the user
        ' name and the password. Any other count prints a message and exits without showing the
        ' form.
        If args Is Nothing OrElse args.Length <> 4 Then
            Console.WriteLine("Syntax error.")
        Else
            GB_filename = args(1)
            GB_username = args(2)
            Gb_Password = args(3)
            Dim update_form As New frm_update
            update_form.Show()
            update_form.StartUpdate()
        End If
    End Sub


    ''' <summary>
    ''' Processes pending window messages so that status label changes are painted while the update
    ''' runs on the UI thread.
    ''' </summary>
    Public Sub Doevents()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Takes the array built by UnzipFile, whose slot 0 is left unset, so both loops start at 1.
    ''' Every file is copied into the folder of caller_filename before any temporary copy is
    ''' deleted. If a copy throws, the catch returns False and no source file is removed, but files
    ''' already copied stay in place.
    ''' </summary>
    Public Function Restorefile(ByVal filenames As String(), ByVal caller_filename As String) As Boolean
        Dim dest_folder As String = ""
        Try
            dest_folder = IO.Path.GetDirectoryName(caller_filename)
            Dim i As Integer
            For i = 1 To UBound(filenames)
                Dim a_file As Object = filenames(i)
                Dim file_only As String = IO.Path.GetFileName(a_file)
                Dim real_dest_filename As String = dest_folder & "\" & file_only
                FileCopy(a_file, real_dest_filename)
            Next
            For i = 1 To UBound(filenames)
                Dim a_file As Object = filenames(i)
                If IO.File.Exists(a_file) Then
                    Kill(a_file)
                End If

            Next
        Catch ex As Exception
            MsgBox(Err.Description)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns the whole text of the file. If opening or reading fails, it returns an empty string
    ''' and sets ErrInfo to the exception message, so callers tell the two cases apart by ErrInfo.
    ''' </summary>
    Public Function GetFileContents(ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As String
        Dim strContents As String
        Dim objReader As StreamReader
        strContents = ""

        Try

            objReader = New StreamReader(FullPath)
            strContents = objReader.ReadToEnd()
            objReader.Close()
        Catch ex As Exception
            ErrInfo = ex.Message
        End Try
        Return strContents
    End Function

    ''' <summary>
    ''' Extracts each non-empty file entry into the temp folder, dropping its directory part, and
    ''' returns the written paths starting at index 1. For entries a/x.dll and b.exe the result is
    ''' {unset, temp\x.dll, temp\b.exe}. Two entries with the same file name are written to the same
    ''' path.
    ''' </summary>
    Public Function UnzipFile(ByVal zipfilename As String) As String()

        Using s As New ZipInputStream(File.OpenRead(zipfilename))
            Dim theEntry As ZipEntry
            Dim unzipped_files(0) As String
            Static UnzippedFile As String
            Dim filecount As Integer = 0
            While True
                theEntry = s.GetNextEntry()
                If theEntry Is Nothing Then
                    Exit While
                End If
                ' Directory entries and entries reported with size zero are skipped and are not
                ' added to the list.
                If theEntry.IsFile AndAlso theEntry.Size <> 0 Then
                    Dim fileName As String = theEntry.Name
                    If fileName <> String.Empty Then
                        UnzippedFile = GetTempPath() + Path.GetFileName(fileName)

                        Using streamWriter As FileStream = File.Create(UnzippedFile)
                            Dim size As Integer = 2048
                            Dim data(size) As Byte
                            While True
                                ' Read returns 0 at the end of the current entry, which ends the
                                ' copy for that entry.
                                size = s.Read(data, 0, data.Length)
                                If size > 0 Then
                                    streamWriter.Write(data, 0, size)
                                Else
                                    Exit While
                                End If
                            End While
                        End Using
                        filecount = filecount + 1
                        ' Grows the array by one so the new path lands at index filecount, which
                        ' keeps slot 0 empty.
                        ReDim Preserve unzipped_files(filecount)
                        unzipped_files(filecount) = UnzippedFile


                    End If

                End If
            End While
            Return unzipped_files
        End Using


    End Function
End Module
