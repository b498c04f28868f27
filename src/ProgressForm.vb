''' <summary>
''' Progress dialog whose Cancel button sets _cancelled and then disables itself, so cancellation is
''' requested only once; the window has no working close command.
''' </summary>
Friend NotInheritable Class ProgressForm
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()

    End Sub

    Friend _cancelled As Boolean = False
    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        _cancelled = True
        ButtonCancel.Enabled = False
    End Sub

    Private Sub ProgressForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        AppHost.ShowWindowXP(Me)

    End Sub

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Const CS_DBLCLKS As Integer = &H8
            Const CS_NOCLOSE As Integer = &H200
            Dim cp As System.Windows.Forms.CreateParams = MyBase.CreateParams
            ' Assigning replaces the base class styles; CS_NOCLOSE disables Close on the window
            ' menu and the title-bar close button.
            cp.ClassStyle = CS_NOCLOSE Or CS_DBLCLKS

            Return cp
        End Get
    End Property

End Class
