''' <summary>
''' Shows a caller-supplied message and title in a topmost dialog and records whether the user chose
''' OK. Callers set Info, Title and optionally CancelVisible, which enables or disables the Cancel
''' button, before showing the form. Shown copies these values into the controls. Either button sets
''' the result, clears the message and hides the form, after which Ok can be read.
''' </summary>
Friend Class FormMsgBox
    Dim mInfo As String
    Dim mTitle As String
    Dim mOk As Boolean
    Dim mCancelVisible As Boolean = True
    Friend WriteOnly Property Info() As String
        Set(ByVal value As String)
            mInfo = value
        End Set
    End Property
    Friend WriteOnly Property Title() As String
        Set(ByVal value As String)
            mTitle = value
        End Set
    End Property
    Friend ReadOnly Property Ok() As Boolean
        Get
            Return mOk
        End Get
    End Property
    Friend WriteOnly Property CancelVisible() As Boolean
        Set(ByVal value As Boolean)
            mCancelVisible = value
        End Set
    End Property
    Private Sub FormMsgBox_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '结果为不是OK
        mOk = False
    End Sub

    Private Sub FormMsgBox_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        Me.TopMost = True
        Me.Show()
    End Sub

    Private Sub FormMsgBox_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' The setters only store values, and Shown is what copies them into the controls, so they
        ' must be set before the form is first displayed.
        Me.Text = "  " + mTitle
        '设置文本
        LabelInfo.Text = mInfo
        ButtonCancel.Enabled = mCancelVisible
        ButtonOk.Text = Lang("确  定", "Ok")
        ButtonCancel.Text = Lang("取  消", "Cancel")
        '将在所有其他窗体的前面
        Me.TopMost = True
    End Sub

    Private Sub ButtonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOk.Click
        ' TopMost is cleared before hiding, so the hidden dialog no longer stays above other
        ' windows.
        Me.TopMost = False
        mOk = True
        mInfo = ""
        Me.Hide()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Me.TopMost = False
        mOk = False
        mInfo = ""
        Me.Hide()
    End Sub
End Class
