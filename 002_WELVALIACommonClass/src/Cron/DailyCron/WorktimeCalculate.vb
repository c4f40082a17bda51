' Recomputes service length for every staff member returned by a stored procedure and saves all
' results in one database call. Calculate builds an instance and runs ActionTemplate, which must
' go GetData, CalculateAction, CommitResult. GetData fills m_Dt. CalculateAction walks m_Dt and
' appends one uid/worktime element per employee to m_Xml. CommitResult passes that XML as a single
' ntext parameter to another procedure. The reference date is fixed when the instance is created.
Imports System.Data.SqlClient

Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility


Imports WELVALIA.CommonClass.Cron.DailyCron

Namespace Cron.DailyCron
''' <summary>
''' 計算人員年資
''' </summary>
''' <remarks></remarks>
Public Class WorktimeCalculate
    ''' <summary>
    ''' Returns True whenever ActionTemplate finishes without throwing: errors in GetData propagate,
    ''' while a failed save in CommitResult is caught and written instead.
    ''' </summary>
    Public Shared Function Calculate() As Boolean
        Dim wc As New WorktimeCalculate
        wc.ActionTemplate()
        Return True
    End Function
    ''' <summary>
    ''' Date part only, so every row is measured against midnight at the start of the day the job
    ''' runs.
    ''' </summary>
    Private m_Now As DateTime = DateTime.Today '今天日期
    Private m_Dt As DataTable '所有未離職人員
    ''' <summary>
    ''' One reader object is reused for all rows: SetRow points it at the current row, and its
    ''' properties read that row on each access.
    ''' </summary>
    Private m_PeopleUtility As New PeopleUtility '用來simaulate一筆未離職人員
    ''' <summary>
    ''' Accumulates across the whole loop; each included employee adds one element with uid and
    ''' worktime attributes.
    ''' </summary>
    Private m_Xml As New XmlParameter("root")
    Private Sub ActionTemplate()
        GetData()
        CalculateAction()
        CommitResult()
    End Sub

    ''' <summary>
    ''' 從資料庫取所有未離職的人員資料，並存入m_dt
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetData()
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance()
        _GenericDb.NewCommand("WELVALIA")
        _GenericDb.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.WorktimeCalculate_1]"
        _GenericDb.CommandType = CommandType.StoredProcedure

        m_Dt = _GenericDb.GetDataTable("")

    End Sub
    ''' <summary>
    ''' 逐一計算每個員工到現在的年資
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CalculateAction()
        For Each row As DataRow In m_Dt.Rows
            m_PeopleUtility.SetRow(row)
            '若未到職則不需算年資
            If humanly.DateCalculate.CountMonths(m_PeopleUtility.Arrdate, m_Now) >= 0 Then
                m_Xml.AddParam()
                m_Xml.AddParamValue("uid", m_PeopleUtility.Uid, XmlParameterElementMode.Attribute)
                m_Xml.AddParamValue("worktime", humanly.DateCalculate.CountMonths(m_PeopleUtility.Arrdate, m_Now), XmlParameterElementMode.Attribute)
            End If
            ' Debug output is written for every row, including the ones skipped above.
            If Param.Current.IsDebug Then
                EZFn.Write(m_PeopleUtility.Uid & " => " & m_PeopleUtility.Arrdate & " ~ " & m_Now & " : " & humanly.DateCalculate.CountMonths(m_PeopleUtility.Arrdate, m_Now))
            End If
        Next


    End Sub

    ''' <summary>
    ''' 將結果xml存入資料庫
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CommitResult()
        Dim _GenericDb As GenericDb = GenericDb.GetDbInstance
        _GenericDb.NewCommand("WELVALIA")
        _GenericDb.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.WorktimeCalculate_2]"
        _GenericDb.CommandType = CommandType.StoredProcedure
        ' All qualifying employees are sent together in this one parameter.
        _GenericDb.ParametersAddNtext("@__xml", m_Xml.InnerXml)
        If Param.Current.IsDebug Then
            EZFn.Write(m_Xml.InnerXml)
        End If
        Try
            _GenericDb.ExecuteNonQuery()
        Catch ex As Exception
            ' The exception is written out and not rethrown, so the job carries on and Calculate
            ' still returns True.
            EZFn.Write(ex.ToString)

        End Try

    End Sub

    Private Sub DebugPrint(ByVal str As String)
        If Param.Current.IsDebug Then EZFn.Write(str)
    End Sub

    Private Class PeopleUtility
        Private m_Row As DataRow
        Public Sub SetRow(ByVal row As DataRow)
            Me.m_Row = row
        End Sub
        Public ReadOnly Property Arrdate As DateTime
            Get
                Return GenericDb.CastType(m_Row("arrdate"), CastType.CastDateTime)
            End Get
        End Property
        Public ReadOnly Property Uid As Integer
            Get
                ' CInt throws on a database null, so every returned row needs a uid.
                Return CInt(m_Row("uid"))
            End Get
        End Property
    End Class
End Class
End Namespace
