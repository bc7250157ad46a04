' Status window that shows a title and a detail message without taking focus from the active
' window. Callers set StatusMessage and DetailMessage before it loads, because Load copies them
' into the labels only once.
Partial Public Class HttpProgressForm
    Friend StatusMessage As String = "通信中。暫くお待ち下さい。。。。"
    Friend DetailMessage As String = ""

    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf HttpProgressForm_Load
    End Sub

    Private Sub HttpProgressForm_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        StatusTitleLabel.Text = StatusMessage
        StatusLabel.Text = DetailMessage
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation() As Boolean
        Get
            Return True
        End Get
    End Property
End Class
