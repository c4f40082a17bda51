' Loads one person's payment extras by uid from the Payment database when the object is
' constructed. It exposes the row's columns, such as the idno, the health and retirement values
' and the insurance flags, as typed read-only properties. The row is fetched once and kept, so the
' values do not change for the object's lifetime, and a new instance is needed to see later
' database changes.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data
Imports WELVALIA.CommonClass.Db

Namespace Payment

Public Class ClassExtraInfo

    Private RowValue As DataRow
    ''' <summary>
    ''' Throws when no row matches uid, so every instance that gets created holds a row. When
    ''' several rows match, only the first is kept.
    ''' </summary>
    Public Sub New(ByVal uid As Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("Payment")
        db.CommandText = "[WELVALIA.CommonClass.Payment.ClassExtraInfo_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__uid", uid)
        Dim dt As DataTable = db.GetDataTable("")
        If dt.Rows.Count = 0 Then
            Throw New Exception("無法找到人員資料uid: " & uid)
        End If
        RowValue = dt.Rows(0)
    End Sub


    Public ReadOnly Property Idno() As String
        Get
            ' Each property converts the stored column value to its declared type on every read,
            ' using Visual Basic implicit conversion.
            Return RowValue("pyei_idno")
        End Get
    End Property

    '健保補助比例 SELECT pyei_healthPercent
    Public ReadOnly Property HealthPercent() As Double
        Get
            Return RowValue("pyei_healthPercent")
        End Get
    End Property

    '健保補助金額 SELECT pyei_healthAmount
    Public ReadOnly Property HealthAmount() As Integer
        Get
            Return RowValue("pyei_healthAmount")
        End Get
    End Property

    '退休比例 SELECT pyei_retirePercent
    Public ReadOnly Property RetirePercent() As Integer
        Get
            Return RowValue("pyei_retirePercent")
        End Get
    End Property

    '是否有退休 SELECT pyei_haveRetire
    Public ReadOnly Property HaveRetire() As Integer
        Get
            Return RowValue("pyei_haveRetire")
        End Get
    End Property

    '是否有生育基金 SELECT pyei_haveCarrer
    Public ReadOnly Property HaveCarrer() As Integer
        Get
            Return RowValue("pyei_haveCarrer")
        End Get
    End Property
    '是否有就保 SELECT pyei_haveLabour
    Public ReadOnly Property HaveLabour() As Integer
        Get
            Return RowValue("pyei_haveLabour")
        End Get
    End Property

    '是否有職災 SELECT pyei_haveOccup
    Public ReadOnly Property HaveOccup() As Integer
        Get
            Return RowValue("pyei_haveOccup")
        End Get
    End Property

    '是否有有高齡 SELECT pyei_haveAddInsure
    Public ReadOnly Property HaveAddInsure() As Integer
        Get
            Return RowValue("pyei_haveAddInsure")
        End Get
    End Property
End Class

End Namespace
