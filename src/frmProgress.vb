''' <summary>
''' Shows how far a ZipBackup has got, and lets the user cancel it.
''' </summary>
Public Class frmProgress

    Private WithEvents mZip As ZipBackup

    Public Sub New(ByVal zip As ZipBackup)
        InitializeComponent()
        mZip = zip
    End Sub

    Private Sub mZip_CompressionProgress(ByVal sender As Object, ByVal e As ZipBackup.CompressionProgressEventArgs) Handles mZip.CompressionProgress
        ' A total of 0 bytes (only empty files) shows the bar full.
        If e.TotalBytes > 0 Then
            pbProgress.Value = CInt(e.BytesRead * pbProgress.Maximum \ e.TotalBytes)
        Else
            pbProgress.Value = pbProgress.Maximum
        End If
        lblFile.Text = e.Filename
    End Sub

    Private Sub mZip_CompressionCompleted(ByVal sender As Object, ByVal e As EventArgs) Handles mZip.CompressionCompleted
        mZip = Nothing
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        mZip.Cancel()
    End Sub

End Class
