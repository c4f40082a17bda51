' Collects the leave-limit rules that apply to one request. It fetches the limit ids linked to a
' department value and builds a VacationLimitObject for each one, which runs several further
' queries per rule. Only the rules whose Contains accepts the given vacation, post and role-class
' ids are kept, and Check then reports whether any rule was kept.
Imports WELVALIA.CommonClass.Db

Namespace VacationLimit
    ''' <summary>
    ''' 假單上限ByObject
    ''' </summary>
    ''' <remarks></remarks>
    Public Class VacationLimitAgent
        Private VacationLimitObjects As List(Of VacationLimitObject) = New List(Of VacationLimitObject)
        Public Sub New(ByVal dn As String, ByVal vaid As Integer, ByVal postid As Integer, ByVal roleclassid As Integer)
            Dim dt As DataTable = GetDatatableByDn(dn)
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    Dim vlo As New VacationLimitObject(Integer.Parse(dr.Item("humvl_id").ToString))
                    If vlo.Contains(vaid, postid, roleclassid) Then
                        VacationLimitObjects.Add(vlo)
                    End If
                Next
            End If
        End Sub

        Public ReadOnly Property VacationLimitObjectList() As List(Of VacationLimitObject)
            Get
                Return VacationLimitObjects
            End Get
        End Property

        ''' <summary>
        ''' 檢查是否可以請假 若為True則可以, 反之false 不行.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Check() As Boolean
            ' Returns True when at least one rule applies; an empty department result gives False.
            If VacationLimitObjects.Count = 0 Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The procedure's rows must carry a humvl_id column, which the constructor reads.
        ''' </summary>
        Private Function GetDatatableByDn(ByVal pdn As String) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.VacationLimit.VacationLimitAgent_1]"
            db.ParametersAdd("@__pdn", pdn)
            Return db.GetDataTable("")
        End Function
    End Class

End Namespace
