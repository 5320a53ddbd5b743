''' <summary>
''' Checks how the SMS module reacts to bill events. Each test first calls Reset, then adds senders
''' and schemes, and raises an event on the handler taken from ModSMSC.EasyBill. It then compares
''' the stored messages or the delivered text with expected values. Args gives every event the same
''' template T1, bill 7 and a freshly built bill window, so only the event-specific fields vary.
''' </summary>
Public Class BillTests
    Private tmpBill As Easy.Win.EasyBill.EventHandler = ModSMSC.EasyBill.EventHandler

    ''' <summary>
    ''' Generic in T so that fields set in a With block, such as Level and CommandName, stay on the
    ''' returned object. A new window on each call means bill data changed between two events is
    ''' read again.
    ''' </summary>
    Private Function Args(Of T As BillEventArgs)(ByVal e As T) As T
        e.TemplateID = "T1"
        e.BillID = 7
        e.DataWindow = BillWindow()
        Return e
    End Function

    <Fact>
    Public Sub SaveRunsSchemesWithBillText()
        Reset()
        AddSender(1, "", "service")
        AddSender(2, "创瑞", "")
        ' The expected text below traces as follows. [FBillNo] gives B001.
        ' [t_TestEntry.FItem+FQty] gives each entry row's item followed by its quantity, with rows
        ' separated by a space (螺丝10 螺母20). [t_TestEntry.1.FItem] gives row 1 counted from 0 (螺母).
        ' [@Date] gives today as yyyy-MM-dd, and the unknown [Nope] stays as written.
        AddScheme("S1", "Save", 1, "13800000001", "张三", "甲公司", "[FBillNo]:[t_TestEntry.FItem+FQty],[t_TestEntry.1.FItem],[@Date],[Nope]")
        AddScheme("S2", "Save", 2, "13800000002", "", "", "[FBillNo]")
        tmpBill.RaiseAfterSave(Args(New AfterSaveEventArgs))
        Assert.Equal(1, Count("FSchemeID='S1' And FProcItemID=7 And FSrcModule='单据系统' And FToName='张三' And FContent=@p0", "B001:螺丝10 螺母20,螺母," & Format(Today, "yyyy-MM-dd") & ",[Nope]"))
        ' S2 goes through sender 2. Its message is expected as a delivered line, rather than
        ' counted among the stored rows like S1.
        Assert.Equal("13800000002" & vbTab & "B001" & vbLf, Delivered())
    End Sub

    <Fact>
    Public Sub CheckPassesOrReturnsByLevelFlag()
        Reset()
        AddSender(1, "", "service")
        AddScheme("S1", "Check1", 1, "13800000001", "", "", "通过")
        AddScheme("S2", "Return1", 1, "13800000001", "", "", "回退")
        AddScheme("S3", "UnCheck1", 1, "13800000001", "", "", "反审核")
        tmpBill.RaiseAfterCheck(Args(New CheckEventArgs With {.Level = 1}))
        ' Clearing FCheck1 makes the same level-1 check fire the Return1 scheme instead of Check1.
        ' The next Args call builds a new window, so the change is seen.
        ModSMSC.Cnn.Execute("Update t_TestBill Set FCheck1=0")
        tmpBill.RaiseAfterCheck(Args(New CheckEventArgs With {.Level = 1}))
        tmpBill.RaiseAfterUnCheck(Args(New CheckEventArgs With {.Level = 1}))
        ' Each event gives one message: the first check gives S1, the check after clearing gives
        ' S2, and the uncheck gives S3.
        Assert.Equal("S1,S2,S3", ModSMSC.Cnn.GetSingleValue("Select group_concat(FSchemeID Order By FSchemeID) from t_SMS_New"))
    End Sub

    <Fact>
    Public Sub SelectRecipientSetsGiveMobilesNamesAndCorps()
        Reset()
        AddSender(1, "", "service")
        ' S1's select returns only a mobile column, so every recipient gets the single name found
        ' for the bill's FEmpID. S2's two-column selects are matched on FEmpID, so 13800000006
        ' gets 李四 and 乙公司.
        AddScheme("S1", "Save", 1, "select FMobile from t_TestEmp", "select FName from t_TestEmp Where FEmpID=[FEmpID]", "", "一列")
        AddScheme("S2", "Save", 1, "select FEmpID,FMobile from t_TestEmp", "select FEmpID,FName from t_TestEmp", "select FEmpID,FCorp from t_TestEmp", "两列")
        tmpBill.RaiseAfterSave(Args(New AfterSaveEventArgs))
        Assert.Equal("13800000005张三一列,13800000006张三一列,13800000005张三甲公司两列,13800000006李四乙公司两列",
            ModSMSC.Cnn.GetSingleValue("Select group_concat(concat(FToMobileNo,FToName,FToCorp,FContent) Order By FSchemeID,FToMobileNo) from t_SMS_New"))
    End Sub

    <Fact>
    Public Sub CommandClickAsksBeforeResendAndSaysWhenQueued()
        Reset()
        AddSender(1, "", "service")
        AddScheme("S1", "CommandClick", 1, "13800000001", "", "", "[FBillNo]已发货", "发短信")
        ' A history row with the same mobile number, text and scheme marks the message as already
        ' sent.
        ModSMSC.Cnn.Execute("Insert Into t_SMS_His Values(newid(),'13800000001','B001已发货','S1')")
        ' The answers come in order. The first click declines resending, so nothing is stored. The
        ' second accepts and stores one. The third finds it already waiting and only confirms,
        ' leaving the count at 1.
        Dim tmpDriver As New UIDriver(Answer("该短信已发送，是否重新发送？", DialogResult.No), Answer("该短信已发送，是否重新发送？", DialogResult.Yes),
            Answer("该短信已在待发送缓冲区！[如果短信长时间处于待发送缓冲区则请检查短信发送模块是否正常。]", DialogResult.OK))
        For i As Integer = 1 To 3
            tmpBill.RaiseCommandClick(Args(New CommandClickEventArgs With {.CommandName = "发短信"}))
            Assert.Equal(If(i = 1, 0, 1), Count("FSchemeID='S1'"))
        Next
        tmpDriver.Finish()
    End Sub
End Class
