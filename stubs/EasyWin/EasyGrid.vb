'平台的替身：Easy.Win.Input.EasyGrid，平台的表格控件，这里是一个 DataGridView，数据行从 0 数起。
Namespace Input
    Public Class EasyGrid
        Inherits DataGridView

        Public ReadOnly Property Cols As EasyGridCols
            Get
                Return New EasyGridCols(Me)
            End Get
        End Property

        ''单元格的值：Row 为 Nothing 时取当前行；Col 为列名或列序号
        Default Public Shadows ReadOnly Property Item(ByVal Row As Object, ByVal Col As Object) As Object
            Get
                Dim tmpRow As DataGridViewRow = If(Row Is Nothing, CurrentRow, Rows(CInt(Row)))
                If TypeOf Col Is String Then Col = Cols.IndexOf(Col, False)
                Return tmpRow.Cells(CInt(Col)).Value
            End Get
        End Property
    End Class

    Public Class EasyGridCols
        Private tmpGrid As EasyGrid

        Public Sub New(ByVal Grid As EasyGrid)
            tmpGrid = Grid
        End Sub

        ''列名所在的列序号，没有时为 -1
        Public Function IndexOf(ByVal Name As String, ByVal CaseSensitive As Boolean) As Integer
            For Each tmpCol As DataGridViewColumn In tmpGrid.Columns
                If String.Compare(tmpCol.Name, Name, Not CaseSensitive) = 0 Then Return tmpCol.Index
            Next
            Return -1
        End Function
    End Class
End Namespace
