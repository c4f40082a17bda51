' Department-scoped importer on top of ImportMode1. Each check procedure also receives a user id
' from SetUid, and every check throws until SetUid has been called. The _CampusSecurities methods
' call separate procedures for the layout-2 grid. In code mode, the permission checks rewrite
' their result so that shift ids appear as codes after a "no scheduling permission for this shift"
' prefix.
Namespace ClasssetArrange

    Public Class ImportModeDept
        Inherits ImportMode1

        ''' <summary>
        ''' -1 marks the user id as unset; the check methods test for it before querying.
        ''' </summary>
        Private m_Uid As Integer = -1

        Public Shared Function GetInstance(ByVal year As Integer, ByVal month As Integer) As ImportBase
            Return New ImportModeDept(year, month)
        End Function

        Public Sub New(ByVal year As Integer, ByVal month As Integer)
            MyBase.New(year, month)
        End Sub

        Public Sub SetUid(ByVal uid As Integer)
            Me.m_Uid = uid
        End Sub

        Public Overrides Function CheckUser() As DataTable
            If m_Uid = -1 Then Throw New Exception("need set uid")
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportModeDept_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__uid", m_Uid)
            gdb.ParametersAddNtext("@__xml", Me.WorkidXmlParameter.InnerXml)
            Return gdb.GetDataTable("")
        End Function

        Public Overridable Function CheckUser_CampusSecurities() As DataTable
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("ImportModeDept check user(ImportModeDept_3)")
            If m_Uid = -1 Then Throw New Exception("need set uid")
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportModeDept_3]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__uid", m_Uid)
            gdb.ParametersAddNtext("@__xml", Me.WorkidXmlParameter.InnerXml)
            Return gdb.GetDataTable("")
        End Function

        ''' <summary>
        ''' Sends the per-day XML to check the user's shift permissions. The result's column 0 is
        ''' used as a workid, column 3 as a position, and columns 1 and 4 as shift ids.
        ''' </summary>
        Public Overridable Function CheckUserPower() As DataTable
            If m_Uid = -1 Then Throw New Exception("need set uid")
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportModeDept_2]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__uid", m_Uid)
            gdb.ParametersAddNtext("@__xml", Me.p_XmlParameter.InnerXml)
            Dim t As DataTable = gdb.GetDataTable("")
            If ClasssetIsByCode Then
                ' Clone copies only the schema. Changing a column's DataType is allowed here
                ' because the clone has no rows yet.
                Dim t2 As DataTable = t.Clone()
                t2.Columns(1).DataType = GetType(String)
                t2.Columns(4).DataType = GetType(String)
                For Each rowRaw As DataRow In t.Rows
                    Dim row As DataRow = t2.NewRow()
                    Dim code1 As String = ClassetId2Code(rowRaw(1))
                    Dim code2 As String = ClassetId2Code(rowRaw(4))
                    ' In VB, a string equals Nothing when it is Nothing or empty. When an id has
                    ' no code (for example 999999), the text typed in the file is looked up via
                    ' Me(workid, position), and "(nonexistent shift code)" is added after it.
                    If code1 = Nothing Then
                        code1 = Me(rowRaw(0), rowRaw(3)) & "(不存在的班別代碼)"
                    End If
                    If code2 = Nothing Then
                        code2 = Me(rowRaw(0), rowRaw(3)) & "(不存在的班別代碼)"
                    End If
                    row(0) = rowRaw(0)
                    row(1) = "無此班別排班權限：" & code1
                    row(2) = rowRaw(2)
                    row(3) = rowRaw(3)
                    row(4) = "無此班別排班權限：" & code2
                    t2.Rows.Add(row)
                Next
                Return t2
            Else
                Return t
            End If
        End Function

        ''' <summary>
        ''' Same rewrite as CheckUserPower, but the fallback goes through ImportClassset, which
        ''' layout 2 never fills. An unmatched id therefore shows "not in upload file" followed by
        ''' the marker.
        ''' </summary>
        Public Overridable Function CheckUserPower_CampusSecurities() As DataTable
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("ImportModeDept check user(ImportModeDept_4)")
            If m_Uid = -1 Then Throw New Exception("need set uid")
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportModeDept_4]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAdd("@__uid", m_Uid)
            gdb.ParametersAddNtext("@__xml", Me.p_XmlParameter.InnerXml)
            Dim t As DataTable = gdb.GetDataTable("")
            If ClasssetIsByCode Then
                Dim t2 As DataTable = t.Clone()
                t2.Columns(1).DataType = GetType(String)
                t2.Columns(4).DataType = GetType(String)
                For Each rowRaw As DataRow In t.Rows
                    Dim row As DataRow = t2.NewRow()
                    Dim code1 As String = ClassetId2Code(rowRaw(1))
                    Dim code2 As String = ClassetId2Code(rowRaw(4))
                    If code1 = Nothing Then
                        code1 = Me(rowRaw(0), rowRaw(3)) & "(不存在的班別代碼)"
                    End If
                    If code2 = Nothing Then
                        code2 = Me(rowRaw(0), rowRaw(3)) & "(不存在的班別代碼)"
                    End If
                    row(0) = rowRaw(0)
                    row(1) = "無此班別排班權限：" & code1
                    row(2) = rowRaw(2)
                    row(3) = rowRaw(3)
                    row(4) = "無此班別排班權限：" & code2
                    t2.Rows.Add(row)
                Next
                Return t2
            Else
                Return t
            End If
        End Function

        ''' <summary>
        ''' Not an override of Import. It calls the layout-2 procedure with the same card-number
        ''' setting and returns True only when the scalar result is greater than zero.
        ''' </summary>
        Public Overridable Function Import_CampusSecurities() As Boolean
            WELVALIA.CommonClass.Utility.EZFn.DeBugWrite("Import record(ImportMode1_3)")
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportMode1_3]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAddNtext("@__xml", Me.p_XmlParameter.InnerXml)
            gdb.ParametersAdd("@__cardNumFrom", Me.CardNumFrom)
            If gdb.ExecuteScalar > 0 Then : Return True : Else : Return False : End If
        End Function

    End Class

End Namespace
