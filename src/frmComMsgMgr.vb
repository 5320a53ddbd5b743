'常用短信：列出 t_SMS_ComMsg，可添加、删除；确定（或双击一行）返回所选的一条
Public Class frmComMsgMgr
    Inherits Form

    Friend WithEvents EasyGrid1 As Easy.Win.Input.EasyGrid
    Friend WithEvents TextBox1 As TextBox
    ''' <summary>
    ''' Button1 adds, Button2 deletes, Button3 accepts the selected message and Button4 cancels.
    ''' DialogTests presses them by these names.
    ''' </summary>
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.EasyGrid1 = New Easy.Win.Input.EasyGrid
        Me.TextBox1 = New TextBox
        Me.Button1 = New Button
        Me.Button2 = New Button
        Me.Button3 = New Button
        Me.Button4 = New Button
        Me.EasyGrid1.Location = New Point(12, 12)
        Me.EasyGrid1.Size = New Size(460, 260)
        Me.EasyGrid1.ReadOnly = True
        Me.EasyGrid1.AllowUserToAddRows = False
        Me.EasyGrid1.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.TextBox1.Location = New Point(12, 282)
        Me.TextBox1.Size = New Size(298, 21)
        Me.Button1.Location = New Point(316, 280)
        Me.Button1.Size = New Size(75, 23)
        Me.Button1.Text = "添加"
        Me.Button2.Location = New Point(397, 280)
        Me.Button2.Size = New Size(75, 23)
        Me.Button2.Text = "删除"
        Me.Button3.Location = New Point(316, 314)
        Me.Button3.Size = New Size(75, 23)
        Me.Button3.Text = "确定"
        Me.Button4.Location = New Point(397, 314)
        Me.Button4.Size = New Size(75, 23)
        Me.Button4.Text = "取消"
        Me.Button4.DialogResult = DialogResult.Cancel
        Me.CancelButton = Me.Button4
        Me.ClientSize = New Size(484, 349)
        Me.Controls.AddRange(New Control() {Me.EasyGrid1, Me.TextBox1, Me.Button1, Me.Button2, Me.Button3, Me.Button4})
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "常用短信"
    End Sub

    Private Sub frmComMsgMgr_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadData()
    End Sub

    Private Sub LoadData()
        ' Each add or delete runs this query again, so the grid shows the table as stored, ordered
        ' by FID. The hidden FID column must stay in the Select list, or the delete cannot read
        ' it.
        EasyGrid1.DataSource = Cnn.GetDataTable("Select FID,FContent from t_SMS_ComMsg Order By FID")
        EasyGrid1.Columns("FID").Visible = False
        EasyGrid1.Columns("FContent").HeaderText = "短信内容"
        EasyGrid1.Columns("FContent").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Only an exactly empty box is ignored. Text made only of spaces is still stored.
        If TextBox1.Text = "" Then Exit Sub
        ' FID is not supplied here, so the database assigns it.
        Cnn.Execute("Insert Into t_SMS_ComMsg(FContent) Values(@p0)", TextBox1.Text)
        TextBox1.Text = ""
        LoadData()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        If EasyGrid1.CurrentRow Is Nothing Then Exit Sub
        ' The record is removed by its hidden FID, not by its text. Of two identical messages,
        ' only the selected one goes.
        Cnn.Execute("Delete from t_SMS_ComMsg Where FID=@p0", EasyGrid1(Nothing, "FID"))
        LoadData()
    End Sub

    ''' <summary>
    ''' This also handles a double-click on a cell, so a double-click accepts just as the button
    ''' does. With an empty list nothing is selected, and the dialog stays open.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button3.Click, EasyGrid1.CellDoubleClick
        If EasyGrid1.CurrentRow Is Nothing Then Exit Sub
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
