'平台的替身：Easy.Win.EasyWhere（系统变量），以及 ModSMSC 只创建、不调用的 EasyUser、EasyBase、EasyPrint。
Namespace EasyWhere
    Public Class EasyWhere
        ''登录用户，由宿主程序传入
        Public Shared UserID As Integer

        ''系统变量 @Date、@Time、@UserID 的值；未知的变量为空串
        Public Function GetSysVariableValue(ByVal Name As String) As String
            Select Case LCase(Name)
                Case "@date" : Return Format(Today, "yyyy-MM-dd")
                Case "@time" : Return Format(Now, "HH:mm:ss")
                Case "@userid" : Return CStr(UserID)
            End Select
            Return ""
        End Function
    End Class
End Namespace

Namespace EasyUser
    Public Class EasyUser
    End Class
End Namespace

Namespace EasyBase
    Public Class EasyBase
    End Class
End Namespace

Namespace EasyPrint
    Public Class EasyPrint
    End Class
End Namespace
