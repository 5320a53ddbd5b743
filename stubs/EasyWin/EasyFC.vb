'平台的替身：Easy.Win.EasyFC，平台的常用函数。
Public Class EasyFC
    ''Value 为 Nothing 或 DBNull 时返回 NullValue；第三个参数 ModSMSC 传入空串，这里不用
    Public Function IsNull(ByVal Value As Object, ByVal NullValue As Object, ByVal Reserved As Object) As Object
        If Value Is Nothing OrElse IsDBNull(Value) Then Return NullValue
        Return Value
    End Function

    ''按分隔符（可多于一个字符）分出的段数
    Public Function GetSubStringN(ByVal Text As String, ByVal Separator As String) As Integer
        Return Split(Text, Separator).Length
    End Function

    ''按分隔符分出的第 N 段，从 1 数起
    Public Function GetSubString(ByVal Text As String, ByVal Separator As String, ByVal N As Integer) As String
        Dim tmpParts() As String = Split(Text, Separator)
        If N < 1 Or N > tmpParts.Length Then Return ""
        Return tmpParts(N - 1)
    End Function

    Public Function SQLEncode(ByVal Text As String) As String
        Return Replace(Text, "'", "''")
    End Function
End Class
