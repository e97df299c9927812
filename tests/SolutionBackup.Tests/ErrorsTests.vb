''' <summary>
''' Checks the report that Errors.ErrorMessage shows, as CloseDialogs captures it. The report should
''' name each exception in the inner chain with its message, and it should leave out a
''' TargetInvocationException that only wraps the real failure.
''' </summary>
Public Class ErrorsTests

    <Fact>
    Public Sub ErrorMessageShowsEachExceptionInTheDialog()
        Dim ex As New InvalidOperationException("outer failure", New ArgumentException("inner failure"))
        ' CloseDialogs closes the modal report so that the call returns.
        Dim shown As List(Of String) = CloseDialogs(Sub() Errors.ErrorMessage(ex))

        Dim report As String = Assert.Single(shown)
        Assert.StartsWith("SolutionBackup (", report)
        Assert.Contains("Runtime error:", report)
        Assert.Contains("System.InvalidOperationException", report)
        Assert.Contains("outer failure", report)
        Assert.Contains("System.ArgumentException", report)
        Assert.Contains("inner failure", report)
    End Sub

    <Fact>
    Public Sub ErrorMessageDropsOneReflectionWrapper()
        Dim ex As New Reflection.TargetInvocationException(New FormatException("called method failed"))
        ' The second argument is extra text that is expected in the report.
        Dim report As String = Assert.Single(CloseDialogs(Sub() Errors.ErrorMessage(ex, "while calling")))

        Assert.Contains("while calling", report)
        Assert.Contains("called method failed", report)
        Assert.DoesNotContain("TargetInvocationException", report)
    End Sub

End Class
