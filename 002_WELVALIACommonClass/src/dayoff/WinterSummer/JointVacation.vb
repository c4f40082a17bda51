' Holds the joint dates for a vacation, loaded by one of two stored procedures: by master id
' through FromMaster or by vaid through FromVaid. The shared Get functions return the raw table
' directly. m_Dt stays Nothing until a From method runs, so Count and the indexer need that call
' first.
Imports WELVALIA.CommonClass.Db

Namespace dayoff.WinterSummer
Public Class JointVacation
  Sub New()

  End Sub

  Private m_Dt As DataTable

  Public Shared Function GetJointVacation(ByVal master As Integer) As DataTable
    Dim db As GenericDb = GenericDb.GetDbInstance
    db.NewCommand("humanly")
    db.CommandType = CommandType.StoredProcedure
    db.CommandText = "[WELVALIA.humanly.hum_vacation.SummerVacation_4]"
    db.ParametersAdd("@__id", master)
    Return db.GetDataTable
  End Function

  Public Shared Function GetJointVacationFromVaid(ByVal vaid As Integer) As DataTable
    Dim db As GenericDb = GenericDb.GetDbInstance
    db.NewCommand("humanly")
    db.CommandType = CommandType.StoredProcedure
    db.CommandText = "[WELVALIA.CommonClass.dayoff.WinterSummer.JointVacation_1]"
    db.ParametersAdd("@__vaid", vaid)
    Return db.GetDataTable
  End Function

  Public Sub FromMaster(ByVal master As Integer)
    m_Dt = GetJointVacation(master)
  End Sub

  Public Sub FromVaid(ByVal vaid As Integer)
    m_Dt = GetJointVacationFromVaid(vaid)
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return m_Dt.Rows.Count
    End Get
  End Property

  Default Public ReadOnly Property Items(ByVal index As Integer) As Date
    Get
      ' Reads humjv_jointDate from the given row; index runs from 0 to Count - 1.
      Return m_Dt.Rows(index)("humjv_jointDate")
    End Get
  End Property
End Class
End Namespace
