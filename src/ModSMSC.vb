Imports System.Text
Imports Easy.Win.Input
Imports Easy.Win.EasyBill

''' <summary>
''' Turns bill and workflow events into text messages, and offers dialogs and direct-send helpers.
''' Each event handler reads the active t_SMS_Scheme rows for the current template and trigger. It
''' expands each row's number, name, group and content templates against the current form through
''' SetText, then hands them to SendSMS_Set. SendSMS_Set resolves literal values or SELECT results
''' into single recipients for the private SendSMS. That method either queues a row in t_SMS_New for
''' a background sender or calls the public SendSMS, which posts to a provider through PushToWeb.
''' All database work shares the Cnn connection, which must be set before any event fires or any
''' send is called.
''' </summary>
Public Module ModSMSC
    ''' <summary>
    ''' Read everywhere in this module but never assigned here, so it has to hold a usable
    ''' connection before the first query runs.
    ''' </summary>
    Public Cnn As EasyDBConnection
    Public UserID As Integer
    Public EasyUser As New EasyUser.EasyUser
    Public EasyWhere As New EasyWhere.EasyWhere
    Public EasyFc As New EasyFC
    ''' <summary>
    ''' Must stay declared above BillEvent, because module field initializers run in textual order
    ''' and BillEvent is initialized from this instance's EventHandler.
    ''' </summary>
    Public EasyBill As New EasyBill.EasyBill()
    Public EasyBase As New EasyBase.EasyBase
    Public EasyPrint As New EasyPrint.EasyPrint
    ''' <summary>
    ''' Must stay declared above OAEvent for the same reason: OAEvent is initialized from this
    ''' instance's EventHandler when the module initializes.
    ''' </summary>
    Public EasyOA As New OA.EasyOA

    '挂载单据事件
    Private WithEvents BillEvent As EasyBill.EventHandler = EasyBill.EventHandler
    '挂载OA事件
    Private WithEvents OAEvent As OA.EventHandler = EasyOA.EventHandler

    ''' <summary>
    ''' Returns the FContent value taken from the dialog's grid only when the user closes it with
    ''' OK; any other result returns the empty string.
    ''' </summary>
    Public Function GetCommonSMS() As String
        Dim rs As String = ""
        Dim frm As frmComMsgMgr
        frm = New frmComMsgMgr
        If frm.ShowDialog = DialogResult.OK Then
            rs = frm.EasyGrid1(Nothing, "FContent")
        End If
        ' Forms shown with ShowDialog are not disposed when they close, so the dialog is released
        ' explicitly once its value has been read.
        frm.Dispose()
        frm = Nothing
        Return rs
    End Function

    ''' <summary>
    ''' Opens the new-message form modally; anything sent from there happens inside the form itself.
    ''' </summary>
    Public Sub SendSMS()
        Dim frm As frmNewMsg
        frm = New frmNewMsg
        frm.ShowDialog()
        frm.Dispose()
        frm = Nothing
    End Sub

    ''' <summary>
    ''' Returns True once a message is posted or queued. It returns False, the function's default,
    ''' when the number or content is empty, no active sender row is found, or the sender type
    ''' matches no case. A provider reply that is not a success raises an exception instead.
    ''' </summary>
    Public Function SendSMS(ByVal ToMobileNo As String, ByVal ToName As String, ByVal ToCorp As String, ByVal Content As String, _
            ByVal SrcModule As String, ByVal SenderID As Integer, ByVal DirectPOSTSend As Boolean) As Boolean
        ''直接发送短信，并提交到待发短信缓冲区，待后台程序扫描发送
        If ToMobileNo = "" Or Content = "" Then Exit Function
        Dim tmpRow As DataRow
        ' SenderID 0 means any active sender; with no ORDER BY, the database decides which active
        ' row TOP 1 returns.
        If SenderID = 0 Then
            tmpRow = Cnn.GetSingleRow("Select top 1 * from t_SMS_Sender Where FActive=1")
        Else
            tmpRow = Cnn.GetSingleRow("Select * from t_SMS_Sender Where FSenderID=" & SenderID & " And  FActive=1")
        End If
        If tmpRow Is Nothing Then
            Exit Function
        End If
        Dim tmpSenderAgent As String = ""
        ' With DirectPOSTSend True the agent field is ignored, so the empty-agent branch always
        ' posts straight to the provider. The private SendSMS passes False, so there the agent
        ' decides the route.
        If Not DirectPOSTSend Then tmpSenderAgent = tmpRow("FSenderAgent")
        Select Case tmpSenderAgent
            Case ""
                ' FPara5 is optional text added to every message. As a single part it is appended.
                ' When GetSubStringN reports two tab-separated parts, the part at index 1 is put
                ' in front of the content instead.
                Dim tmpPara As String = EasyFC.IsNull(tmpRow("FPara5"), "", "")
                ' 0 appends the FPara5 text after the content and 1 puts it in front; the value
                ' only matters when FPara5 is not empty.
                Dim tmppresendmode As Int16
                If tmpPara <> "" Then
                    tmppresendmode = 0
                    If EasyFC.GetSubStringN(tmpPara, vbTab) = 2 Then
                        tmpPara = EasyFC.GetSubString(tmpPara, vbTab, 1)
                        tmppresendmode = 1
                    End If
                    If tmppresendmode = 0 Then
                        Content = Content & tmpPara
                    Else
                        Content = tmpPara & Content
                    End If
                End If
                ' FSenderType selects the form-field layout. FPara1 is the POST target, and FPara2
                ' and FPara3 fill the account-name and password fields.
                Select Case tmpRow("FSenderType")
                    Case "创瑞"
                        ' Every value is URL-encoded so that characters such as & or = in the
                        ' content cannot split the form body.
                        Dim tmpret As String = PushToWeb(tmpRow("FPara1"), "name=" & System.Net.WebUtility.UrlEncode(tmpRow("FPara2")) & "&pwd=" & System.Net.WebUtility.UrlEncode(tmpRow("FPara3")) & "&content=" & System.Net.WebUtility.UrlEncode(Content) & "&mobile=" & System.Net.WebUtility.UrlEncode(ToMobileNo) & "&type=pt", System.Text.Encoding.UTF8)
                        ' Success is judged only by the first comma-separated field of the reply.
                        ' For example, "0,1234" returns True, while "-1,..." throws an exception
                        ' whose message is the whole reply.
                        If tmpret.Split(",")(0) <> "0" Then
                            Throw New Exception(tmpret)
                        End If
                        Return True
                    Case "荣润"
                        ' Same flow as the case above, with different field names and no type
                        ' field; the success test on the first reply field is identical.
                        Dim tmpret As String = PushToWeb(tmpRow("FPara1"), "namename=" & System.Net.WebUtility.UrlEncode(tmpRow("FPara2")) & "&password=" & System.Net.WebUtility.UrlEncode(tmpRow("FPara3")) & "&content=" & System.Net.WebUtility.UrlEncode(Content) & "&mobile=" & System.Net.WebUtility.UrlEncode(ToMobileNo), System.Text.Encoding.UTF8)
                        If tmpret.Split(",")(0) <> "0" Then
                            Throw New Exception(tmpret)
                        End If
                        Return True
                End Select
            Case "service"
                ' Queues only if no pending row already has the same number and content, so
                ' repeating a call before the background sender picks the first one up adds
                ' nothing; True is still returned when skipped.
                If Cnn.GetSingleValue("Select count(*) from t_SMS_New Where FToMobileNo='" & EasyFC.SQLEncode(ToMobileNo) & "' And FContent='" & EasyFC.SQLEncode(Content) & "'") = 0 Then
                    ' FSchemeID is written as an empty string because this path has no scheme, and
                    ' FSenderID records SenderID exactly as passed.
                    Cnn.Execute("Insert Into t_SMS_New(FMsgID,FToMobileNo,FToName,FToCorp,FContent,FSchemeID,FSrcModule,FSenderID,FCreateTime)" _
                        & "Values(newid(),'" & EasyFC.SQLEncode(ToMobileNo) & "','" & EasyFC.SQLEncode(ToName) & "','" & EasyFC.SQLEncode(ToCorp) _
                        & "','" & EasyFC.SQLEncode(Content) & "','" _
                        & "','" & EasyFC.SQLEncode(SrcModule) & "'," & SenderID & ",getdate())")
                End If
                Return True
            Case Else
                ' Any other agent value is used as a URL. It receives mobile, name, group,
                ' content, module and sender id joined by tabs in that order, without URL
                ' encoding. The reply is ignored, but network errors propagate to the caller.
                PushToWeb(tmpSenderAgent, ToMobileNo & vbTab & ToName & vbTab & ToCorp & vbTab & Content & vbTab & SrcModule & vbTab & SenderID, System.Text.Encoding.UTF8)
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Routes one message by the sender's FSenderAgent. "service" queues a row that carries the
    ''' scheme, item, user and reply keys. Any other value goes through the public overload. With
    ''' Prompt True, the user is asked before resending anything already recorded in t_SMS_His for
    ''' the same scheme, number and content.
    ''' </summary>
    Private Sub SendSMS(ByVal SchemeID As String, ByVal ProcItemID As Integer, ByVal ProcUserID As String, ByVal ReplyKeys As String, _
            ByVal SrcModule As String, ByVal SenderID As Integer, ByVal ToMobileNo As String, ByVal ToName As String, ByVal ToCorp As String, ByVal Content As String, Optional ByVal Prompt As Boolean = False)
        ''发送一个短信
        ''参数：
        ''1.SchemeID:方案ID
        ''2.ProcItemID:处理明细ID
        ''3.ProcUserID:处理人帐号
        ''4.ReplyKeys:回复关键字
        ''5.SrcModule:来源模块
        ''6. ToMobileNo,ToName,ToCorp,Content：接收人的手机号，姓名，组别，短信内容
        If ToMobileNo = "" Or Content = "" Then Exit Sub

        ' Unlike the public overload, this lookup does not filter on FActive; it only reads the
        ' agent that picks the route.
        Dim tmpSenderType As String = Cnn.GetSingleValue("Select FSenderAgent from t_SMS_Sender Where FSenderID=" & SenderID)
        Select Case tmpSenderType
            Case "service"
                ' The pending-duplicate test looks only at number and content, so the same text
                ' for another scheme still counts as already queued.
                If Cnn.GetSingleValue("Select count(*) from t_SMS_New Where FToMobileNo='" & EasyFC.SQLEncode(ToMobileNo) & "' And FContent='" & EasyFC.SQLEncode(Content) & "'") = 0 Then
                    If Prompt Then
                        If Cnn.GetSingleValue("Select count(*) from t_SMS_His Where FSchemeID='" & EasyFC.SQLEncode(SchemeID) & "' And FToMobileNo='" & EasyFC.SQLEncode(ToMobileNo) & "' And FContent='" & EasyFC.SQLEncode(Content) & "'") > 0 Then
                            If MsgBox("该短信已发送，是否重新发送？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "提示") = MsgBoxResult.No Then
                                Exit Sub
                            End If
                        End If
                    End If
                    ' Old reply-wait rows for this scheme and number are removed only when a new
                    ' message is actually queued; a declined resend or a pending duplicate leaves
                    ' them in place.
                    Cnn.Execute("Delete from t_SMS_ReplyWait Where FSchemeID='" & EasyFC.SQLEncode(SchemeID) & "' And FMobileNo='" & EasyFC.SQLEncode(ToMobileNo) & "'")
                    ' ReplyKeys is stored in FDynReplyKeys; on workflow submission it carries the
                    ' letter and organization list built in OAEvent_AfterExamineSubmit.
                    Cnn.Execute("Insert Into t_SMS_New(FMsgID,FToMobileNo,FToName,FToCorp,FContent,FSchemeID,FProcItemID,FProcUserID,FDynReplyKeys,FSrcModule,FSenderID,FCreateTime)" _
                        & "Values(newid(),'" & EasyFC.SQLEncode(ToMobileNo) & "','" & EasyFC.SQLEncode(ToName) & "','" & EasyFC.SQLEncode(ToCorp) _
                        & "','" & EasyFC.SQLEncode(Content) & "','" & EasyFC.SQLEncode(SchemeID) _
                        & "'," & ProcItemID & ",'" & EasyFC.SQLEncode(ProcUserID) & "','" & EasyFC.SQLEncode(ReplyKeys) _
                        & "','" & EasyFC.SQLEncode(SrcModule) & "'," & SenderID & ",getdate())")
                ElseIf Prompt Then
                    ' Only prompted calls report the pending duplicate; without Prompt it is
                    ' skipped silently.
                    MsgBox("该短信已在待发送缓冲区！[如果短信长时间处于待发送缓冲区则请检查短信发送模块是否正常。]", MsgBoxStyle.Information, "提示")
                End If
            Case Else
                If Prompt Then
                    If Cnn.GetSingleValue("Select count(*) from t_SMS_His Where FSchemeID='" & EasyFC.SQLEncode(SchemeID) & "' And FToMobileNo='" & EasyFC.SQLEncode(ToMobileNo) & "' And FContent='" & EasyFC.SQLEncode(Content) & "'") > 0 Then
                        If MsgBox("该短信已发送，是否重新发送？", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "提示") = MsgBoxResult.No Then
                            Exit Sub
                        End If
                    End If
                End If
                ' The Boolean result is ignored, so an empty-agent sender whose type matches no
                ' case sends nothing without notice. Provider exceptions reach the event handler
                ' that started the send.
                SendSMS(ToMobileNo, ToName, ToCorp, Content, SrcModule, SenderID, False)
        End Select
    End Sub

    ''' <summary>
    ''' Sends to one literal number. The name and the group may each be literal text or a statement
    ''' starting with "select ", whose single value from GetSingleValue is used instead.
    ''' </summary>
    Private Sub SendSMS_Set2(ByVal SchemeID As String, ByVal ProcItemID As Integer, ByVal ProcUserID As String, ByVal ReplyKeys As String, _
        ByVal SrcModule As String, ByVal SenderID As Integer, ByVal ToMobileNo As String, ByVal ToNameSet As String, ByVal ToCorpSet As String, ByVal Content As String, Optional ByVal Prompt As Boolean = False)
        ''发送一组短信，如果收件人集合为SQL语言，则系统自动翻译，组别集合是选填的，但如果其第一列没有对应手机号码的收件人，则不显示，只根据手机及姓名
        ''参数：
        ''1.SchemeID:方案ID
        ''2.ProcItemID:处理明细ID
        ''3.ProcUserID:处理人帐号
        ''4.ReplyKeys:回复关键字
        ''5.SrcModule:来源模块
        ''6. ToMobileNoSet,ToNameSet,ToCorpSet：接收人的手机号，姓名，组别集，短信内容:可以是SQL语句，SQL语言返回第一列必须是手机号码，第二列联系人姓名
        Dim tmpCorp As String, tmpName As String
        ' The test trims, lowercases and needs a space after "select". For example, "  SELECT
        ' FName From t_Emp" counts as a query, while "select*..." or a line break after the
        ' keyword is taken as literal text.
        If LCase(Microsoft.VisualBasic.Left(Trim(ToNameSet), 7)) <> "select " Then
            tmpName = ToNameSet
        Else
            tmpName = Cnn.GetSingleValue(ToNameSet)
        End If

        If LCase(Microsoft.VisualBasic.Left(Trim(ToCorpSet), 7)) <> "select " Then
            tmpCorp = ToCorpSet
        Else
            tmpCorp = Cnn.GetSingleValue(ToCorpSet)
        End If

        SendSMS(SchemeID, ProcItemID, ProcUserID, ReplyKeys, SrcModule, SenderID, ToMobileNo, tmpName, tmpCorp, Content, Prompt)
    End Sub

    ''' <summary>
    ''' Expands a recipient set into single sends. Literal numbers go once through SendSMS_Set2. A
    ''' one-column query sends one message per row. A query with two or more columns takes column 0
    ''' as a key and column 1 as the mobile number, and looks up each row's name and group by that
    ''' key.
    ''' </summary>
    Private Sub SendSMS_Set(ByVal SchemeID As String, ByVal ProcItemID As Integer, ByVal ProcUserID As String, ByVal ReplyKeys As String, _
            ByVal SrcModule As String, ByVal SenderID As Integer, ByVal ToMobileNoSet As String, ByVal ToNameSet As String, ByVal ToCorpSet As String, ByVal Content As String, Optional ByVal Prompt As Boolean = False)
        ''发送一组短信，如果收件人集合为SQL语言，则系统自动翻译，组别集合是选填的，但如果其第一列没有对应手机号码的收件人，则不显示，只根据手机及姓名
        ''参数：
        ''1.SchemeID:方案ID
        ''2.ProcItemID:处理明细ID
        ''3.ProcUserID:处理人帐号
        ''4.ReplyKeys:回复关键字
        ''5.SrcModule:来源模块
        ''6. ToMobileNoSet,ToNameSet,ToCorpSet：接收人的手机号，姓名，组别集，短信内容:可以是SQL语句，SQL语言返回第一列必须是手机号码，第二列联系人姓名
        Dim tmpDT As DataTable, tmpDR As DataRow
        ' Literal number text, including an empty one, is passed on unchanged; the empty case is
        ' dropped later by the content and number check.
        If LCase(Microsoft.VisualBasic.Left(Trim(ToMobileNoSet), 7)) <> "select " Then
            SendSMS_Set2(SchemeID, ProcItemID, ProcUserID, ReplyKeys, SrcModule, SenderID, ToMobileNoSet, ToNameSet, ToCorpSet, Content, Prompt)
            Exit Sub
        End If
        tmpDT = Cnn.GetDataTable(ToMobileNoSet)
        ' With one column, each row's value is the number, and SendSMS_Set2 resolves any name or
        ' group query again for every row.
        If tmpDT.Columns.Count = 1 Then
            For Each tmpDR In tmpDT.Rows
                SendSMS_Set2(SchemeID, ProcItemID, ProcUserID, ReplyKeys, SrcModule, SenderID, tmpDR(0), ToNameSet, ToCorpSet, Content, Prompt)
            Next
        Else
            Dim tmpNameDT As DataTable
            Dim tmpCorpDT As DataTable
            Dim tmpName As String
            Dim tmpCorp As String
            If LCase(Microsoft.VisualBasic.Left(Trim(ToNameSet), 7)) = "select " Then
                tmpNameDT = Cnn.GetDataTable(ToNameSet)
                ' A one-column name query gives one value, from the first row, for every
                ' recipient; the table is then released and set to Nothing, so the per-row lookup
                ' below is skipped. With zero rows, tmpName stays unset.
                If tmpNameDT.Columns.Count = 1 Then
                    If tmpNameDT.Rows.Count > 0 Then
                        tmpName = tmpNameDT.Rows(0)(0)
                    End If
                    tmpNameDT.Dispose()
                    tmpNameDT = Nothing
                End If
            Else
                tmpName = ToNameSet
            End If
            If LCase(Microsoft.VisualBasic.Left(Trim(ToCorpSet), 7)) = "select " Then
                tmpCorpDT = Cnn.GetDataTable(ToCorpSet)
                ' Works the same way as the name query above: one column gives a single shared
                ' group, and more columns keep the table for matching by key.
                If tmpCorpDT.Columns.Count = 1 Then
                    If tmpCorpDT.Rows.Count > 0 Then
                        tmpCorp = tmpCorpDT.Rows(0)(0)
                    End If
                    tmpCorpDT.Dispose()
                    tmpCorpDT = Nothing
                End If
            Else
                tmpCorp = ToCorpSet
            End If
            Dim tmptmpDr As DataRow
            ' The name and group tables are scanned in full for every recipient row, so cost grows
            ' with recipients times lookup rows.
            For Each tmpDR In tmpDT.Rows
                If tmpNameDT IsNot Nothing Then
                    tmpName = ""
                    For Each tmptmpDr In tmpNameDT.Rows
                        ' Keys are compared by value and no loop exits early, so the last matching
                        ' row wins; with no match the name or group stays empty.
                        If tmptmpDr(0) = tmpDR(0) Then
                            tmpName = tmptmpDr(1)
                        End If
                    Next
                End If
                If tmpCorpDT IsNot Nothing Then
                    tmpCorp = ""
                    For Each tmptmpDr In tmpCorpDT.Rows
                        If tmptmpDr(0) = tmpDR(0) Then
                            tmpCorp = tmptmpDr(1)
                        End If
                    Next
                End If
                ' In this branch the mobile number is the second column of the recipient query,
                ' not the first.
                SendSMS(SchemeID, ProcItemID, ProcUserID, ReplyKeys, SrcModule, SenderID, tmpDR(1), tmpName, tmpCorp, Content, Prompt)
            Next
            If tmpNameDT IsNot Nothing Then
                tmpNameDT.Dispose()
                tmpNameDT = Nothing
            End If
            If tmpCorpDT IsNot Nothing Then
                tmpCorpDT.Dispose()
                tmpCorpDT = Nothing
            End If
        End If
        tmpDT.Dispose()
        tmpDT = Nothing
    End Sub

    ''' <summary>
    ''' Opens the group-sending form modally; all sending from there happens inside that form.
    ''' </summary>
    Public Sub GroupSendSMS()
        Dim frm As frmGroupSender
        frm = New frmGroupSender
        frm.ShowDialog()
        frm.Dispose()
        frm = Nothing
    End Sub

    Private Function SetText(ByVal dw As DataWindow, ByVal Text As String) As String
        ' Decided once from the whole text, so either every value in the text is encoded or none
        ' is.
        Dim tmpIsSQL As Boolean = LCase(Left(Trim(Text), 7)) = "select "
        Dim p1 As Integer
        p1 = InStr(Text, "[")
        While p1 > 0
            Dim tmpStr As String
            Dim p2 As Integer
            tmpStr = ""
            p2 = InStr(p1 + 1, Text, "]")
            If p2 > 0 Then
                ' Skips over runs of "[" so the name starts after the last one. The earlier
                ' brackets stay as literal text, so "[[Amt]" with Amt = 5 becomes "[5".
                While Mid(Text, p1 + 1, 1) = "["
                    p1 = p1 + 1
                End While
                Dim tmpName As String
                tmpName = Mid(Text, p1 + 1, p2 - p1 - 1)
                ' The "@" is kept in the name passed to GetSysVariableValue.
                If Left(tmpName, 1) = "@" Then
                    tmpStr = SQLValue(EasyWhere.GetSysVariableValue(tmpName), tmpIsSQL)
                ElseIf tmpName <> "" Then
                    ' A plain form field takes priority; grid syntax is tried only when no editor
                    ' exists for the whole name.
                    Dim obj As Object = dw.BaseItemEditor(tmpName)

                    If obj IsNot Nothing Then
                        tmpStr = SQLValue(obj.Value, tmpIsSQL)
                    Else
                        Dim p3 As Integer
                        p3 = InStr(tmpName, ".")
                        If p3 > 0 Then
                            ''明细表或Grid
                            Dim grid As EasyGrid
                            ' The text before the first dot names the grid; an unknown grid keeps
                            ' the placeholder as it was written.
                            grid = dw.Grid(Left(tmpName, p3 - 1))
                            If Not grid Is Nothing Then
                                tmpName = Mid(tmpName, p3 + 1)
                                Dim p4 As Integer, p5 As Integer

                                p4 = 0
                                ''查找参数
                                p3 = InStr(tmpName, ".")
                                If p3 > 0 Then
                                    ' Val turns a non-numeric row part into 0, and 0 selects all
                                    ' rows, so row 0 cannot be chosen by itself: "[Items.0.Qty]"
                                    ' behaves like "[Items.Qty]".
                                    p4 = Val(Left(tmpName, p3 - 1))
                                    tmpName = Mid(tmpName, p3 + 1)
                                End If
                                If p4 = 0 Then
                                    For p4 = 0 To grid.Rows.Count - 1
                                        ' Values from consecutive rows are separated by one space.
                                        If p4 > 0 Then tmpStr = tmpStr & " "
                                        ' The column part is split on "+". Parts that are column
                                        ' names insert cell values, and other parts are copied as
                                        ' literal text. For example, "[Items.Name+ x +Qty]" over
                                        ' rows Pen/3 and Ink/2 gives "Pen x 3 Ink x 2".
                                        For p5 = 1 To EasyFC.GetSubStringN(tmpName, "+")
                                            p3 = grid.Cols.IndexOf(EasyFC.GetSubString(tmpName, "+", p5), False)
                                            If p3 >= 0 Then
                                                ' Appending "" coerces the cell to a string before
                                                ' it is optionally encoded.
                                                tmpStr = tmpStr & SQLValue(grid(p4, p3) & "", tmpIsSQL)
                                            Else
                                                tmpStr = tmpStr & EasyFC.GetSubString(tmpName, "+", p5)
                                            End If
                                        Next
                                    Next
                                Else
                                    For p5 = 1 To EasyFC.GetSubStringN(tmpName, "+")
                                        p3 = grid.Cols.IndexOf(EasyFC.GetSubString(tmpName, "+", p5), False)
                                        If p3 >= 0 Then
                                            tmpStr = tmpStr & SQLValue(grid(p4, p3) & "", tmpIsSQL)
                                        Else
                                            tmpStr = tmpStr & EasyFC.GetSubString(tmpName, "+", p5)
                                        End If
                                    Next
                                End If
                            Else
                                ' Restores the placeholder verbatim; tmpName has already lost its
                                ' grid prefix here, so "[Bad.Col]" comes back as "[Col]".
                                tmpStr = "[" & tmpName & "]"
                            End If
                        Else
                            tmpStr = "[" & tmpName & "]"
                        End If
                    End If
                End If
                ' Splices the replacement over the whole bracket span. An empty name, as in "[]",
                ' resolves to nothing and so deletes the brackets.
                Text = Left(Text, p1 - 1) & tmpStr & Mid(Text, p2 + 1)
            Else
                ' An opening bracket with no later "]" ends expansion, and the rest of the text is
                ' left unchanged.
                Exit While
            End If
            ' Searching resumes after the inserted text, so brackets inside substituted values, or
            ' inside restored unresolved placeholders, are never expanded again.
            p1 = InStr(p1 + Len(tmpStr), Text, "[")
        End While
        Return Text
    End Function

    ''' <summary>
    ''' Encoding applies only when the surrounding text is a query; message text keeps quotes and
    ''' other characters unchanged.
    ''' </summary>
    Private Function SQLValue(ByVal Value As String, ByVal IsSQL As Boolean) As String
        If IsSQL Then Return EasyFC.SQLEncode(Value)
        Return Value
    End Function
    '========单据事件 ----开始===================
    Private Sub BillEvent_AfterCheck(ByVal sender As Object, ByVal e As EasyBill.EventHandler.CheckEventArgs) Handles BillEvent.AfterCheck
        ' Reads the FCheck<Level> flag of the saved bill to tell an approval from a rollback. At
        ' Level 2, for example, a true FCheck2 fires the 'Check2' schemes and a false one fires
        ' the 'Return2' schemes.
        If Cnn.GetSingleValue("Select FCheck" & e.Level & " from " & CType(e.DataWindow, EasyBill.DataWindow).UpdateTableName & " Where FBillID=" & e.BillID) Then
            ''检查
            Dim tmpDT As DataTable
            ' FIndex fixes the order in which the schemes send. Bill handlers pass the bill id as
            ' the item id, empty user and reply keys, and no prompting.
            tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.TemplateID) & "' And FCreateWhen='Check" & e.Level & "' And FActive=1 Order By FIndex")
            Dim tmpDR As DataRow
            For Each tmpDR In tmpDT.Rows
                SendSMS_Set(tmpDR("FSchemeID"), e.BillID, "", "", "单据系统", tmpDR("FSenderID"), SetText(e.DataWindow, tmpDR("FReceiveMobileNo")), SetText(e.DataWindow, tmpDR("FReceiveName")), SetText(e.DataWindow, tmpDR("FReceiveCorp")), SetText(e.DataWindow, tmpDR("FContent")))
            Next
            tmpDT.Dispose()
            tmpDT = Nothing
        Else
            ''回退
            Dim tmpDT As DataTable
            tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.TemplateID) & "' And FCreateWhen='Return" & e.Level & "' And FActive=1 Order By FIndex")
            Dim tmpDR As DataRow
            For Each tmpDR In tmpDT.Rows
                SendSMS_Set(tmpDR("FSchemeID"), e.BillID, "", "", "单据系统", tmpDR("FSenderID"), SetText(e.DataWindow, tmpDR("FReceiveMobileNo")), SetText(e.DataWindow, tmpDR("FReceiveName")), SetText(e.DataWindow, tmpDR("FReceiveCorp")), SetText(e.DataWindow, tmpDR("FContent")))
            Next
            tmpDT.Dispose()
            tmpDT = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fires every active 'Save' scheme of the template after each save, with no prompting.
    ''' </summary>
    Private Sub BillEvent_AfterSave(ByVal sender As Object, ByVal e As EasyBill.EventHandler.AfterSaveEventArgs) Handles BillEvent.AfterSave
        ''保存
        Dim tmpDT As DataTable
        tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.TemplateID) & "' And FCreateWhen='Save' And FActive=1 Order By FIndex")
        Dim tmpDR As DataRow
        For Each tmpDR In tmpDT.Rows
            SendSMS_Set(tmpDR("FSchemeID"), e.BillID, "", "", "单据系统", tmpDR("FSenderID"), SetText(e.DataWindow, tmpDR("FReceiveMobileNo")), SetText(e.DataWindow, tmpDR("FReceiveName")), SetText(e.DataWindow, tmpDR("FReceiveCorp")), SetText(e.DataWindow, tmpDR("FContent")))
        Next
        tmpDT.Dispose()
        tmpDT = Nothing
    End Sub

    ''' <summary>
    ''' Matches the 'UnCheck&lt;Level&gt;' schemes, so each check level can carry its own undo
    ''' message.
    ''' </summary>
    Private Sub BillEvent_AfterUnCheck(ByVal sender As Object, ByVal e As EasyBill.EventHandler.CheckEventArgs) Handles BillEvent.AfterUnCheck
        ''取消检查
        Dim tmpDT As DataTable
        tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.TemplateID) & "' And FCreateWhen='UnCheck" & e.Level & "' And FActive=1 Order By FIndex")
        Dim tmpDR As DataRow
        For Each tmpDR In tmpDT.Rows
            SendSMS_Set(tmpDR("FSchemeID"), e.BillID, "", "", "单据系统", tmpDR("FSenderID"), SetText(e.DataWindow, tmpDR("FReceiveMobileNo")), SetText(e.DataWindow, tmpDR("FReceiveName")), SetText(e.DataWindow, tmpDR("FReceiveCorp")), SetText(e.DataWindow, tmpDR("FContent")))
        Next
        tmpDT.Dispose()
        tmpDT = Nothing
    End Sub

    ''' <summary>
    ''' Schemes are matched on the command name as well. This is the only bill handler that prompts,
    ''' so the user can confirm resends and sees the notice about pending duplicates.
    ''' </summary>
    Private Sub BillEvent_CommandClick(ByVal sender As Object, ByVal e As EasyBill.EventHandler.CommandClickEventArgs) Handles BillEvent.CommandClick
        Dim tmpDT As DataTable
        tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.TemplateID) & "' And FCreateWhen='CommandClick' And FCommandName='" & EasyFC.SQLEncode(e.CommandName) & "' And FActive=1 Order By FIndex")
        Dim tmpDR As DataRow
        For Each tmpDR In tmpDT.Rows
            SendSMS_Set(tmpDR("FSchemeID"), e.BillID, "", "", "单据系统", tmpDR("FSenderID"), SetText(e.DataWindow, tmpDR("FReceiveMobileNo")), SetText(e.DataWindow, tmpDR("FReceiveName")), SetText(e.DataWindow, tmpDR("FReceiveCorp")), SetText(e.DataWindow, tmpDR("FContent")), True)
        Next
        tmpDT.Dispose()
        tmpDT = Nothing
    End Sub
    '========单据事件 ----结束===================

    '========OA事件 ----开始===================
    Private Sub OAEvent_AfterExaminePass(ByVal sender As Object, ByVal e As OA.EventHandler.ExaminePassEventArgs) Handles OAEvent.AfterExaminePass
        Dim tmpDT As DataTable, tmpDR As DataRow
        tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.QueryID) & "' And FCreateWhen='OAExamineFinal' And FActive=1 Order By FIndex")
        ' The user and employee lookups run only when at least one scheme matches.
        If tmpDT.Rows.Count > 0 Then
            Dim tmpUserID As Integer, tmpEmpID As Integer
            ' Everything after the first "U" in FromID is parsed as the user id, so "G3U15" gives
            ' 15; text that is not numeric there raises a conversion error.
            tmpUserID = Mid(e.FromID, InStr(e.FromID, "U") + 1)
            tmpEmpID = Cnn.GetSingleValue("Select FEmpID from t_User Where FID=" & tmpUserID)
            For Each tmpDR In tmpDT.Rows
                ' @OA_ReceiveEmpID is replaced as plain text before SetText runs, so the employee
                ' id is already in place in queries and content when placeholders are expanded.
                SendSMS_Set(tmpDR("FSchemeID"), e.DataForm.CurBillID, "", "", "单据系统", tmpDR("FSenderID"), SetText(e.DataForm, Replace(tmpDR("FReceiveMobileNo"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FReceiveName"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FReceiveCorp"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FContent"), "@OA_ReceiveEmpID", tmpEmpID)))
            Next
        End If
        tmpDT.Dispose()
        tmpDT = Nothing
    End Sub

    ''' <summary>
    ''' Same flow as a final pass, but driven by the 'OAExamineReturn' schemes and passing Prompt
    ''' False explicitly.
    ''' </summary>
    Private Sub OAEvent_AfterExamineReturn(ByVal sender As Object, ByVal e As OA.EventHandler.ExamineReturnEventArgs) Handles OAEvent.AfterExamineReturn
        Dim tmpDT As DataTable, tmpDR As DataRow
        tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.QueryID) & "' And FCreateWhen='OAExamineReturn' And FActive=1 Order By FIndex")
        If tmpDT.Rows.Count > 0 Then
            Dim tmpUserID As Integer, tmpEmpID As Integer
            tmpUserID = Mid(e.FromID, InStr(e.FromID, "U") + 1)
            tmpEmpID = Cnn.GetSingleValue("Select FEmpID from t_User Where FID=" & tmpUserID)
            For Each tmpDR In tmpDT.Rows
                SendSMS_Set(tmpDR("FSchemeID"), e.DataForm.CurBillID, "", "", "单据系统", tmpDR("FSenderID"), SetText(e.DataForm, Replace(tmpDR("FReceiveMobileNo"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FReceiveName"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FReceiveCorp"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FContent"), "@OA_ReceiveEmpID", tmpEmpID)), False)
            Next
        End If
        tmpDT.Dispose()
        tmpDT = Nothing
    End Sub

    ''' <summary>
    ''' Unlike the other workflow handlers, this one uses the target user in ToID and matches
    ''' FCommandName against the step being submitted to.
    ''' </summary>
    Private Sub OAEvent_AfterExamineSubmit(ByVal sender As Object, ByVal e As OA.EventHandler.ExamineSubmitEventArgs) Handles OAEvent.AfterExamineSubmit
        ''任务生成确认发送时，任务发送对象格式：
        ''第一部分：所有接收单位
        ''第二部分：所有接收单位下面的联系人
        Dim tmpDT As DataTable, tmpDR As DataRow
        tmpDT = Cnn.GetDataTable("Select * from t_SMS_Scheme Where FModule=0 And FDataID='" & EasyFC.SQLEncode(e.QueryID) & "' And FCreateWhen='OASubmit' And FCommandName='" & EasyFC.SQLEncode(e.ToExamineStep) & "' And FActive=1 Order By FIndex")
        If tmpDT.Rows.Count > 0 Then
            Dim tmpUserID As Integer, tmpEmpID As Integer
            Dim tmpBillID As Integer
            tmpUserID = Mid(e.ToID, InStr(e.ToID, "U") + 1)
            tmpEmpID = Cnn.GetSingleValue("Select FEmpID from t_User Where FID=" & tmpUserID)
            ' This bill id is used only for the organization lookup below; the send itself still
            ' passes e.DataForm.CurBillID.
            If TypeOf e.DataForm Is EasyBill.DataWindow Then
                tmpBillID = e.DataForm.CurBillID
            Else
                tmpBillID = e.DataForm.ItemValue("FID")
            End If
            Dim SetDesc As String
            Dim ReferToOrg As String
            Dim SetArray() As String, ToOrgArray() As String
            Dim tmpSetText As String

            SetDesc = ""
            ' An empty result leaves both SetDesc and the reply keys empty.
            ReferToOrg = EasyOA.GetExamineReferToOrg(e.QueryType, e.QueryID, tmpBillID)
            tmpSetText = ""
            If ReferToOrg <> "" Then
                ' The result is read as two sections split by a double tab: organizations first,
                ' then set names, each list separated by single tabs. They are paired by position.
                ToOrgArray = Split(EasyFC.GetSubString(ReferToOrg, vbTab & vbTab, 1), vbTab)
                SetArray = Split(EasyFC.GetSubString(ReferToOrg, vbTab & vbTab, 2), vbTab)
                Dim i As Integer
                For i = 0 To SetArray.Length - 1
                    ' Sets are lettered from A. For example, organizations "11\t12" and sets
                    ' "Dept\tShop" give SetDesc "(A-Dept,B-Shop)" and reply keys "A,B" + tab +
                    ' "11,12".
                    SetDesc = SetDesc & IIf(i > 0, ",", "") & Chr(Asc("A") + i) & "-" & SetArray(i)
                    tmpSetText = tmpSetText & IIf(i > 0, ",", "") & Chr(Asc("A") + i)
                Next
                tmpSetText = tmpSetText & vbTab
                For i = 0 To SetArray.Length - 1
                    tmpSetText = tmpSetText & IIf(i > 0, ",", "") & ToOrgArray(i)
                Next
                SetDesc = "(" & SetDesc & ")"
            End If

            For Each tmpDR In tmpDT.Rows
                ' "[]" must be replaced with SetDesc before SetText runs, because SetText deletes
                ' empty brackets. The target id goes in as the processing user and the lettered
                ' list as the reply keys.
                SendSMS_Set(tmpDR("FSchemeID"), e.DataForm.CurBillID, e.ToID, tmpSetText, "单据系统", tmpDR("FSenderID"), SetText(e.DataForm, Replace(tmpDR("FReceiveMobileNo"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FReceiveName"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(tmpDR("FReceiveCorp"), "@OA_ReceiveEmpID", tmpEmpID)), SetText(e.DataForm, Replace(Replace(tmpDR("FContent"), "[]", SetDesc), "@OA_ReceiveEmpID", tmpEmpID)))
            Next
        End If
        tmpDT.Dispose()
        tmpDT = Nothing
    End Sub
    '========OA事件 ----结束===================

    Private Function PushToWeb(ByVal weburl As String, ByVal data As String, ByVal encode As System.Text.Encoding) As String
        ''将数据推到web服务器指定url
        ''参数：
        ''  1.weburl:web地址
        ''  2.data:数据，如：name=tom&weight=12
        ''  3. encode:编码，一般是 Encoding.UTF8
        Dim b() As Byte = encode.GetBytes(data)
        ' Sends the data as a form-encoded POST body and returns the raw reply text.
        Dim req As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(New Uri(weburl)), System.Net.HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/x-www-form-urlencoded"
        ' The length is the encoded byte count, not the character count, which differs for
        ' multi-byte UTF-8 text.
        req.ContentLength = b.Length
        Dim hs As System.IO.Stream = req.GetRequestStream()
        hs.Write(b, 0, b.Length)
        ' The request stream must be closed before GetResponse, or the request body is not
        ' complete.
        hs.Close()
        ' HttpWebRequest raises a WebException for error status codes, so callers only ever see
        ' the text of successful replies.
        Dim HResponse As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
        ' The reply is decoded with the same encoding as the request, whatever charset the server
        ' declares.
        Dim reader As System.IO.StreamReader = New System.IO.StreamReader(HResponse.GetResponseStream(), encode)
        Dim retstr As String = reader.ReadToEnd()
        reader.Close()
        reader.Dispose()
        Return retstr
    End Function

End Module
