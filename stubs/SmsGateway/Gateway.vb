'短信服务商网关（创瑞、荣润）与代理地址的替身：HttpListener 监听参数1的地址（如 http://127.0.0.1:8790/），
'账号、密码为参数3、4；收下的每条短信以一行（手机号码<TAB>内容）追加到参数2所指的文件。
'服务商的表单：账号、密码相符且有手机号码和内容时答 "0,<短信ID>"，否则答一行错误；代理的 Tab 分隔数据答 "0"。
Public Module Gateway
    Public Sub Main(ByVal args() As String)
        Dim tmpListener As New System.Net.HttpListener
        Dim tmpMsgID As Integer = 0
        tmpListener.Prefixes.Add(args(0))
        tmpListener.Start()
        Do
            Dim tmpContext As System.Net.HttpListenerContext = tmpListener.GetContext()
            Dim tmpBody As String = New System.IO.StreamReader(tmpContext.Request.InputStream, System.Text.Encoding.UTF8).ReadToEnd()
            Dim tmpMobile As String, tmpContent As String, tmpAnswer As String
            If InStr(tmpBody, vbTab) > 0 Then
                ''代理：手机号码、姓名、单位、内容、来源模块、发送人ID
                Dim tmpParts() As String = Split(tmpBody, vbTab)
                tmpMobile = tmpParts(0)
                tmpContent = tmpParts(3)
                tmpAnswer = "0"
            Else
                ''创瑞：name、pwd、content、mobile、type；荣润：namename、password、content、mobile
                Dim tmpFields As New System.Collections.Specialized.NameValueCollection
                For Each tmpPair As String In Split(tmpBody, "&")
                    Dim p As Integer = InStr(tmpPair, "=")
                    If p > 0 Then tmpFields(Left(tmpPair, p - 1)) = System.Net.WebUtility.UrlDecode(Mid(tmpPair, p + 1))
                Next
                tmpMobile = tmpFields("mobile") & ""
                tmpContent = tmpFields("content") & ""
                If (tmpFields("name") & tmpFields("namename")) <> args(2) Or (tmpFields("pwd") & tmpFields("password")) <> args(3) Then
                    tmpAnswer = "-1,账号或密码错误"
                ElseIf tmpMobile = "" Or tmpContent = "" Then
                    tmpAnswer = "-2,手机号码或内容为空"
                Else
                    tmpMsgID = tmpMsgID + 1
                    tmpAnswer = "0," & tmpMsgID
                End If
            End If
            If tmpAnswer.Split(",")(0) = "0" Then System.IO.File.AppendAllText(args(1), tmpMobile & vbTab & tmpContent & vbLf)
            Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(tmpAnswer)
            tmpContext.Response.OutputStream.Write(b, 0, b.Length)
            tmpContext.Response.Close()
        Loop
    End Sub
End Module
