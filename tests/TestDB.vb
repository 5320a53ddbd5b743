'测试的准备：连接 MariaDB（设置 EASYWIN_DB）、启动网关替身、清空表；以及依次操作弹出窗体的 UIDriver
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test fixture shared by every test class; tests depend on running one at a time because they
''' share the database tables and the gateway file.
''' </summary>
Friend Module TestDB
    ''' <summary>
    ''' Loopback address where the gateway stub listens; AddSender stores it as each sender's
    ''' FPara1.
    ''' </summary>
    Public Const GatewayUrl As String = "http://127.0.0.1:18790/"
    ''' <summary>
    ''' The stub writes each received message here, and Delivered reads it back.
    ''' </summary>
    Public ReadOnly GatewayFile As String = IO.Path.GetTempFileName()

    ''每个测试开始时调用：第一次连接数据库、启动网关替身，每次清空表
    Public Sub Reset()
        ' Only the first call connects and starts the stub; later calls reuse both.
        If ModSMSC.Cnn Is Nothing Then
            ' EASYWIN_DB overrides the default connection string.
            ModSMSC.Cnn = New EasyDBConnection(If(Environment.GetEnvironmentVariable("EASYWIN_DB"), "Server=localhost;Database=easywin;User ID=easywin;Password=easywin"))
            ' The OA side shares the same connection so its handlers see the rows the tests
            ' insert.
            OA.EasyOA.Cnn = ModSMSC.Cnn
            ' Account and password here must match AddSender's 'acct' and default Password; a
            ' background thread keeps the stub from holding the test process open.
            Call New Threading.Thread(Sub() SmsGateway.Gateway.Main({GatewayUrl, GatewayFile, "acct", "secret"})) With {.IsBackground = True}.Start()
            ' No readiness signal exists, so this pause gives the listener time to start before
            ' the first send.
            Threading.Thread.Sleep(500)
        End If
        For Each tmpTable As String In {"t_SMS_Sender", "t_SMS_Scheme", "t_SMS_New", "t_SMS_His", "t_SMS_ReplyWait", "t_SMS_ComMsg", "t_User", "t_OA_ReferToOrg"}
            ModSMSC.Cnn.Execute("Delete from " & tmpTable)
        Next
        ModSMSC.Cnn.Execute("Create Table If Not Exists t_TestBill(FBillID INT, FBillNo VARCHAR(20), FCheck1 INT, FEmpID INT)")
        ModSMSC.Cnn.Execute("Create Table If Not Exists t_TestEntry(FBillID INT, FItem VARCHAR(20), FQty INT)")
        ' Bill 7 (B001, employee 5) with two entry rows is the one BillWindow opens.
        ModSMSC.Cnn.Execute("Delete from t_TestBill; Delete from t_TestEntry; Insert Into t_TestBill Values(7,'B001',1,5); Insert Into t_TestEntry Values(7,'螺丝',10),(7,'螺母',20)")
        ModSMSC.Cnn.Execute("Create Table If Not Exists t_TestEmp(FEmpID INT, FName VARCHAR(20), FMobile VARCHAR(20), FCorp VARCHAR(20))")
        ModSMSC.Cnn.Execute("Delete from t_TestEmp; Insert Into t_TestEmp Values(5,'张三','13800000005','甲公司'),(6,'李四','13800000006','乙公司')")
        ' Emptying the file makes Delivered show only this test's messages.
        IO.File.WriteAllText(GatewayFile, "")
    End Sub

    ''发送人：服务商地址为网关替身，账号 acct
    Public Sub AddSender(ByVal SenderID As Integer, ByVal SenderType As String, ByVal SenderAgent As String, Optional ByVal Password As String = "secret", Optional ByVal Sign As String = "", Optional ByVal Active As Integer = 1)
        ' Parameters bind positionally to @p0..@p6: URL into FPara1, password into FPara3,
        ' signature into FPara5, with account fixed at 'acct'.
        ModSMSC.Cnn.Execute("Insert Into t_SMS_Sender(FSenderID,FSenderType,FSenderAgent,FPara1,FPara2,FPara3,FPara5,FActive) Values(@p0,@p1,@p2,@p3,'acct',@p4,@p5,@p6)", SenderID, SenderType, SenderAgent, GatewayUrl, Password, Sign, Active)
    End Sub

    Public Sub AddScheme(ByVal SchemeID As String, ByVal CreateWhen As String, ByVal SenderID As Integer, ByVal MobileNo As String, ByVal Name As String, ByVal Corp As String, ByVal Content As String, Optional ByVal CommandName As String = "")
        ' FDataID is always 'T1', the QueryID the OA tests raise.
        ModSMSC.Cnn.Execute("Insert Into t_SMS_Scheme(FSchemeID,FDataID,FCreateWhen,FCommandName,FSenderID,FReceiveMobileNo,FReceiveName,FReceiveCorp,FContent) Values(@p0,'T1',@p1,@p2,@p3,@p4,@p5,@p6,@p7)", SchemeID, CreateWhen, CommandName, SenderID, MobileNo, Name, Corp, Content)
    End Sub

    ''单据 7（t_TestBill，明细表 t_TestEntry 两行；职员表 t_TestEmp）的单据窗口
    Public Function BillWindow() As Easy.Win.EasyBill.DataWindow
        Return New Easy.Win.EasyBill.DataWindow(ModSMSC.Cnn, "t_TestBill", 7)
    End Function

    ''网关替身收下的短信：每行 手机号码<TAB>内容
    Public Function Delivered() As String
        Return IO.File.ReadAllText(GatewayFile)
    End Function

    ''提示框（Mono 的 MessageBoxForm）：核对提示的文字，按 Result 关闭
    Public Function Answer(ByVal Text As String, ByVal Result As DialogResult) As Action(Of Form)
        Return Sub(frm)
                   ' Reads the dialog's private text field by reflection; setting DialogResult
                   ' closes the modal dialog with that result.
                   Assert.Equal(Text, frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm))
                   frm.DialogResult = Result
               End Sub
    End Function

    Public Function Count(ByVal Where As String, ByVal ParamArray Paras() As Object) As Integer
        ' Where is concatenated into the SQL, and Paras bind as @p0, @p1 and so on.
        Return ModSMSC.Cnn.GetSingleValue("Select count(*) from t_SMS_New Where " & Where, Paras)
    End Function
End Module

''最上层的窗体每换一个，就对它执行下一个动作；动作中的异常在 Finish 时抛出
Friend Class UIDriver
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread only while a message loop runs, here every 100
    ''' ms.
    ''' </summary>
    Private WithEvents tmpTimer As New Timer With {.Interval = 100}
    Private tmpSteps As Queue(Of Action(Of Form))
    Private tmpLast As Form
    Private tmpError As Exception

    Public Sub New(ByVal ParamArray Steps() As Action(Of Form))
        tmpSteps = New Queue(Of Action(Of Form))(Steps)
        tmpTimer.Start()
    End Sub

    Private Sub tmpTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmpTimer.Tick
        If Application.OpenForms.Count = 0 Then Exit Sub
        Dim frm As Form = Application.OpenForms(Application.OpenForms.Count - 1)
        ' Each new topmost visible form gets exactly one step; tmpLast stops the same form from
        ' consuming a second step on later ticks.
        If frm Is tmpLast OrElse Not frm.Visible OrElse tmpSteps.Count = 0 Then Exit Sub
        tmpLast = frm
        ''动作可能打开模式对话框：在消息循环中执行，不在 Tick 中执行
        Dim tmpStep As Action(Of Form) = tmpSteps.Dequeue()
        frm.BeginInvoke(New Action(Sub()
                                       Try
                                           tmpStep(frm)
                                       Catch ex As Exception
                                           ' Closing the form after a failure ends its modal loop
                                           ' so the test does not hang; the error is rethrown
                                           ' later by Finish.
                                           tmpError = ex
                                           frm.Close()
                                       End Try
                                   End Sub))
    End Sub

    Public Sub Finish()
        tmpTimer.Stop()
        ' Only the last captured error survives, since each failure overwrites tmpError.
        If tmpError IsNot Nothing Then Throw tmpError
        ' Steps left over mean fewer forms appeared than expected.
        Assert.Equal(0, tmpSteps.Count)
    End Sub
End Class
