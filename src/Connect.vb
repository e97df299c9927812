Imports System.IO
Imports Extensibility
Imports EnvDTE

''' <summary>
''' Holds the DTE that OnConnection stores, so code outside Connect can reach the host; it stays
''' Nothing until OnConnection has run.
''' </summary>
Friend Module AddIn
    ' The automation object that the host hands the add-in in OnConnection.
    Friend VS As DTE
End Module

''' <summary>
''' The add-in's entry point: the host creates it, calls OnConnection, then Exec of its command.
''' </summary>
<CLSCompliant(False)> _
Public Class Connect
    Implements IDTExtensibility2
    Implements IDTCommandTarget

    ''' <summary>
    ''' QueryStatus and Exec answer only to this exact, case-sensitive name; the host stub and the
    ''' tests pass this constant.
    ''' </summary>
    Public Const CommandName As String = "SolutionBackup.Connect.SolutionBackup"

    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As Array) Implements IDTExtensibility2.OnConnection
        ' The cast throws InvalidCastException for anything that is not a DTE; the connect mode
        ' and the add-in instance are not used.
        VS = CType(application, DTE)
    End Sub

    Public Sub OnDisconnection(ByVal disconnectMode As ext_DisconnectMode, ByRef custom As Array) Implements IDTExtensibility2.OnDisconnection
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnStartupComplete(ByRef custom As Array) Implements IDTExtensibility2.OnStartupComplete
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As Array) Implements IDTExtensibility2.OnBeginShutdown
    End Sub

    Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As vsCommandStatusTextWanted, ByRef status As vsCommandStatus, ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus
        ' For any other command, status is left as the caller passed it in.
        If commandName = Connect.CommandName Then
            status = vsCommandStatus.vsCommandStatusSupported Or vsCommandStatus.vsCommandStatusEnabled
        End If
    End Sub

    Public Sub Exec(ByVal commandName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec
        ' Other commands return with handled left False, so the host can route them elsewhere.
        If commandName <> Connect.CommandName Then Exit Sub
        handled = True
        Dim files As New List(Of String)
        ' When GetSolutionFiles returns False, no archive is made at all; an unsaved solution
        ' takes this path.
        If SolutionItemsManager.GetSolutionFiles(files) Then
            Dim zip As New ZipBackup()
            zip.ProgressBarVisible = True
            ' The solution path is the base folder, so entry names are relative to it, as in
            ' "App/Main.vb".
            zip.CreateZipFile(GetArchiveName(), files.ToArray(), SolutionItemsManager.GetActiveSolutionPath())
        End If
    End Sub

    ' expand the macros of the ArchiveFilename setting
    Private Shared Function GetArchiveName() As String
        ' A new manager reads the setting on each run, so a changed setting takes effect on the
        ' next backup without reconnecting.
        Dim name As String = New SolutionSettingsManager("SolutionBackup").ArchiveFilename
        ' Replace is case-sensitive, so "$(datetime)" would stay literal. The default
        ' "$(USERDOCUMENTS)$(SelectedItemName)_$(DATETIME).zip" with solution Sol becomes
        ' "<MyDocuments>/Sol_yyyyMMdd_HHmmss.zip". The separator is added here because the default
        ' has no separator after this macro.
        name = name.Replace("$(USERDOCUMENTS)", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & Path.DirectorySeparatorChar)
        name = name.Replace("$(SelectedItemName)", SolutionItemsManager.GetActiveSolutionName())
        Return name.Replace("$(DATETIME)", DateTime.Now.ToString("yyyyMMdd_HHmmss"))
    End Function

End Class
