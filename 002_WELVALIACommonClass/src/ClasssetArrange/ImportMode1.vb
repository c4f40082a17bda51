' Concrete importer that identifies people by a "workid" column. CheckUser sends the per-record
' workid XML and Import sends the per-day shift XML, so both need Load to have run. Import also
' passes a card-number setting to its procedure.
Namespace ClasssetArrange

    Public Class ImportMode1
        Inherits ImportBase

        ''' <summary>
        ''' Returns the base type, so callers reach this importer through ImportBase's members.
        ''' </summary>
        Public Shared Function GetInstance(ByVal year As Integer, ByVal month As Integer) As ImportBase
            Return New ImportMode1(year, month)
        End Function

        Public Sub New(ByVal year As Integer, ByVal month As Integer)
            MyBase.New(year, month)
        End Sub

        ''' <summary>
        ''' Unlike the other procedures, this one runs on the WELVALIA connection rather than humanly.
        ''' </summary>
        Public Overrides Function CheckUser() As DataTable
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("WELVALIA")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportMode1_1]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAddNtext("@__xml", Me.WorkidXmlParameter.InnerXml)
            Return gdb.GetDataTable("")
        End Function

        ''' <summary>
        ''' Returns True only when the procedure's scalar result is greater than zero.
        ''' </summary>
        Public Overrides Function Import() As Boolean
            Dim gdb As Db.GenericDb = Db.GenericDb.GetDbInstance()
            gdb.NewCommand("humanly")
            gdb.CommandText = "[WELVALIA.CommonClass.ClasssetArrange.ImportMode1_2]"
            gdb.CommandType = CommandType.StoredProcedure
            gdb.ParametersAddNtext("@__xml", Me.p_XmlParameter.InnerXml)
            gdb.ParametersAdd("@__cardNumFrom", Me.CardNumFrom)

            If gdb.ExecuteScalar > 0 Then : Return True : Else : Return False : End If
        End Function

        ''' <summary>
        ''' The setting value is passed through unchanged, with no default applied.
        ''' </summary>
        Protected ReadOnly Property CardNumFrom() As String
            Get
                Return Param.Current.Application("ClasssetArrange.CardNumFrom")
            End Get
        End Property


        Protected Overrides ReadOnly Property IdentityColumn() As String
            Get
                Return "workid"
            End Get
        End Property


    End Class

End Namespace
