''' <summary>
''' Drives the SMS forms end to end. Each test resets the data and sets up a UIDriver with one step
''' for each window or message box, in the order they open. It then calls a ModSMSC entry point that
''' shows a form. After Finish, it checks the stored common messages or SMS. The steps fill the
''' forms' controls and press their buttons by name.
''' </summary>
Public Class DialogTests
    Private Shared Sub Choose(ByVal frm As frmComMsgMgr, ByVal Row As Integer)
        ' The FContent cell is used because FID is hidden, and a DataGridView does not accept an
        ' invisible cell as its current cell.
        frm.EasyGrid1.CurrentCell = frm.EasyGrid1.Rows(Row).Cells("FContent")
    End Sub

    <Fact>
    Public Sub CommonMessagesAreAddedDeletedAndChosen()
        Reset()
        ' Ordered by FID, this old row is row 0 after the add, so the first delete removes it. Row
        ' 0 is then 明天开会, which Button3 returns.
        ModSMSC.Cnn.Execute("Insert Into t_SMS_ComMsg(FContent) Values('旧的')")
        Dim tmpDriver As New UIDriver(
            Sub(f)
                Dim frm As frmComMsgMgr = f
                frm.TextBox1.Text = "明天开会"
                frm.Button1.PerformClick()
                Choose(frm, 0)
                frm.Button2.PerformClick()
                Assert.Equal(1, frm.EasyGrid1.Rows.Count)
                Choose(frm, 0)
                frm.Button3.PerformClick()
            End Sub,
            Sub(f) CType(f, frmComMsgMgr).Button4.PerformClick())
        ' The first call runs the first step and returns the chosen text. The second call is
        ' cancelled with Button4 and returns "".
        Assert.Equal("明天开会", ModSMSC.GetCommonSMS())
        Assert.Equal("", ModSMSC.GetCommonSMS())
        tmpDriver.Finish()
        Assert.Equal("明天开会", ModSMSC.Cnn.GetSingleValue("Select group_concat(FContent) from t_SMS_ComMsg"))
    End Sub

    <Fact>
    Public Sub NewMessageSendsWithCommonText()
        Reset()
        AddSender(1, "", "service")
        ModSMSC.Cnn.Execute("Insert Into t_SMS_ComMsg(FContent) Values('货已发出')")
        Dim tmpDriver As New UIDriver(
            Sub(f)
                Dim frm As frmNewMsg = f
                frm.TextBox1.Text = "13800000001"
                frm.TextBox2.Text = "张三"
                frm.TextBox3.Text = "甲公司"
                ' Opens the common-message dialog. Its step presses OK on the only row, which is
                ' current without being chosen. This puts 货已发出 into the content box before
                ' sending.
                frm.Button1.PerformClick()
                frm.Button2.PerformClick()
                frm.Button3.PerformClick()
            End Sub,
            Sub(f) CType(f, frmComMsgMgr).Button3.PerformClick(),
            Answer("短信已发送！", DialogResult.OK))
        ModSMSC.SendSMS()
        tmpDriver.Finish()
        Assert.Equal(1, Count("FToMobileNo='13800000001' And FToName='张三' And FToCorp='甲公司' And FContent='货已发出' And FSrcModule='短信中心'"))
    End Sub

    <Fact>
    Public Sub NewMessageWithoutMobileSendsNothing()
        Reset()
        AddSender(1, "", "service")
        Dim tmpDriver As New UIDriver(
            Sub(f)
                Dim frm As frmNewMsg = f
                ' Content without a mobile number only brings up the warning box. Count("1=1")
                ' then shows that nothing was stored.
                frm.TextBox4.Text = "你好"
                frm.Button2.PerformClick()
                frm.Button3.PerformClick()
            End Sub,
            Answer("请输入手机号码和短信内容！", DialogResult.OK))
        ModSMSC.SendSMS()
        tmpDriver.Finish()
        Assert.Equal(0, Count("1=1"))
    End Sub

    <Fact>
    Public Sub GroupSendSendsEachRowWithMobile()
        Reset()
        AddSender(1, "", "service")
        Dim tmpDriver As New UIDriver(
            Sub(f)
                Dim frm As frmGroupSender = f
                frm.EasyGrid1.Rows.Add("13800000001", "张三", "甲公司")
                ' The row with an empty number is skipped, so two messages are expected and
                ' reported.
                frm.EasyGrid1.Rows.Add("", "无号码", "")
                frm.EasyGrid1.Rows.Add("13800000002", "李四", "乙公司")
                frm.TextBox1.Text = "通知"
                frm.Button2.PerformClick()
                frm.Button3.PerformClick()
            End Sub,
            Answer("已发送 2 条短信！", DialogResult.OK))
        ModSMSC.GroupSendSMS()
        tmpDriver.Finish()
        Assert.Equal(2, Count("FContent='通知'"))
        Assert.Equal(1, Count("FToMobileNo='13800000002' And FToName='李四' And FToCorp='乙公司'"))
    End Sub
End Class
