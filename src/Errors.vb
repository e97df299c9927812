' All overloads end in the single-string ErrorMessage, which shows text in a modal frmRuntimeError
' dialog; the exception overloads first build a report that walks the inner-exception chain.
' GetNameAndVersion formats the running assembly's name and three-part version.
Imports System.Windows.Forms
Imports System.Reflection
Public Class Errors

    Public Shared Sub ErrorMessage(ByVal Message As String)
        ' Using disposes the form once the modal dialog closes.
        Using RE As New frmRuntimeError
            RE.ErrorMessage = Message
            RE.ShowDialog()
        End Using
    End Sub

    Public Shared Sub ErrorMessage(ByVal Format As String, ByVal ParamArray args As Object())
        ErrorMessage(String.Format(Format, args))
    End Sub

    Public Shared Sub ErrorMessage(ByVal ex As Exception, ByVal Format As String, ByVal ParamArray args As Object())
        ErrorMessage(ex, String.Format(Format, args))
    End Sub

    Public Shared Sub ErrorMessage(ByVal ex As Exception)
        ErrorMessage(ex, "")
    End Sub

    Public Shared Sub ErrorMessage(ByVal ex As Exception, ByVal Messaggio As String)
        Dim ErrorString As New Text.StringBuilder(500)
        ErrorString.Append("Runtime error: " & vbNewLine)
        ErrorString.Append(Messaggio)
        ' Only an outermost TargetInvocationException is skipped, as it wraps the error raised by
        ' a reflected call.
        If TypeOf ex Is Reflection.TargetInvocationException AndAlso _
            ex.InnerException IsNot Nothing Then
            ex = ex.InnerException
        End If

        ' The loop body runs before the test, so ex must not be Nothing on entry.
        Do
            ErrorString.Append(vbNewLine) 'Risale la coda delle eccezioni al suo interno 
            ErrorString.Append("--------------------------------------------------" & vbNewLine)
            ErrorString.AppendFormat("Error: {0}{1}", ex.GetType().ToString(), vbNewLine)
            ErrorString.AppendFormat("Message: {0}{1}", ex.Message, vbNewLine)
            ' The placeholders are swapped: the newline comes before the trace, and the next
            ' block's leading newline ends it.
            ErrorString.AppendFormat("Stack trace: {1}{0}", ex.StackTrace, vbNewLine)

            ex = ex.InnerException
        Loop While ex IsNot Nothing

        ErrorString.AppendFormat("{0}{0}{0}", vbNewLine)

        ErrorMessage(ErrorString.ToString())

    End Sub

    Protected Friend Shared Function GetNameAndVersion() As String
        Dim Nome As AssemblyName = Assembly.GetExecutingAssembly.GetName()

        Return String.Format("{0} ({1})", Nome.Name, Nome.Version.ToString(3))
    End Function

End Class
