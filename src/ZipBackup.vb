Imports System.Threading
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Checksum

''' <summary>
''' Compresses a list of files into one ZIP archive on the calling thread. Between files it raises
''' events and pumps messages, so a Cancel click can be seen.
''' </summary>
Public Class ZipBackup
    Public ProgressBarVisible As Boolean = False
    Public ProgressBarOwner As Form = Nothing
    ''' <summary>
    ''' Set by Cancel and cleared when CreateZipFile starts.
    ''' </summary>
    Private mCancelRequested As Boolean = False

    ''' <summary>
    ''' Carries the bytes written so far across all files, the combined size of all files, and the
    ''' path of the file just finished.
    ''' </summary>
    Public Class CompressionProgressEventArgs
        Inherits System.EventArgs

        Public ReadOnly BytesRead As Int64
        Public ReadOnly TotalBytes As Int64
        Public ReadOnly Filename As String

        Public Sub New(ByVal BytesRead As Int64, ByVal TotalBytes As Int64, ByVal Filename As String)
            Me.BytesRead = BytesRead
            Me.TotalBytes = TotalBytes
            Me.Filename = Filename
        End Sub
    End Class

    Public Delegate Sub CompressionStartedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub CompressionCompletedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub CompressionProgressEventHandler(ByVal sender As Object, ByVal e As CompressionProgressEventArgs)


    ' events handled by clients
    Public Event [CompressionStarted] As CompressionStartedEventHandler
    Public Event [CompressionCompleted] As CompressionCompletedEventHandler
    Public Event [CompressionProgress] As CompressionProgressEventHandler


    ' public boolean read-only property that exposes read-only access to the thread stop flag.
    Public ReadOnly Property CancelRequested() As Boolean
        Get
            Return mCancelRequested
        End Get
    End Property


    ' sets the thread stop flag...
    Public Sub [Cancel]()
        mCancelRequested = True
    End Sub

    ' Creates the Zip file back end object and adds the file to be compressed.
    ' Throws an exception if the source file does not exist.
    Public Function CreateZipFile(ByVal ZipFileName As String, _
                                  ByVal SourceFile As String) As Boolean
        ' With an empty relative path, the entry name is the full source path.
        Return CreateZipFile(ZipFileName, New String() {SourceFile}, "")
    End Function

    ' Creates the Zip file back end object and adds all the files specified 
    ' Throws an exception if the source file does not exist.
    Public Function CreateZipFile(ByVal ZipFileName As String, _
                                  ByVal SourceFiles() As String, _
                                  ByVal relativePath As String) As Boolean
        mCancelRequested = False
        ' make sure the relative path ends with a directory separator
        If relativePath.Length > 0 AndAlso Not relativePath.EndsWith(CStr(Path.DirectorySeparatorChar)) Then
            ' The separator is appended so the cut below drops it too. For example, "C:\Sol"
            ' becomes "C:\Sol\" (7 characters), and "C:\Sol\src\a.vb" is stored as "src\a.vb".
            relativePath &= CStr(Path.DirectorySeparatorChar)
        End If
        Dim ProgressForm As frmProgress
        Dim BytesProcessed As Int64 = 0          ' initialize the bytes processed member variable.
        Dim TotalFileSize As Int64 = 0
        ' create a ZIP output stream object and associate it with
        ' the file that is passed in to this routine...
        ' Note that the file will be deleted and re-created if is already extsts.
        Dim ZipObject As New ZipOutputStream(System.IO.File.Create(ZipFileName))

        ' File.Create runs before this Try, so a failure creating the archive propagates to the
        ' caller instead of returning False. An existing archive of that name is truncated.
        Try

            ' warn client that we're stating a compression process now :-)
            RaiseEvent CompressionStarted(Me, EventArgs.Empty)

            ' enumerate all files and compute total size
            Dim sourceFile As String
            ' Sizes are summed before anything is written. A missing source file throws here, and
            ' the Catch then deletes the archive.
            For Each sourceFile In SourceFiles
                Dim fi As New System.IO.FileInfo(sourceFile)
                TotalFileSize += fi.Length
            Next

            ' show progress bar (if required
            If ProgressBarVisible Then
                ProgressForm = New frmProgress(Me)
                ProgressForm.Show(ProgressBarOwner)
            End If

            ' create the CRC execution object
            Dim objCrc32 As New Crc32()

            ' specify the desired compression level (this is a bit arbitrary).
            ZipObject.SetLevel(7)

            ' enumerate all strings contained by the array and process them
            Dim fileName As String
            ' Entry names drop the first relativePath.Length characters without comparing them, so
            ' every source file must lie beneath relativePath.
            Dim relativePathLength As Int32 = relativePath.Length
            ' Progress is raised once per file, after the whole file is written, so the reported
            ' bytes jump file by file. Cancellation is checked only between files.
            For Each sourceFile In SourceFiles
                ' this will be the name that the ZIP utility will display for the current file.
                If sourceFile.Length > relativePathLength Then
                    fileName = sourceFile.Substring(relativePathLength)
                Else
                    fileName = sourceFile
                End If

                ' create a ZIP entry for the current file
                Dim ZipEntryObj As New ZipEntry(fileName)

                ' create an input file stream that will be used read source file's content. Data stream pointer 
                ' will be automatically set to point to the first byte in the file.
                Using fileStream As FileStream = System.IO.File.OpenRead(sourceFile)

                ' specify the size of the buffer
                Dim Buffer(199999) As Byte

                Dim BytesRead As Int64 = 0

                ' re-initialize the CRC object to handle the new data stream.
                objCrc32.Reset()

                ' begin to save the actual Zip entry information to file...
                ZipObject.PutNextEntry(ZipEntryObj)

                ' read the source file stream one buffer at time and place the output 
                ' into the Zip file.
                Do While (fileStream.Position < fileStream.Length)
                    ' Read may return fewer bytes than the buffer holds. Only that count is
                    ' written and added to the CRC.
                    BytesRead = fileStream.Read(Buffer, 0, Buffer.Length)
                    ZipObject.Write(Buffer, 0, CInt(BytesRead))  ' write the compressed data to the Zip file.
                    objCrc32.Update(New ArraySegment(Of Byte)(Buffer, 0, CInt(BytesRead)))  ' update the CRC count based on the total bytes
                    ' compressed in the most recent operation.
                    BytesProcessed += BytesRead                 ' update the total number of bytes read and compressed so far.
                Loop

                ' raise an event to show the current progress through the compression operation
                RaiseEvent CompressionProgress(Me, New CompressionProgressEventArgs(BytesProcessed, TotalFileSize, sourceFile))

                ' let the user interface process pending messages (and a cancel request)
                System.Windows.Forms.Application.DoEvents()

                ' set the CRC property for the current file.
                ZipEntryObj.Crc = objCrc32.Value

                ' get this file's last modify date so it can be saved in the Zip file and
                ' compared to in the future...
                ZipEntryObj.DateTime = System.IO.File.GetLastWriteTime(sourceFile)

                ' set the size for the current Zip entry.
                ZipEntryObj.Size = fileStream.Length

                ' clean up by closing the current file stream, also when a read or write throws.
                End Using

                ' check the thread's cancelled flag before continuing
                If mCancelRequested Then Exit For
            Next

            ' when this point is reached, all files have been compressed and written
            ' to the Zip output stream.  So we finalize the current ZIP output
            ' stream and close it.
            ZipObject.Finish()
            ' Finish must come before Close for the archive to be complete. CompressionCompleted
            ' is raised even after a cancel, before the partial archive is deleted.
            ZipObject.Close()

            ' warn client we're done
            RaiseEvent [CompressionCompleted](Me, EventArgs.Empty)

            ' If we got here because the user cancelled then remove the partially 
            ' written zip file and report failure to the client.
            If mCancelRequested Then
                ' try to delete file if already exists
                Try
                    ' A failed delete is ignored; the result is False either way.
                    System.IO.File.Delete(ZipFileName)
                Catch
                End Try
                Return False
            End If

            Return True

        Catch E As Exception
            ' Report any exceptions back to the consumer.  
            ErrorMessage(E)
            ' close the archive first, so its handle does not block the delete
            Try
                ZipObject.Close()
            Catch
            End Try
            ' try to delete file if already exists
            Try
                ' The exception goes to ErrorMessage and is not rethrown, so callers see only
                ' False.
                System.IO.File.Delete(ZipFileName)
            Catch
            End Try
            Return False
        End Try
    End Function

End Class
