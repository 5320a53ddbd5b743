'平台的替身：Easy.Win.OA，OA 审批系统：唯一的审批事件中心（宿主程序由它引发事件）与单据转交的单位（表 t_OA_ReferToOrg）。
Namespace OA
    Public Class EasyOA
        Private Shared tmpEventHandler As New EventHandler
        ''数据库连接，由宿主程序传入
        Public Shared Cnn As EasyDBConnection

        Public ReadOnly Property EventHandler As EventHandler
            Get
                Return tmpEventHandler
            End Get
        End Property

        ''单据转交的单位及其接收集合："单位1<TAB>单位2<TAB><TAB>集合1<TAB>集合2"，没有时为空串
        Public Function GetExamineReferToOrg(ByVal QueryType As String, ByVal QueryID As String, ByVal BillID As Integer) As String
            Dim tmpDT As DataTable = Cnn.GetDataTable("Select FOrgName,FSetName from t_OA_ReferToOrg Where FQueryType=@p0 And FQueryID=@p1 And FBillID=@p2 Order By FID", QueryType, QueryID, BillID)
            If tmpDT.Rows.Count = 0 Then Return ""
            Dim tmpOrgs As New List(Of String), tmpSets As New List(Of String)
            For Each tmpDR As DataRow In tmpDT.Rows
                tmpOrgs.Add(tmpDR("FOrgName"))
                tmpSets.Add(tmpDR("FSetName"))
            Next
            Return Join(tmpOrgs.ToArray(), vbTab) & vbTab & vbTab & Join(tmpSets.ToArray(), vbTab)
        End Function
    End Class

    Public Class EventHandler
        Public Event AfterExaminePass(ByVal sender As Object, ByVal e As ExaminePassEventArgs)
        Public Event AfterExamineReturn(ByVal sender As Object, ByVal e As ExamineReturnEventArgs)
        Public Event AfterExamineSubmit(ByVal sender As Object, ByVal e As ExamineSubmitEventArgs)

        Public Sub RaiseAfterExaminePass(ByVal e As ExaminePassEventArgs)
            RaiseEvent AfterExaminePass(Me, e)
        End Sub

        Public Sub RaiseAfterExamineReturn(ByVal e As ExamineReturnEventArgs)
            RaiseEvent AfterExamineReturn(Me, e)
        End Sub

        Public Sub RaiseAfterExamineSubmit(ByVal e As ExamineSubmitEventArgs)
            RaiseEvent AfterExamineSubmit(Me, e)
        End Sub

        ''FromID、ToID 形如 "U<用户ID>"；DataForm 为单据窗口
        Public Class ExamineEventArgs
            Inherits System.EventArgs
            Public QueryType As String
            Public QueryID As String
            Public FromID As String
            Public ToID As String
            Public ToExamineStep As String
            Public DataForm As Object
        End Class

        Public Class ExaminePassEventArgs
            Inherits ExamineEventArgs
        End Class

        Public Class ExamineReturnEventArgs
            Inherits ExamineEventArgs
        End Class

        Public Class ExamineSubmitEventArgs
            Inherits ExamineEventArgs
        End Class
    End Class
End Namespace
