''' <summary>
''' Shows the report that Errors.ErrorMessage builds.
''' </summary>
Public Class frmRuntimeError

    Public Sub New()
        InitializeComponent()
        Me.Text = GetNameAndVersion()
    End Sub

    Public Property ErrorMessage() As String
        Get
            Return txtMessage.Text
        End Get
        Set(ByVal value As String)
            txtMessage.Text = value
        End Set
    End Property

End Class
