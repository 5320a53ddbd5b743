''' <summary>
''' Raises OA submit, pass and return events and checks which SMS rows the configured schemes queue
''' in t_SMS_New. Each test calls AddReceiver, adds schemes whose fixed FDataID 'T1' matches the
''' events' QueryID, then raises events carrying a window on bill 7.
''' </summary>
Public Class OATests
    Private tmpOA As Easy.Win.OA.EventHandler = ModSMSC.EasyOA.EventHandler

    Private Sub AddReceiver()
        Reset()
        ' Sender 1 with agent "service" queues rows in t_SMS_New instead of posting them, so the
        ' tests can query what was produced.
        AddSender(1, "", "service")
        ' User 3 is tied to employee 6, and the assertions expect receiver "U3" to resolve to that
        ' employee's mobile 13800000006.
        ModSMSC.Cnn.Execute("Insert Into t_User(FID,FName,FEmpID) Values(3,'李四',6)")
    End Sub

    <Fact>
    Public Sub SubmitSendsToReceiverWithReplyKeys()
        AddReceiver()
        AddScheme("S1", "OASubmit", 1, "select FMobile from t_TestEmp Where FEmpID=@OA_ReceiveEmpID", "", "", "请审批[FBillNo][]", "Step2")
        ModSMSC.Cnn.Execute("Insert Into t_OA_ReferToOrg(FQueryType,FQueryID,FBillID,FOrgName,FSetName) Values('Q','T1',7,'甲公司','客户'),('Q','T1',7,'乙公司','供应商')")
        ModSMSC.Cnn.Execute("Insert Into t_SMS_ReplyWait Values('S1','13800000006')")
        tmpOA.RaiseAfterExamineSubmit(New ExamineSubmitEventArgs With {.QueryType = "Q", .QueryID = "T1", .ToExamineStep = "Step2", .ToID = "U3", .DataForm = BillWindow()})
        ' [FBillNo] becomes B001 from bill 7, and [] becomes one reply letter per org row
        ' (A-客户,B-供应商); keys and org names go tab-separated into FDynReplyKeys, bound as @p0.
        Assert.Equal(1, Count("FToMobileNo='13800000006' And FProcItemID=7 And FProcUserID='U3' And FDynReplyKeys=@p0 And FContent='请审批B001(A-客户,B-供应商)'", "A,B" & vbTab & "甲公司,乙公司"))
        ' The waiting reply row for this scheme and mobile is expected to be removed once the new
        ' message is queued.
        Assert.Equal(0, ModSMSC.Cnn.GetSingleValue("Select count(*) from t_SMS_ReplyWait"))
    End Sub

    <Fact>
    Public Sub SubmitWithoutOrgsAndPassAndReturnUseTheUsersEmployee()
        AddReceiver()
        AddScheme("S1", "OASubmit", 1, "select FMobile from t_TestEmp Where FEmpID=@OA_ReceiveEmpID", "", "", "提交[]", "Step2")
        AddScheme("S2", "OAExamineFinal", 1, "select FEmpID,FMobile from t_TestEmp Where FEmpID=@OA_ReceiveEmpID", "", "", "通过")
        AddScheme("S3", "OAExamineReturn", 1, "13800000001", "select FName from t_TestEmp Where FEmpID=@OA_ReceiveEmpID", "", "退回")
        tmpOA.RaiseAfterExamineSubmit(New ExamineSubmitEventArgs With {.QueryType = "Q", .QueryID = "T1", .ToExamineStep = "Step2", .ToID = "U3", .DataForm = BillWindow()})
        tmpOA.RaiseAfterExaminePass(New ExaminePassEventArgs With {.QueryID = "T1", .FromID = "U3", .DataForm = BillWindow()})
        tmpOA.RaiseAfterExamineReturn(New ExamineReturnEventArgs With {.QueryID = "T1", .FromID = "U3", .DataForm = BillWindow()})
        ' With no org rows [] expands to nothing; group_concat orders rows by FSchemeID, so the
        ' expected order is S1, S2, S3.
        Assert.Equal("13800000006提交,13800000006通过,13800000001李四退回",
            ModSMSC.Cnn.GetSingleValue("Select group_concat(concat(FToMobileNo,FToName,FDynReplyKeys,FContent) Order By FSchemeID) from t_SMS_New"))
    End Sub
End Class
