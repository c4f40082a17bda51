' Copies access-card assignments from an external openCardData table, reached through the
' "openCardData" app setting, into the cardAccount records on the "dcard" connection. The
' constructor records which user will be stamped as admin on every write. SyncCardAccount streams
' each employee number and card serial, maps the employee number to a uid through
' PeopleLdapUtility, and then branches. If the uid already has a card account, only its card id is
' updated. Otherwise the person's details are loaded and a new account is inserted.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Text
Imports System.Web
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.PeopleLdap

Namespace Sync
Public Class FENREVOCardSync

    Private cnnStr As String
    ''' <summary>
    ''' The admin id is passed to every update and insert that this instance makes.
    ''' </summary>
    Private crdca_admin As Integer

    Public Sub New()
        cnnStr = ConfigurationManager.AppSettings("openCardData").ToString

        ' An empty login_uid in the session falls back to admin id 1. Otherwise the session value
        ' is converted to Integer.
        If HttpContext.Current.Session("login_uid").ToString = "" Then
            crdca_admin = 1
        Else
            crdca_admin = HttpContext.Current.Session("login_uid")
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the uid has no card account; callers treat 0 as "not found". When several
    ''' rows match, the crdca_id of the first row is returned.
    ''' </summary>
    Private Function CheckCardAccount(ByVal uid As Integer) As Integer
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("dcard")
        db.CommandText = "SELECT crdca_id  from cardAccount where crdca_uid = @crdca_uid"
        db.CommandType = CommandType.Text
        db.ParametersAdd("@crdca_uid", uid)
        Dim dt As DataTable
        dt = db.GetDataTable("")

        If dt.Rows.Count = 0 Then
            Return 0
        Else
            Return Integer.Parse(dt.Rows(0)("crdca_id").ToString)
        End If
    End Function

    Private Function GetPeopleData(ByVal uid As Integer) As DataRow
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("dcard")
        db.CommandText = "[WELVALIA.humanly.FENREVOCardDataSync_2]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__crdca_uid", uid)
        Dim dt As DataTable
        dt = db.GetDataTable("")
        ' Only the first row is used. An empty result raises an exception from the row index, so
        ' the procedure must return a row for every uid passed in.
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' The admin parameter shadows the field of the same name. Callers pass the field in.
    ''' </summary>
    Private Sub DoUpdateCardAccount(ByVal crdca_id As Integer, ByVal crdca_cardid As String, ByVal crdca_admin As Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("dcard")
        db.CommandText = "[WELVALIA.humanly.FENREVOCardDataSync_3]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__crdca_id", crdca_id)
        db.ParametersAdd("@__crdca_cardid", crdca_cardid)
        db.ParametersAdd("@__crdca_admin", crdca_admin)
        db.ExecuteNonQuery()
    End Sub

    Private Sub DoInsertCardAccount(ByVal crdca_idno As String, ByVal crdca_uid As Integer,
                                    ByVal crdca_cardid As String, ByVal crdca_name As String,
                                    ByVal crdca_depname As String, ByVal crdca_title As String,
                                    ByVal crdca_postid As Integer, ByVal crdca_phone As String,
                                    ByVal crdca_sdate As DateTime, ByVal crdca_edate As DateTime,
                                    ByVal crdca_cdate As DateTime, ByVal crdca_admin As Integer)
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("dcard")
        db.CommandText = "[WELVALIA.humanly.FENREVOCardDataSync_1]"
        db.CommandType = CommandType.StoredProcedure
        db.ParametersAdd("@__crdca_idno", crdca_idno)
        db.ParametersAdd("@__crdca_uid", crdca_uid)
        db.ParametersAdd("@__crdca_cardid", crdca_cardid)
        db.ParametersAdd("@__crdca_name", crdca_name)
        db.ParametersAdd("@__crdca_depname", crdca_depname)
        db.ParametersAdd("@__crdca_title", crdca_title)
        db.ParametersAdd("@__crdca_postid", crdca_postid)
        db.ParametersAdd("@__crdca_phone", crdca_phone)
        db.ParametersAdd("@__crdca_sdate", crdca_sdate)
        db.ParametersAdd("@__crdca_edate", crdca_edate)
        db.ParametersAdd("@__crdca_cdate", crdca_cdate)
        db.ParametersAdd("@__crdca_admin", crdca_admin)
        db.ExecuteNonQuery()
    End Sub

    Private Function GetCardDataCount() As Integer
        Dim sql As String = "SELECT count(employeesNo) as total FROM openCardData"

        Using cnn As New SqlConnection(cnnStr)
            cnn.Open()
            Dim cmd As New SqlCommand(sql, cnn)
            cmd.CommandType = CommandType.Text

            ' COUNT always yields one scalar, which is parsed from its string form.
            Return Integer.Parse(cmd.ExecuteScalar.ToString)
        End Using
    End Function

    Public Sub SyncCardAccount()
        Dim sql As String = "SELECT employeesNo, cardSerialHex FROM openCardData"

        Dim em As String
        Dim crdca_cardid As String

        Using cnn As New SqlConnection(cnnStr)
            Dim cmd As New SqlCommand(sql, cnn)
            cnn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            Dim uid As Integer
            Dim crdca_id As Integer

            Dim dr As DataRow
            Dim crdca_idno As String
            Dim crdca_uid As Integer
            Dim crdca_name As String
            Dim crdca_depname As String
            Dim crdca_postid As Integer
            Dim crdca_phone As String
            Dim crdca_sdate As DateTime
            Dim crdca_edate As DateTime
            Dim crdca_cdate As DateTime


            Dim crdca_arrdate As DateTime
            Dim crdca_depname_brief As String
            ' Rows are read forward-only while the reader keeps the connection open. Each database
            ' helper gets its own GenericDb instance, so those calls don't use this connection.
            While reader.Read()
                ' Rows with a null employee number are skipped before any lookup.
                If Convert.IsDBNull(reader("employeesNo")) Then Continue While
                em = reader("employeesNo")
                crdca_cardid = reader("cardSerialHex")

                ' A uid of 0 means the employee number has no person mapped to it, so no card
                ' account is touched.
                If PeopleLdapUtility.GetUidFromWorkid(em) = 0 Then Continue While

                uid = PeopleLdapUtility.GetUidFromWorkid(em)

                If Not (CheckCardAccount(uid) = 0) Then
                    crdca_id = CheckCardAccount(uid)
                    DoUpdateCardAccount(crdca_id, crdca_cardid, crdca_admin)
                Else
                    dr = GetPeopleData(uid)
                    crdca_idno = dr("id")
                    crdca_uid = dr("uid")
                    crdca_name = dr("name")
                    crdca_depname = dr("depname")
                    ' ToString turns a DBNull into an empty string, so this field tolerates nulls.
                    ' The other fields are assigned directly from the row.
                    crdca_depname_brief = dr("eiprc_name").ToString
                    crdca_postid = dr("postid")
                    crdca_phone = dr("tel")
                    crdca_arrdate = CDate(dr("arrdate"))
                    crdca_cdate = Now()

                    ' The card becomes valid from the arrival date. Its end date is the same month
                    ' and day 100 years later, so a 2010 arrival gives a 2110 end.
                    crdca_sdate = CDate(crdca_arrdate)
                    crdca_edate = crdca_arrdate.AddYears(100)

                    ' The short department name goes into the title parameter.
                    DoInsertCardAccount(crdca_idno, crdca_uid, crdca_cardid, crdca_name, crdca_depname, crdca_depname_brief, crdca_postid, crdca_phone, crdca_sdate, crdca_edate, crdca_cdate,
                        crdca_admin)

                End If
            End While
            reader.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Drops the first comma-separated element and rejoins the rest with commas. For example,
    ''' "a,b,c" becomes "b,c". Input with no comma gives an empty string because the loop body never
    ''' runs.
    ''' </summary>
    Private Function DnStrProcess(ByVal dn_str As String) As String
        Dim DnArray() As String = dn_str.Split(","c)

        Dim sb As New StringBuilder()
        For i = 1 To DnArray.Length - 1
            sb.Append(DnArray(i))
            If i <> DnArray.Length - 1 Then
                sb.Append(",")
            End If
        Next
        Return sb.ToString
    End Function
End Class
End Namespace
