Imports Microsoft.Win32

Public Class SolutionSettingsManagerTests

    ''' <summary>
    ''' This is opened or created under the current user, and ConnectTests also uses it to clear
    ''' ArchiveFilename.
    ''' </summary>
    Friend Shared ReadOnly Key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\GalroVia\SolutionBackup")

    <Fact>
    Public Sub ArchiveFilenameDefaultsUntilSaved()
        ' Passing False means no exception is thrown when the value is already absent.
        Key.DeleteValue("ArchiveFilename", False)
        Dim settings As New SolutionSettingsManager("SolutionBackup")
        Try
            ' With no stored value, the default with all three macros comes back.
            Assert.Equal("$(USERDOCUMENTS)$(SelectedItemName)_$(DATETIME).zip", settings.ArchiveFilename)
            settings.ArchiveFilename = "backup.zip"
            ' A fresh manager reads the value back from the registry.
            Assert.Equal("backup.zip", New SolutionSettingsManager("SolutionBackup").ArchiveFilename)
        Finally
            Key.DeleteValue("ArchiveFilename", False)
        End Try
    End Sub

    <Fact>
    Public Sub FormLocationAndSizeComeBack()
        ' Settings are kept per form name under DialogSettings. Clearing them first means no
        ' earlier run's bounds interfere.
        Key.DeleteSubKeyTree("DialogSettings\SettingsTestForm", False)
        Dim settings As New SolutionSettingsManager("SolutionBackup")
        Using f As New Form With {.Name = "SettingsTestForm", .StartPosition = FormStartPosition.Manual}
            f.SetBounds(40, 30, 300, 200)
            settings.SaveFormLocationSize(f)
            f.SetBounds(0, 0, 250, 150)
            settings.LoadFormLocationSize(f)
            Assert.Equal(New Drawing.Rectangle(40, 30, 300, 200), f.Bounds)

            Dim screen As Drawing.Rectangle = System.Windows.Forms.Screen.GetBounds(f)
            ' This leaves only 100 pixels of the form on its screen.
            f.Left = screen.Right - 100
            settings.SaveFormLocationSize(f)
            settings.LoadFormLocationSize(f)
            ' Loading such a position puts the form at its screen's top-left corner and keeps the
            ' saved size.
            Assert.Equal(New Drawing.Rectangle(screen.Location, New Drawing.Size(300, 200)), f.Bounds)
        End Using
    End Sub

End Class
