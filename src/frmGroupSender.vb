'群发短信：表格中每一行有手机号码的收件人各发送一条同样内容的短信
Public Class frmGroupSender
    Inherits Form

    ''' <summary>
    ''' The three columns are created in code, not bound, so the rows come from whoever fills the
    ''' grid. FMobileNo, FName and FCorp are the names the send loop reads.
    ''' </summary>
    Friend WithEvents EasyGrid1 As Easy.Win.Input.EasyGrid
    Friend WithEvents Label1 As Label
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.EasyGrid1 = New Easy.Win.Input.EasyGrid
        Me.Label1 = New Label
        Me.TextBox1 = New TextBox
        Me.Button1 = New Button
        Me.Button2 = New Button
        Me.Button3 = New Button
        Me.EasyGrid1.Location = New Point(12, 12)
        Me.EasyGrid1.Size = New Size(460, 200)
        Me.EasyGrid1.Columns.Add("FMobileNo", "手机号码")
        Me.EasyGrid1.Columns.Add("FName", "姓名")
        Me.EasyGrid1.Columns.Add("FCorp", "单位")
        Me.EasyGrid1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Label1.Location = New Point(12, 221)
        Me.Label1.Text = "内容"
        Me.TextBox1.Location = New Point(118, 218)
        Me.TextBox1.Size = New Size(354, 80)
        Me.TextBox1.Multiline = True
        Me.Button1.Location = New Point(235, 307)
        Me.Button1.Size = New Size(75, 23)
        Me.Button1.Text = "常用短信"
        Me.Button2.Location = New Point(316, 307)
        Me.Button2.Size = New Size(75, 23)
        Me.Button2.Text = "发送"
        Me.Button3.Location = New Point(397, 307)
        Me.Button3.Size = New Size(75, 23)
        Me.Button3.Text = "关闭"
        Me.Button3.DialogResult = DialogResult.Cancel
        Me.CancelButton = Me.Button3
        Me.ClientSize = New Size(484, 342)
        Me.Controls.AddRange(New Control() {Me.EasyGrid1, Me.Label1, Me.TextBox1, Me.Button1, Me.Button2, Me.Button3})
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "群发短信"
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Inserts the chosen text at the caret, replacing any selected text. An empty result only
        ' removes the selection.
        TextBox1.SelectedText = GetCommonSMS()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        If TextBox1.Text = "" Then
            MsgBox("请输入短信内容！", MsgBoxStyle.Exclamation, "提示")
            Exit Sub
        End If
        Dim tmpCount As Integer = 0
        Try
            For i As Integer = 0 To EasyGrid1.Rows.Count - 1
                ' By default a DataGridView shows a blank new-row line, and Rows.Count includes
                ' it. Its cells hold Nothing, which & "" turns into "". That row is skipped, as
                ' are rows with an empty number.
                If EasyGrid1(i, "FMobileNo") & "" <> "" Then
                    SendSMS(EasyGrid1(i, "FMobileNo"), EasyGrid1(i, "FName") & "", EasyGrid1(i, "FCorp") & "", TextBox1.Text, "短信中心", 0, False)
                    tmpCount = tmpCount + 1
                End If
            Next
            MsgBox("已发送 " & tmpCount & " 条短信！", MsgBoxStyle.Information, "提示")
        Catch ex As Exception
            ' If one send throws, the rows before it have already been sent, and the count message
            ' is not shown.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "提示")
        End Try
    End Sub
End Class
