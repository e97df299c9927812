Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Dialogs

    ''' <summary>
    ''' Runs action on this thread; each modal dialog it opens is recorded, as its title and text,
    ''' and closed. ShowDialog pumps messages, so the timer ticks while a dialog waits.
    ''' </summary>
    Function CloseDialogs(ByVal action As Action) As List(Of String)
        Dim seen As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Modal).ToList()
                                       seen.Add(f.Text & vbLf & TextOf(f))
                                       f.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return seen
    End Function

    ' Mono's message box draws its text; other dialogs hold it in their controls
    Private Function TextOf(ByVal f As Form) As String
        Dim drawn As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        If drawn IsNot Nothing Then Return CStr(drawn.GetValue(f))
        Return String.Join(vbLf, f.Controls.Cast(Of Control)().Select(Function(c) c.Text))
    End Function

    ' a new empty folder
    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' writes text to folder/relative, making its folder
    Function WriteFile(ByVal folder As String, ByVal relative As String, ByVal text As String) As String
        Dim file As String = Path.Combine(folder, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
        Return file
    End Function

End Module
