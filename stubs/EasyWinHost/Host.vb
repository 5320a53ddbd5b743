'宿主程序示例（平台的替身）：连接数据库（设置 EASYWIN_DB）、登录用户（设置 EASYWIN_USER），交给 ModSMSC 和平台替身，
'然后执行参数所指的一个命令：菜单命令，或在从数据库读出的单据上引发单据、OA 事件。
Module Host
    <STAThread>
    Function Main(ByVal args() As String) As Integer
        Try
            Dim tmpCnn As New EasyDBConnection(If(Environment.GetEnvironmentVariable("EASYWIN_DB"), "Server=localhost;Database=easywin;User ID=easywin;Password=easywin"))
            ModSMSC.Cnn = tmpCnn
            ModSMSC.UserID = CInt(If(Environment.GetEnvironmentVariable("EASYWIN_USER"), "1"))
            EasyWhere.EasyWhere.UserID = ModSMSC.UserID
            OA.EasyOA.Cnn = tmpCnn
            Dim tmpBill As EasyBill.EventHandler = ModSMSC.EasyBill.EventHandler
            Dim tmpOA As OA.EventHandler = ModSMSC.EasyOA.EventHandler
            ''参数 i、i+1 为表名、单据ID 的单据窗口
            Dim dw = Function(i As Integer) New EasyBill.DataWindow(tmpCnn, args(i), args(i + 1))
            Select Case args(0)
                Case "SendSMS"
                    ModSMSC.SendSMS()
                Case "GroupSendSMS"
                    ModSMSC.GroupSendSMS()
                Case "GetCommonSMS"
                    Console.WriteLine(ModSMSC.GetCommonSMS())
                Case "Send"
                    Console.WriteLine(ModSMSC.SendSMS(args(1), args(2), args(3), args(4), "宿主程序", If(args.Length > 5, CInt(args(5)), 0), args.Length > 6 AndAlso CBool(args(6))))
                Case "AfterSave"
                    tmpBill.RaiseAfterSave(New EasyBill.EventHandler.AfterSaveEventArgs With {.TemplateID = args(1), .BillID = args(3), .DataWindow = dw(2)})
                Case "AfterCheck"
                    tmpBill.RaiseAfterCheck(New EasyBill.EventHandler.CheckEventArgs With {.TemplateID = args(1), .BillID = args(3), .DataWindow = dw(2), .Level = args(4)})
                Case "AfterUnCheck"
                    tmpBill.RaiseAfterUnCheck(New EasyBill.EventHandler.CheckEventArgs With {.TemplateID = args(1), .BillID = args(3), .DataWindow = dw(2), .Level = args(4)})
                Case "CommandClick"
                    tmpBill.RaiseCommandClick(New EasyBill.EventHandler.CommandClickEventArgs With {.TemplateID = args(1), .BillID = args(3), .DataWindow = dw(2), .CommandName = args(4)})
                Case "ExaminePass"
                    tmpOA.RaiseAfterExaminePass(New OA.EventHandler.ExaminePassEventArgs With {.QueryID = args(1), .DataForm = dw(2), .FromID = args(4)})
                Case "ExamineReturn"
                    tmpOA.RaiseAfterExamineReturn(New OA.EventHandler.ExamineReturnEventArgs With {.QueryID = args(1), .DataForm = dw(2), .FromID = args(4)})
                Case "ExamineSubmit"
                    tmpOA.RaiseAfterExamineSubmit(New OA.EventHandler.ExamineSubmitEventArgs With {.QueryType = args(1), .QueryID = args(2), .ToExamineStep = args(3), .DataForm = dw(4), .ToID = args(6)})
                Case Else
                    Throw New Exception("未知的命令：" & args(0))
            End Select
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
