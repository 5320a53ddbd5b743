'平台的替身：Easy.Win.EasyDBConnection，经 MySqlConnector 把 SQL 交给 MariaDB。
'平台的 SQL 是 SQL Server 的：MariaDB 没有的 "Select top N ..." 在这里改为 "... LIMIT N"；
'newid()、getdate() 由 stubs/EasyWin/EasyWin.sql 建为 MariaDB 函数；引号只以两个单引号转义（NO_BACKSLASH_ESCAPES）。
Public Class EasyDBConnection
    Private tmpCnn As MySqlConnector.MySqlConnection

    Public Sub New(ByVal ConnectionString As String)
        tmpCnn = New MySqlConnector.MySqlConnection(ConnectionString)
        tmpCnn.Open()
        Execute("SET SESSION sql_mode=CONCAT(@@sql_mode,',NO_BACKSLASH_ESCAPES')")
    End Sub

    ''新的 SQL 以 @p0、@p1…… 传值
    Private Function NewCommand(ByVal SQL As String, ByVal Paras() As Object) As MySqlConnector.MySqlCommand
        Dim tmpMatch As Match = Regex.Match(SQL, "^\s*select\s+top\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If tmpMatch.Success Then SQL = "Select " & tmpMatch.Groups(2).Value & " LIMIT " & tmpMatch.Groups(1).Value
        Dim tmpCmd As New MySqlConnector.MySqlCommand(SQL, tmpCnn)
        For i As Integer = 0 To Paras.Length - 1
            tmpCmd.Parameters.AddWithValue("@p" & i, Paras(i))
        Next
        Return tmpCmd
    End Function

    Public Function GetDataTable(ByVal SQL As String, ByVal ParamArray Paras() As Object) As DataTable
        Dim tmpDT As New DataTable
        Call New MySqlConnector.MySqlDataAdapter(NewCommand(SQL, Paras)).Fill(tmpDT)
        Return tmpDT
    End Function

    ''第一行，没有时为 Nothing
    Public Function GetSingleRow(ByVal SQL As String, ByVal ParamArray Paras() As Object) As DataRow
        Dim tmpDT As DataTable = GetDataTable(SQL, Paras)
        If tmpDT.Rows.Count = 0 Then Return Nothing
        Return tmpDT.Rows(0)
    End Function

    ''第一个值，没有时为 Nothing
    Public Function GetSingleValue(ByVal SQL As String, ByVal ParamArray Paras() As Object) As Object
        Return NewCommand(SQL, Paras).ExecuteScalar()
    End Function

    Public Function Execute(ByVal SQL As String, ByVal ParamArray Paras() As Object) As Integer
        Return NewCommand(SQL, Paras).ExecuteNonQuery()
    End Function
End Class
