''' <summary>
''' Calls SendSMS with senders aimed at the gateway stub and compares the stub's record of delivered
''' lines or the rows queued in t_SMS_New.
''' </summary>
Public Class SendTests
    <Fact>
    Public Sub ProviderSendAppendsSignature()
        Reset()
        AddSender(1, "创瑞", "", Sign:="【公司】")
        ' &, =, +, space and % must reach the gateway unchanged, and the signature is appended
        ' after the content.
        Assert.True(ModSMSC.SendSMS("13800000001", "张三", "甲公司", "货已发出&单价=5+1 10%", "测试", 0, False))
        Assert.Equal("13800000001" & vbTab & "货已发出&单价=5+1 10%【公司】" & vbLf, Delivered())
    End Sub

    <Fact>
    Public Sub SignatureInFrontAndWrongPasswordThrows()
        Reset()
        ' A tab followed by 1 after the signature puts it in front of the content, as the next
        ' assertion shows.
        AddSender(1, "荣润", "", Sign:="【公司】" & vbTab & "1")
        AddSender(2, "创瑞", "", Password:="wrong")
        Assert.True(ModSMSC.SendSMS("13800000001", "", "", "你好", "测试", 1, False))
        ' The stub rejects the wrong password, and SendSMS throws with the gateway's reply text as
        ' the message.
        Assert.Equal("-1,账号或密码错误", Assert.Throws(Of Exception)(Function() ModSMSC.SendSMS("13800000002", "", "", "你好", "测试", 2, False)).Message)
        Assert.Equal("13800000001" & vbTab & "【公司】你好" & vbLf, Delivered())
    End Sub

    <Fact>
    Public Sub ServiceQueuesOnceAndDirectPostGoesToProvider()
        Reset()
        AddSender(1, "创瑞", "service")
        ModSMSC.SendSMS("13800000001", "张三", "甲公司", "你好", "测试", 1, False)
        ModSMSC.SendSMS("13800000001", "张三", "甲公司", "你好", "测试", 1, False)
        ' The identical second call adds no row.
        Assert.Equal(1, Count("FToMobileNo='13800000001' And FContent='你好' And FSrcModule='测试' And FSenderID=1"))
        ' True as the last argument posts straight to the provider even though this sender
        ' otherwise queues.
        Assert.True(ModSMSC.SendSMS("13800000002", "", "", "直接", "测试", 1, True))
        Assert.Equal("13800000002" & vbTab & "直接" & vbLf, Delivered())
    End Sub

    <Fact>
    Public Sub AgentGetsMessageAndNoActiveSenderSendsNothing()
        Reset()
        ' No sender type with an agent URL forwards the message to that address, which the stub
        ' also records.
        AddSender(1, "", GatewayUrl & "agent")
        AddSender(2, "创瑞", "", Active:=0)
        ModSMSC.SendSMS("13800000001", "张三", "甲公司", "代理", "测试", 1, False)
        ' An inactive sender makes SendSMS return False and deliver nothing.
        Assert.False(ModSMSC.SendSMS("13800000002", "", "", "停用", "测试", 2, False))
        Assert.Equal("13800000001" & vbTab & "代理" & vbLf, Delivered())
    End Sub
End Class
