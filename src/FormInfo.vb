''' <summary>
''' A small message form: Info is shown in a read-only box (and line by line in a list when
''' ListVisible); [Yes] or [OK] closes it, and Yes / Ok tell which was pressed. Lock leaves only
''' [OK], for a message that allows no choice; without it [OK] reads [No].
''' </summary>
Public Class FormInfo
    Inherits System.Windows.Forms.Form

    Private TextBoxInfo As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
    Private ListBoxInfo As New ListBox With {.Dock = DockStyle.Bottom, .Height = 96, .Visible = False}
    Private PanelButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
    Private WithEvents ButtonOk As New Button With {.Text = "确定(&O)", .Name = "ButtonOk"}
    Private WithEvents ButtonYes As New Button With {.Text = "是(&Y)", .Name = "ButtonYes"}

    Public Property Yes As Boolean
    Public Property Ok As Boolean

    Public Sub New()
        Me.ClientSize = New Size(420, 200)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        PanelButtons.Controls.AddRange(New Control() {ButtonOk, ButtonYes})
        Me.Controls.AddRange(New Control() {TextBoxInfo, ListBoxInfo, PanelButtons})
        Me.AcceptButton = ButtonOk
    End Sub

    Public WriteOnly Property Info As String
        Set(ByVal value As String)
            TextBoxInfo.Text = value
            ListBoxInfo.Items.Clear()
            ListBoxInfo.Items.AddRange(Split(value, vbCrLf))
        End Set
    End Property

    Public WriteOnly Property Lock As Boolean
        Set(ByVal value As Boolean)
            ButtonYes.Visible = Not value
            ButtonOk.Text = If(value, "确定(&O)", "否(&N)")
        End Set
    End Property

    Public WriteOnly Property ListVisible As Boolean
        Set(ByVal value As Boolean)
            ListBoxInfo.Visible = value
        End Set
    End Property

    Private Sub ButtonOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOk.Click
        Ok = True
        Me.Close()
    End Sub

    Private Sub ButtonYes_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonYes.Click
        Yes = True
        Me.Close()
    End Sub
End Class

''' <summary>
''' The message box FormSetting.Msg shows: a FormInfo under the name the form's field uses.
''' </summary>
Public Class FormMsgBox
    Inherits FormInfo
End Class
