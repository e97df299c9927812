Imports EnvDTE
Imports Extensibility
Imports DevEnv

''' <summary>
''' These tests drive Connect through the stub host's DTE, which is built from .sln and project
''' files written to fresh temporary folders.
''' </summary>
Public Class ConnectTests

    ''' <summary>
    ''' This is written as the type of each Project line, so each stub project's Kind takes this
    ''' value.
    ''' </summary>
    Private Const VBProject As String = "{F184B08F-C81C-45F6-A57F-5ABD9991F28F}"

    ' a .sln in folder with one Project line for each project path given
    Private Shared Function WriteSolution(ByVal folder As String, ByVal ParamArray projectPaths() As String) As String
        ' The stub reads only lines that start with "Project(", so this header line does not
        ' affect the stub.
        Dim sln As New Text.StringBuilder("Microsoft Visual Studio Solution File, Format Version 12.00" & vbCrLf)
        For Each projectPath As String In projectPaths
            ' The fields are the type, the name, the path and a fresh GUID. For "App\App.vbproj",
            ' the name is "App" and the path stays relative with backslashes.
            sln.AppendFormat("Project(""{0}"") = ""{1}"", ""{2}"", ""{3}""" & vbCrLf & "EndProject" & vbCrLf,
                             VBProject, Path.GetFileNameWithoutExtension(projectPath), projectPath, Guid.NewGuid().ToString("B"))
        Next
        ' Returns the full path of Sol.sln, which ConnectTo then opens.
        Return WriteFile(folder, "Sol.sln", sln.ToString())
    End Function

    ' a project file holding the ItemGroup given
    Private Shared Sub WriteProject(ByVal folder As String, ByVal projectPath As String, ByVal items As String)
        ' Backslashes become slashes so that a subfolder is created on Linux, where a backslash is
        ' an ordinary filename character. The MSBuild namespace puts every element in it, which
        ' the stub handles by comparing local names only.
        WriteFile(folder, projectPath.Replace("\"c, "/"c), "<Project xmlns=""http://schemas.microsoft.com/developer/msbuild/2003""><ItemGroup>" & items & "</ItemGroup></Project>")
    End Sub

    ' connects the add-in to the host's stand-in over slnFile, as the host does
    Private Shared Function ConnectTo(ByVal slnFile As String) As Connect
        Dim addIn As New Connect()
        ' The stub DTE over slnFile is stored through OnConnection, just as the host would store
        ' it.
        addIn.OnConnection(Host.OpenSolution(slnFile), ext_ConnectMode.ext_cm_AfterStartup, Nothing, Nothing)
        Return addIn
    End Function

    ' runs the command with archives named into archiveFolder; returns the dialogs it showed
    Private Shared Function RunBackup(ByVal addIn As Connect, ByVal archiveFolder As String) As List(Of String)
        Dim settings As New SolutionSettingsManager("SolutionBackup")
        ' The archive lands in archiveFolder, and $(SelectedItemName) becomes the solution's name.
        ' The setting is saved to the registry that the manager reads.
        settings.ArchiveFilename = Path.Combine(archiveFolder, "$(SelectedItemName)_$(DATETIME).zip")
        Try
            Dim handled As Boolean = False
            ' handled is passed ByRef from inside the lambda, so Exec's assignment reaches the
            ' assertion below.
            Dim shown As List(Of String) = CloseDialogs(Sub() addIn.Exec(Connect.CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, handled))
            Assert.True(handled)
            Return shown
        Finally
            ' Removing the value restores the default for later tests, even when Exec throws.
            SolutionSettingsManagerTests.Key.DeleteValue("ArchiveFilename", False)
        End Try
    End Function

    <Fact>
    Public Sub BackupHoldsTheSolutionItsProjectsAndTheirItems()
        Dim folder As String = NewFolder()
        Dim archives As String = NewFolder()
        Dim sln As String = WriteSolution(folder, "App\App.vbproj", "Lib\Lib.vbproj")
        WriteFile(folder, "Sol.suo", "suo")
        ' Several items should not reach the archive: Missing.vb has no file, Common.vb is linked,
        ' and System is a reference with no file. Main.Designer.vb hangs under Main.vb through
        ' DependentUpon, so it is reached only if nested items are walked.
        WriteProject(folder, "App\App.vbproj", "<Compile Include=""Main.vb"" /><Compile Include=""Main.Designer.vb""><DependentUpon>Main.vb</DependentUpon></Compile>" &
                     "<Compile Include=""..\Shared\Common.vb""><Link>Common.vb</Link></Compile><Compile Include=""Missing.vb"" /><Reference Include=""System"" />")
        WriteFile(folder, "App/App.vbproj.user", "user")
        WriteFile(folder, "App/Main.vb", "main")
        WriteFile(folder, "App/Main.Designer.vb", "designer")
        WriteFile(folder, "Shared/Common.vb", "linked")
        WriteProject(folder, "Lib\Lib.vbproj", "<Compile Include=""Class1.vb"" />")
        WriteFile(folder, "Lib/Class1.vb", "class")

        Dim addIn As Connect = ConnectTo(sln)
        Dim status As vsCommandStatus
        addIn.QueryStatus(Connect.CommandName, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled, status)
        ' An empty list means the backup showed no dialog.
        Assert.Empty(RunBackup(addIn, archives))

        Dim archive As String = Assert.Single(Directory.GetFiles(archives))
        Assert.Matches("^Sol_\d{8}_\d{6}\.zip$", Path.GetFileName(archive))
        Dim entries As Dictionary(Of String, String) = ZipBackupTests.ReadArchive(archive)
        ' Sol.suo and App.vbproj.user are not project items but are still expected. Ordinal
        ' ordering gives a fixed order to compare against.
        Assert.Equal(New String() {"App/App.vbproj", "App/App.vbproj.user", "App/Main.Designer.vb", "App/Main.vb", "Lib/Class1.vb", "Lib/Lib.vbproj", "Sol.sln", "Sol.suo"},
                     entries.Keys.OrderBy(Function(k) k, StringComparer.Ordinal))
        Assert.Equal("designer", entries("App/Main.Designer.vb"))
    End Sub

    <Fact>
    Public Sub ProjectOutsideTheSolutionFolderIsLeftOutWithAWarning()
        Dim folder As String = NewFolder()
        Dim archives As String = NewFolder()
        ' The solution lives in folder/Sol, and the second project's "..\" path puts it outside
        ' that folder.
        Dim sln As String = WriteSolution(Path.Combine(folder, "Sol"), "App\App.vbproj", "..\Outside\Outside.vbproj")
        WriteProject(folder, "Sol\App\App.vbproj", "")
        WriteProject(folder, "Outside\Outside.vbproj", "")

        Dim warning As String = Assert.Single(RunBackup(ConnectTo(sln), archives))

        Assert.StartsWith("Some projects have been excluded from backup", warning)
        Assert.Contains("- Outside", warning)
        ' Only the solution file and the App project file are expected in the archive.
        Assert.Equal(New String() {"Sol.sln", "App/App.vbproj"}, ZipBackupTests.ReadArchive(Assert.Single(Directory.GetFiles(archives))).Keys)
    End Sub

    <Fact>
    Public Sub UnsavedSolutionIsNotBackedUp()
        Dim archives As String = NewFolder()

        ' New.sln is never written, so the stub marks the solution unsaved and gives it no
        ' projects.
        Dim message As String = Assert.Single(RunBackup(ConnectTo(Path.Combine(NewFolder(), "New.sln")), archives))

        Assert.EndsWith("Please save solution first...", message)
        Assert.Empty(Directory.GetFiles(archives))
    End Sub

    <Fact>
    Public Sub ProjectFilesFallBackToFileNameAndTakeItemsWithoutIsLink()
        Dim folder As String = NewFolder()
        ' An empty solution in the same folder is connected first, so the DTE field is set over
        ' that folder before GetProjectFiles runs.
        ConnectTo(WriteSolution(folder))
        Dim projectFile As String = WriteFile(folder, "App/App.vbproj", "<Project />")
        Dim itemFile As String = WriteFile(folder, "App/Main.vb", "main")
        ' Reading IsLink throws ArgumentException, and the item is still expected among the files.
        ' ProjectItems is Nothing, so the item has no children.
        Dim item As ProjectItem = AutomationProxy.Make(Of ProjectItem)("Kind", EnvDTE.Constants.vsProjectItemKindPhysicalFile,
            "Properties", AutomationProxy.Make(Of Properties)("Item(IsLink)", New ArgumentException("IsLink")),
            "FileCount", CShort(1), "FileNames(1)", itemFile, "ProjectItems", Nothing)
        ' Reading FullName throws, so the project's path can come only from FileName.
        Dim project As Project = AutomationProxy.Make(Of Project)("FullName", New NotImplementedException(), "FileName", projectFile,
            "Kind", VBProject, "ProjectItems", AutomationProxy.Make(Of ProjectItems)("GetEnumerator", {item}))
        Dim files As New List(Of String)

        Assert.True(SolutionItemsManager.GetProjectFiles(project, files))
        ' The project file is expected first, then its item.
        Assert.Equal(New String() {projectFile, itemFile}, files)
    End Sub

End Class
