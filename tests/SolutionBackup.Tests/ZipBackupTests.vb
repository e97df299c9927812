Imports ICSharpCode.SharpZipLib.Zip

Public Class ZipBackupTests

    ' each entry of the archive, by name, with its text
    Friend Shared Function ReadArchive(ByVal archive As String) As Dictionary(Of String, String)
        ' Add throws if two entries share a name.
        Dim entries As New Dictionary(Of String, String)
        Using zip As New ZipFile(archive)
            For Each entry As ZipEntry In zip
                Using reader As New StreamReader(zip.GetInputStream(entry))
                    entries.Add(entry.Name, reader.ReadToEnd())
                End Using
            Next
        End Using
        Return entries
    End Function

    <Fact>
    Public Sub FilesGoInUnderNamesRelativeToTheFolder()
        Dim folder As String = NewFolder()
        Dim files As String() = {WriteFile(folder, "a.txt", "alpha"), WriteFile(folder, "sub/b.txt", "bravo!")}
        Dim archive As String = Path.Combine(NewFolder(), "out.zip")
        Dim zip As New ZipBackup()
        Dim raised As New List(Of String)
        AddHandler zip.CompressionStarted, Sub() raised.Add("started")
        AddHandler zip.CompressionProgress, Sub(s, e) raised.Add(String.Format("{0}/{1} {2}", e.BytesRead, e.TotalBytes, e.Filename))
        AddHandler zip.CompressionCompleted, Sub() raised.Add("completed")

        ' folder is the base, so the entry names are relative to it.
        Assert.True(zip.CreateZipFile(archive, files, folder))

        Dim entries = ReadArchive(archive)
        Assert.Equal(New String() {"a.txt", "sub/b.txt"}, entries.Keys)
        Assert.Equal(New String() {"alpha", "bravo!"}, entries.Values)
        ' BytesRead is cumulative: "alpha" gives 5 of 11, and "bravo!" adds 6 to make 11 of 11.
        ' Filename is the full source path.
        Assert.Equal(New String() {"started", "5/11 " & files(0), "11/11 " & files(1), "completed"}, raised)

        ' With no base folder given, the entry name is the file's full path.
        Assert.True(zip.CreateZipFile(archive, files(1)))
        ' a ZIP entry name never starts with a separator
        Assert.Equal(files(1).TrimStart("/"c), Assert.Single(ReadArchive(archive).Keys))
    End Sub

    <Fact>
    Public Sub CancelDeletesTheArchiveAndTheNextBackupRuns()
        Dim folder As String = NewFolder()
        Dim files As String() = {WriteFile(folder, "a.txt", "alpha"), WriteFile(folder, "b.txt", "")}
        Dim archive As String = Path.Combine(NewFolder(), "out.zip")
        ' ProgressBarVisible shows the progress window, whose Cancel button is pressed below.
        Dim zip As New ZipBackup With {.ProgressBarVisible = True}
        Dim progressHandled As Integer = 0
        AddHandler zip.CompressionProgress,
            Sub()
                progressHandled += 1
                ' Cancel is pressed only on the first progress event.
                If progressHandled = 1 Then
                    Dim window As Form = Application.OpenForms.Cast(Of Form)().Single(Function(f) TypeOf f Is frmProgress)
                    CType(window.Controls.Find("btnCancel", True).Single(), Button).PerformClick()
                End If
            End Sub

        ' A cancelled run returns False, raises no further progress, deletes the archive and
        ' closes the window.
        Assert.False(zip.CreateZipFile(archive, files, folder))
        Assert.Equal(1, progressHandled)
        Assert.False(File.Exists(archive))
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmProgress)

        ' only an empty file: 0 bytes in all
        Dim result As Boolean = False
        ' With 0 bytes in total, the bar is shown full, with no division by zero and no error
        ' dialog.
        Assert.Empty(CloseDialogs(Sub() result = zip.CreateZipFile(archive, {files(1)}, folder)))
        Assert.True(result)
        Assert.Equal("b.txt", Assert.Single(ReadArchive(archive).Keys))
    End Sub

    <Fact>
    Public Sub MissingSourceFileShowsTheErrorAndLeavesNoArchive()
        Dim archive As String = Path.Combine(NewFolder(), "out.zip")
        Dim result As Boolean = True
        ' The missing source file should raise an error dialog that names FileNotFoundException.
        Dim shown = CloseDialogs(Sub() result = New ZipBackup().CreateZipFile(archive, Path.Combine(NewFolder(), "missing.txt")))

        Assert.False(result)
        Assert.False(File.Exists(archive))
        Assert.Contains("FileNotFoundException", Assert.Single(shown))
        ' Linux lets an open file be deleted, so look for a handle still open on the archive
        Dim ls As Process = Process.Start(New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Each open file of the process shows in this listing as a link to its path.
        Assert.DoesNotContain(archive, ls.StandardOutput.ReadToEnd())
    End Sub

End Class
