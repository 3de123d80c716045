' Moves text files between an FTP server and local folders through FtpWebRequest, with the shared
' FTPUrl, FTPUsername and FTPPassword fields feeding the address and credentials of every request.
' DownloadFTPFolder lists a remote folder and, for each .txt entry, calls DownloadFile to write it
' under gDownFilePath and deletefile to remove it from the server. It then mirrors the folders and
' files of Module1.gFilePath into DestinationPath. IsInsideDownloadFolder checks every local write
' path before a file is created. Uploads go through UploadFileToFTP (delete, then upload),
' UploadFtpFile or UploadFile_FTPWebClient, while CreateTextFile writes error messages under the
' ErrLog folder.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json

Module FTPUPDOWN

    Public FTPUrl = ""
    Public FTPUsername = ""
    Public FTPPassword As String = ""
    ''' <summary>
    ''' Local folder that downloaded files are written to, and the base that IsInsideDownloadFolder
    ''' measures every entry name against.
    ''' </summary>
    Public gDownFilePath As String = ""

    Public Filename As String = ""
    'Change your source and desination folder path here.
    Public SourcePath = ""
    ''' <summary>
    ''' Target of the folder mirror at the end of DownloadFTPFolder, created there on demand.
    ''' </summary>
    Public DestinationPath As String = System.Windows.Forms.Application.StartupPath + "\ErrLog\OrdDetails"

    ' ERR LOG foldr ne bani rhegi wo copy hogi
    Public Sub DownloadFTPFolder(ByVal RootFolder As String, Optional ByVal EnableSsl As Boolean = False)


        ' Lists RootFolder, downloads each .txt entry that resolves inside gDownFilePath, and
        ' deletes it from the server once it is downloaded. A failed download leaves the server's
        ' file for the next run. If the remote delete fails, the local copy is removed, so a
        ' file is kept locally only once the server no longer has it.
        If IO.Directory.Exists(DestinationPath) = False Then
            IO.Directory.CreateDirectory(DestinationPath)
        End If

        Dim request1 As FtpWebRequest = WebRequest.Create(FTPUrl + RootFolder & "/")
        Try
            Dim credential As New NetworkCredential
            credential.UserName = FTPUsername
            credential.Password = FTPPassword
            request1.Credentials = credential
            ' ListDirectory returns one entry name per line, which the loop below reads one line
            ' at a time.
            request1.Method = WebRequestMethods.Ftp.ListDirectory

            If EnableSsl = True Then
                request1.EnableSsl = True
            End If

            Dim response1 As FtpWebResponse = request1.GetResponse()
            Dim dataStream1 As Stream = response1.GetResponseStream()
            Dim reader1 As New StreamReader(dataStream1)
            Dim lFilename As String

            ' read file and save to disk
            While reader1.EndOfStream = False

                lFilename = reader1.ReadLine
                ' The extension is taken from the combined path, so "a.txt" gives ".txt", which
                ' matches in any case after ToUpper, while "a.txt.bak" gives ".bak" and is
                ' skipped.
                Dim extension As String = System.IO.Path.GetExtension(gDownFilePath & "\" & lFilename)
                If extension.ToUpper = ".TXT" AndAlso IsInsideDownloadFolder(lFilename) Then
                    If DownloadFile(lFilename, RootFolder, EnableSsl) AndAlso deletefile(FTPUrl + RootFolder, lFilename, EnableSsl) = False Then System.IO.File.Delete(gDownFilePath & "\" & lFilename)
                End If


            End While

            ' Replace maps each source subfolder onto DestinationPath, e.g. gFilePath "C:\A" turns
            ' "C:\A\x" into DestinationPath & "\x"; folders are created first so that the
            ' File.Copy targets exist.
            For Each dirPath In Directory.GetDirectories(Module1.gFilePath, "*", SearchOption.AllDirectories)
                Directory.CreateDirectory(dirPath.Replace(Module1.gFilePath, DestinationPath))
            Next

            For Each newPath In Directory.GetFiles(Module1.gFilePath, "*.*",
                SearchOption.AllDirectories)
                ' Overwrite is True, so repeated runs replace earlier copies instead of throwing.
                File.Copy(newPath, newPath.Replace(Module1.gFilePath, DestinationPath), True)
            Next

        Catch ex As Exception
            ' CreateTextFile overwrites the file, so only the latest failure message is kept.
            CreateTextFile("ErrLogDownFTPFolder.txt", ex.Message)
        Finally
            ' Runs on both success and failure, so the listing connection is always aborted.
            request1.Abort()

            GC.Collect()
            GC.WaitForFullGCComplete()
            GC.Collect()
            GC.WaitForFullGCComplete()
        End Try
    End Sub

    Public Function DownloadFile(ByVal CurrFilename As String, ByVal RootFolder As String, Optional ByVal EnableSsl As Boolean = False) As Boolean
        ' The same folder URL as the listing, with the entry name appended.
        Dim request As FtpWebRequest = WebRequest.Create(FTPUrl + RootFolder & "/" & CurrFilename)
        request.Method = WebRequestMethods.Ftp.DownloadFile
        ' Enter FTP Server credentials.
        Dim credential As New NetworkCredential
        credential.UserName = FTPUsername
        credential.Password = FTPPassword
        request.Credentials = credential
        Try

            If EnableSsl = True Then
                request.EnableSsl = True
            End If

            ' Checked before GetResponse, so a name such as "..\x.txt" that resolves outside
            ' gDownFilePath returns False without any transfer.
            If Not IsInsideDownloadFolder(CurrFilename) Then
                Return False
            End If

            Dim response As FtpWebResponse = request.GetResponse()
            Dim ftpStream As Stream = response.GetResponseStream()
            ' File.Create truncates any existing local file of the same name.
            Using outFile As FileStream = File.Create(gDownFilePath & "\" & CurrFilename)
                ' A VB upper bound of 32768 gives a buffer of 32769 bytes.
                Dim buffer(32768) As Byte
                ' Starts at 1 so the loop runs at least once; it ends when Read returns 0 at the
                ' end of the stream, and the last Write of 0 bytes does nothing.
                Dim read As Integer = 1
                While read > 0
                    read = ftpStream.Read(buffer, 0, buffer.Length)
                    outFile.Write(buffer, 0, read)
                End While
            End Using
            ftpStream.Close()
            response.Close()
            request.Abort()

            Return True
        Catch ex As Exception
            ' Any failure returns False, so DownloadFTPFolder skips the remote delete for this
            ' entry.
            Return False
        Finally
            request.Abort()
            GC.Collect()
            GC.WaitForFullGCComplete()
            GC.Collect()
            GC.WaitForFullGCComplete()
        End Try
    End Function

    Private Function IsInsideDownloadFolder(ByVal lFilename As String) As Boolean
        Try
            ' The trailing backslash makes the base "C:\D\", so a sibling such as "C:\DX\a.txt"
            ' fails the prefix test.
            Dim basePath As String = Path.GetFullPath(gDownFilePath & "\")
            Dim targetPath As String = Path.GetFullPath(gDownFilePath & "\" & lFilename)
            ' The length test rejects an empty name that resolves to the folder itself; invalid
            ' path characters throw and give False.
            Return targetPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) AndAlso targetPath.Length > basePath.Length
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the server accepts the DELETE; only a WebException gives False, and any
    ''' other exception reaches the caller after the Finally block.
    ''' </summary>
    Public Function deletefile(ByVal sourcefilepath As String, ByVal lFilename As String, Optional ByVal EnableSsl As Boolean = False) As Boolean
        Dim request As FtpWebRequest = WebRequest.Create(sourcefilepath & "/" & lFilename)

        Try
            Dim credential As New NetworkCredential
            credential.UserName = FTPUsername
            credential.Password = FTPPassword
            request.Credentials = credential
            request.Method = WebRequestMethods.Ftp.DeleteFile

            If EnableSsl = True Then
                request.EnableSsl = True
            End If
            ' GetResponse throws a WebException on an FTP error status such as a missing file, so
            ' that case returns False.
            Dim response1 As FtpWebResponse = request.GetResponse()


            Return True
        Catch ex As WebException
            Return False
        Finally
            request.Abort()
            GC.Collect()
            GC.WaitForFullGCComplete()
            GC.Collect()
            GC.WaitForFullGCComplete()
        End Try

    End Function


    Public Function UploadFileToFTP(ByVal sourcefilepath As String, ByVal RootFolder As String, Optional ByVal EnableSsl As Boolean = False) As Boolean
        Dim filebytes As Byte()
        Dim Filename As String = Path.GetFileName(sourcefilepath)

        'first delete the file if exist

        Dim sourcefile As String = FTPUrl & RootFolder
        ' The result is ignored, so a file that is not yet on the server simply goes on to the
        ' upload.
        deletefile(sourcefile, Filename)

        Dim request As FtpWebRequest = FtpWebRequest.Create(sourcefile + "/" + Filename)
        request.Credentials = New NetworkCredential(FTPUsername, FTPPassword)
        request.Method = WebRequestMethods.Ftp.UploadFile
        If EnableSsl = True Then
            request.EnableSsl = True
        End If


        Dim srcStream As Stream = File.OpenRead(sourcefilepath)
        ' The upper bound is Length - 1, so a 100-byte file gives filebytes(99), which is 100
        ' elements; CInt throws for files larger than Integer.MaxValue.
        ReDim filebytes(CInt(srcStream.Length - 1))
        srcStream.Read(filebytes, 0, filebytes.Length)
        srcStream.Close()

        ' Closing the request stream at End Using completes the upload; there is no Try here, so
        ' errors reach the caller.
        Using ftpstream As Stream = request.GetRequestStream()
            ftpstream.Write(filebytes, 0, filebytes.Length)
        End Using

        Return True

    End Function

    ''' <summary>
    ''' fileName is a local path, and only its file name is used on the server.
    ''' </summary>
    Public Function UploadFtpFile(ByVal folderName As String, ByVal fileName As String, Optional ByVal EnableSsl As Boolean = False) As Boolean

        Dim shortName As String = Path.GetFileName(fileName)
        ' The serverUri parameter should start with the ftp:// scheme.
        Dim serverUri As String = FTPUrl & folderName & "/" & shortName

        ' New Uri throws if serverUri is not an absolute URI, before any request is sent.
        Dim request As FtpWebRequest = TryCast(FtpWebRequest.Create(New Uri(serverUri)), FtpWebRequest)

        ' Request uploading method. ----------------------------------------------'
        request.Method = WebRequestMethods.Ftp.UploadFile

        ' Request the binary transfer.
        request.UseBinary = True
        ' Passive mode has the client open the data connection, and KeepAlive keeps the control
        ' connection open for reuse.
        request.UsePassive = True
        request.KeepAlive = True
        request.Credentials = New NetworkCredential(FTPUsername, FTPPassword)

        If EnableSsl = True Then
            request.EnableSsl = True
        End If


        'Create the Stream 

        Dim srcStream As FileStream = File.OpenRead(fileName)

        ' Try/Finally with no Catch: failures reach the caller, and the local file handle is still
        ' released.
        Try
            Dim buffer() As Byte
            ReDim buffer(CInt(srcStream.Length - 1))
            srcStream.Read(buffer, 0, buffer.Length)
            srcStream.Close()

            ' Create the Stream to upload file.
            '--------------------------------------------------------'
            Dim reqStream As Stream = request.GetRequestStream()

            '-------------- Upload File ---------------------------'
            reqStream.Write(buffer, 0, buffer.Length)
            reqStream.Close()
            reqStream.Flush()

        Finally
            If srcStream IsNot Nothing Then
                srcStream.Dispose()
            End If
        End Try

        Return True

    End Function

    Public Function UploadFile_FTPWebClient(ByVal folderName As String, ByVal fileName As String) As Boolean

        Dim shortName As String = Path.GetFileName(fileName)
        ' No separator is added, so folderName must end with "/" (e.g. "in/" + "a.txt" gives
        ' "in/a.txt").
        Dim serverUri As String = FTPUrl & folderName & shortName

        ' WebClient chooses the FTP upload from the ftp scheme of serverUri, and this path has no
        ' SSL option.
        Dim client As New WebClient()
        client.Credentials = New NetworkCredential(FTPUsername, FTPPassword)

        client.UploadFile(serverUri, fileName)
        Return True

    End Function

    Public Sub CreateTextFile(ByVal lFileName As String, ByVal lErrMessage As String)
        If Not System.IO.Directory.Exists(Application.StartupPath & "\ErrLog") Then
            System.IO.Directory.CreateDirectory(Application.StartupPath & "\ErrLog")
        End If

        ' WriteAllText replaces earlier content, so each log name holds only its last message.
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\ErrLog\" & lFileName, lErrMessage)

    End Sub

End Module
