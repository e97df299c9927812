Imports System.IO
Imports EnvDTE

''' <summary>
''' Collects paths for backup: the solution, its .suo, and each project's file, .user file and item
''' files.
''' </summary>
<CLSCompliant(False)> _
Public Class SolutionItemsManager
    ' list of valid Item Kind
    Shared VALID_ELEMENTS() As String = {EnvDTE.Constants.vsProjectItemKindPhysicalFile, "{d183a3d8-5fd8-494b-b014-37f57b35e655}"}

    ' get a reference to the (active) solution
    Public Shared Function GetActiveSolution() As Solution
        Return VS.Solution
    End Function


    ' get active solution name
    Public Shared Function GetActiveSolutionName() As String
        Return Path.GetFileNameWithoutExtension(GetActiveSolution.FullName)
    End Function


    ' get active solution folder
    Public Shared Function GetActiveSolutionPath() As String
        Return Path.GetDirectoryName(GetActiveSolution.FullName)
    End Function


    ' get a FileInfo object for the solution
    Public Shared Function GetActiveSolutionFileInfo() As FileInfo
        Return New FileInfo(GetActiveSolution.FullName)
    End Function


    ' returns a collection of all files in the solution
    ' (all quoted paths are embedded in an array)
    Public Shared Function GetSolutionFiles(ByVal coll As List(Of String)) As Boolean
        ' coll is cleared first, so after a False return it holds only what was gathered before
        ' the failure. An unsaved solution leaves it empty.
        Try
            ' clear the array (don't need to keep previous items)
            coll.Clear()

            ' create the list of discarded projects
            Dim discardedProjects As New List(Of Project)

            ' if the solution is save, enumerate all projects 
            If GetActiveSolution.Saved Then
                ' add the solution itself
                coll.Add(GetActiveSolution.FullName)
                ' do the same for the SUO file, if it exists
                Dim suoFile As String = GetActiveSolutionPath() & "\" & Path.GetFileNameWithoutExtension(GetActiveSolution.FullName) & ".suo"
                ' The .suo is looked for next to the solution file, under the same base name.
                If File.Exists(suoFile) Then
                    coll.Add(suoFile)
                End If
                ' enumerate all projects of this solution
                For Each Proj As Project In GetActiveSolution.Projects
                    ' call a specialized routine to do most of the work
                    GetProjectFiles(Proj, coll, discardedProjects)
                Next

                ' if we had problems with some project, advertise user
                If discardedProjects.Count Then
                    ' Discarded projects only trigger this warning. The method still returns True,
                    ' and the backup goes ahead without them.
                    Dim msg As String = "WARNING:" & vbCrLf & _
                        "one or more projects are saved in a folder outside current solution folder or on a different drive." & vbCrLf & _
                        "SolutionBackup can't manage them (otherwise ZIP archive would be out of standard)." & _
                        vbCrLf & vbCrLf & "Solution folder:" & vbCrLf & GetActiveSolutionPath() & vbCrLf & _
                        vbCrLf & "Discarded projects:" & vbCrLf
                    For Each proj As Project In discardedProjects
                        msg &= "- " & proj.Name & vbCrLf
                    Next
                    MsgBox(msg, MsgBoxStyle.Exclamation, "Some projects have been excluded from backup")
                End If
                Return True
            Else
                MsgBox("Please save solution first...", MsgBoxStyle.Exclamation, Nothing)
                Return False
            End If
        Catch ex As Exception
            ErrorMessage(ex)
            Return False
        End Try
    End Function


    ' Get the full path of all files associated with the given project & items
    '  Return True if no error
    Public Shared Function GetProjectFiles(ByVal project As EnvDTE.Project, _
        ByVal coll As List(Of String), Optional ByRef discardedProjects As List(Of EnvDTE.Project) = Nothing) As Boolean

        ' The list is created when omitted, so callers need not track discarded projects.
        If discardedProjects Is Nothing Then
            discardedProjects = New List(Of EnvDTE.Project)
        End If

        Try
            Dim currSourcePath As String = GetActiveSolutionPath()
            Dim projFullName As String = String.Empty
            Try
                ' If FullName throws NotImplementedException, FileName is tried. If that also
                ' fails, the project is discarded. Any other exception reaches the outer Catch.
                projFullName = project.FullName
            Catch ex As NotImplementedException
                Try
                    projFullName = project.FileName
                Catch ex2 As Exception
                    ' add to the collection of discarded projects
                    discardedProjects.Add(project)
                    Return False
                End Try
            End Try

            ' add the missing extension to .vdproj projects
            If project.Kind = "{54435603-DBB4-11D2-8724-00A0C9A8B90C}" AndAlso projFullName.ToLower.EndsWith(".vdproj") = False Then
                ' For this Kind, ".vdproj" is appended when missing so the File.Exists checks
                ' below can find the project file.
                projFullName &= ".vdproj"
            End If

            ' don't re-add to array special projects due to extensive search
            If IsSpecialProject(projFullName) = False Then
                ' ignore projects not beneath the solution path
                If projFullName.IndexOf("..\") >= 0 OrElse projFullName.ToLower.StartsWith(currSourcePath.ToLower) = False Then
                    ' add to the collection of discarded projects
                    discardedProjects.Add(project)
                Else
                    ' add this project itself
                    If File.Exists(projFullName) Then
                        ' Only projects whose path starts with the solution folder (ignoring case)
                        ' and contains no "..\" reach here. The project file is added only if it
                        ' exists, but its items are searched either way.
                        coll.Add(projFullName)
                        ' do the same for the USER file, if it exists
                        If File.Exists(projFullName & ".user") Then
                            coll.Add(projFullName & ".user")
                        End If
                    End If
                    ' add all project items
                    _getProjectItems(project.ProjectItems, coll)
                End If
            End If

            Return True
        Catch ex As Exception
            ErrorMessage(ex)
            Return False
        End Try
    End Function


    ' return true for special projects (misc files, solution items etc)
    Private Shared Function IsSpecialProject(ByVal name As String) As Boolean
        ' Projects matching this are skipped entirely: neither added nor discarded.
        Return (name.IndexOf("<MiscFiles>") >= 0)
    End Function

    ''' <summary>
    ''' Adds the existing files of the given items and all their descendants to coll.
    ''' </summary>
    Private Shared Sub _getProjectItems(ByVal items As EnvDTE.ProjectItems, ByVal coll As List(Of String))
        Try
            If items Is Nothing Then Exit Sub
            For Each item As ProjectItem In items
                ' get kind of this item
                Dim kind As String
                Try
                    ' Only items whose Kind exactly matches an entry of VALID_ELEMENTS, letter
                    ' case included, are collected. An unreadable Kind counts as empty and is
                    ' skipped, but its children are still searched.
                    kind = item.Kind
                Catch ex As Exception
                    kind = String.Empty
                End Try
                ' skip items that can't be analysed
                If Not String.IsNullOrEmpty(kind) AndAlso Array.IndexOf(VALID_ELEMENTS, kind) >= 0 Then
                    Dim isLink As Boolean
                    Try
                        ' A missing or unimplemented IsLink property counts as not linked. Any
                        ' other exception ends this level through the outer Catch.
                        isLink = CBool(item.Properties.Item("IsLink").Value)
                    Catch ex As NotImplementedException
                        isLink = False
                    Catch ex As ArgumentException
                        isLink = False
                    End Try
                    If Not isLink Then
                        ' get all the files associated with this item
                        For i As Integer = 1 To item.FileCount
                            If File.Exists(item.FileNames(i)) Then
                                coll.Add(item.FileNames(i))
                            End If
                        Next
                    End If
                End If
                ' recurse into the child sub-items, if any
                If item.ProjectItems Is Nothing = False Then
                    ' An error in a child level is caught inside that call, so the remaining items
                    ' at this level are still processed.
                    _getProjectItems(item.ProjectItems, coll)
                End If
            Next
        Catch ex As Exception
            ErrorMessage(ex)
        End Try
    End Sub

End Class
