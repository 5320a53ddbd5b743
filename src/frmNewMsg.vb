'新短信：手机号码、姓名、单位、内容，发送一条短信
Public Class frmNewMsg
    Inherits Form

    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents TextBox3 As TextBox
    Friend WithEvents TextBox4 As TextBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.Label1 = New Label
        Me.Label2 = New Label
        Me.Label3 = New Label
        Me.Label4 = New Label
        Me.TextBox1 = New TextBox
        Me.TextBox2 = New TextBox
        Me.TextBox3 = New TextBox
        Me.TextBox4 = New TextBox
        Me.Button1 = New Button
        Me.Button2 = New Button
        Me.Button3 = New Button
        Me.Label1.Location = New Point(12, 15)
        Me.Label1.Text = "手机号码"
        Me.Label2.Location = New Point(12, 42)
        Me.Label2.Text = "姓名"
        Me.Label3.Location = New Point(12, 69)
        Me.Label3.Text = "单位"
        Me.Label4.Location = New Point(12, 96)
        Me.Label4.Text = "内容"
        Me.TextBox1.Location = New Point(118, 12)
        Me.TextBox1.Size = New Size(354, 21)
        Me.TextBox2.Location = New Point(118, 39)
        Me.TextBox2.Size = New Size(354, 21)
        Me.TextBox3.Location = New Point(118, 66)
        Me.TextBox3.Size = New Size(354, 21)
        Me.TextBox4.Location = New Point(118, 93)
        Me.TextBox4.Size = New Size(354, 120)
        Me.TextBox4.Multiline = True
        Me.Button1.Location = New Point(235, 222)
        Me.Button1.Size = New Size(75, 23)
        Me.Button1.Text = "常用短信"
        Me.Button2.Location = New Point(316, 222)
        Me.Button2.Size = New Size(75, 23)
        Me.Button2.Text = "发送"
        Me.Button3.Location = New Point(397, 222)
        Me.Button3.Size = New Size(75, 23)
        Me.Button3.Text = "关闭"
        Me.Button3.DialogResult = DialogResult.Cancel
        Me.CancelButton = Me.Button3
        Me.ClientSize = New Size(484, 257)
        Me.Controls.AddRange(New Control() {Me.Label1, Me.Label2, Me.Label3, Me.Label4, Me.TextBox1, Me.TextBox2, Me.TextBox3, Me.TextBox4, Me.Button1, Me.Button2, Me.Button3})
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "新短信"
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Inserts the chosen common message at the caret of the content box, replacing any
        ' selected text.
        TextBox4.SelectedText = GetCommonSMS()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Name and company may be empty, since only the mobile number and content are checked.
        ' Text made only of spaces passes this check.
        If TextBox1.Text = "" Or TextBox4.Text = "" Then
            MsgBox("请输入手机号码和短信内容！", MsgBoxStyle.Exclamation, "提示")
            Exit Sub
        End If
        Try
            SendSMS(TextBox1.Text, TextBox2.Text, TextBox3.Text, TextBox4.Text, "短信中心", 0, False)
            MsgBox("短信已发送！", MsgBoxStyle.Information, "提示")
        Catch ex As Exception
            ' On failure the form stays open with its input, so the user can send again.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "提示")
        End Try
    End Sub
End Class
