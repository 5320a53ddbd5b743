'平台的替身：Easy.Win.EasyBill，单据系统：唯一的单据事件中心（宿主程序由它引发事件）与按表名、单据ID 从数据库读出的单据窗口。
Namespace EasyBill
    Public Class EasyBill
        Private Shared tmpEventHandler As New EventHandler

        Public ReadOnly Property EventHandler As EventHandler
            Get
                Return tmpEventHandler
            End Get
        End Property
    End Class

    Public Class EventHandler
        Public Event AfterSave(ByVal sender As Object, ByVal e As AfterSaveEventArgs)
        Public Event AfterCheck(ByVal sender As Object, ByVal e As CheckEventArgs)
        Public Event AfterUnCheck(ByVal sender As Object, ByVal e As CheckEventArgs)
        Public Event CommandClick(ByVal sender As Object, ByVal e As CommandClickEventArgs)

        Public Sub RaiseAfterSave(ByVal e As AfterSaveEventArgs)
            RaiseEvent AfterSave(Me, e)
        End Sub

        Public Sub RaiseAfterCheck(ByVal e As CheckEventArgs)
            RaiseEvent AfterCheck(Me, e)
        End Sub

        Public Sub RaiseAfterUnCheck(ByVal e As CheckEventArgs)
            RaiseEvent AfterUnCheck(Me, e)
        End Sub

        Public Sub RaiseCommandClick(ByVal e As CommandClickEventArgs)
            RaiseEvent CommandClick(Me, e)
        End Sub

        Public Class BillEventArgs
            Inherits System.EventArgs
            Public TemplateID As String
            Public BillID As Integer
            Public DataWindow As Object
        End Class

        Public Class AfterSaveEventArgs
            Inherits BillEventArgs
        End Class

        Public Class CheckEventArgs
            Inherits BillEventArgs
            Public Level As Integer
        End Class

        Public Class CommandClickEventArgs
            Inherits BillEventArgs
            Public CommandName As String
        End Class
    End Class

    Public Class DataWindow
        Private tmpCnn As EasyDBConnection
        Private tmpRow As DataRow
        Public UpdateTableName As String
        Public CurBillID As Integer

        Public Sub New(ByVal Cnn As EasyDBConnection, ByVal TableName As String, ByVal BillID As Integer)
            tmpCnn = Cnn
            UpdateTableName = TableName
            CurBillID = BillID
            tmpRow = Cnn.GetSingleRow("Select * from " & TableName & " Where FBillID=@p0", BillID)
        End Sub

        Public Function ItemValue(ByVal Name As String) As Object
            Return tmpRow(Name)
        End Function

        ''单据头字段的编辑器；不是字段时为 Nothing
        Public Function BaseItemEditor(ByVal Name As String) As ItemEditor
            If Not tmpRow.Table.Columns.Contains(Name) Then Return Nothing
            Return New ItemEditor With {.Value = tmpRow(Name)}
        End Function

        ''明细表 Name 中属于本单据的行；没有该表时为 Nothing
        Public Function Grid(ByVal Name As String) As Input.EasyGrid
            If tmpCnn.GetSingleValue("Select count(*) from information_schema.tables Where table_schema=database() And table_name=@p0", Name) = 0 Then Return Nothing
            Dim tmpDT As DataTable = tmpCnn.GetDataTable("Select * from " & Name & " Where FBillID=@p0", CurBillID)
            Dim tmpGrid As New Input.EasyGrid With {.AllowUserToAddRows = False}
            For Each tmpCol As DataColumn In tmpDT.Columns
                tmpGrid.Columns.Add(tmpCol.ColumnName, tmpCol.ColumnName)
            Next
            For Each tmpDR As DataRow In tmpDT.Rows
                tmpGrid.Rows.Add(tmpDR.ItemArray)
            Next
            Return tmpGrid
        End Function
    End Class

    Public Class ItemEditor
        Public Property Value As Object
    End Class
End Namespace
