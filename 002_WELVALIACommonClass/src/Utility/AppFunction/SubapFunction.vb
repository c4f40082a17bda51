Imports System.Data
Imports WELVALIA.CommonClass.Db

Namespace Utility.AppFunction
    ''' <summary>
    ''' Reads one sub-application row in the constructor. Link and Name give String.Empty when no
    ''' row matched.
    ''' </summary>
    Public Class SubapFunction

        Private SubapIdValue As Integer
        ''' <summary>
        ''' Stays Nothing when the lookup returned no rows, and both properties test it before
        ''' reading any column.
        ''' </summary>
        Private RowValue As DataRow

        ''' <summary>
        ''' The database is queried only once, here, so Link and Name show the row as it was when
        ''' the object was built and never refresh.
        ''' </summary>
        Public Sub New(ByVal subapId As Integer)
            Me.SubapIdValue = subapId
            Me.Initialize()
        End Sub

        Private Sub Initialize()
            Dim dt As DataTable = Me.GetRow(Me.SubapIdValue)
            If dt.Rows.Count > 0 Then
                ' Only the first row is kept if the procedure returns more.
                Me.RowValue = dt.Rows(0)
            End If
        End Sub

        Private Function GetRow(ByVal subapId As Integer) As DataTable
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("WELVALIA")
            db.CommandText = "[WELVALIA.CommonClass.Utility.AppFunction.SubapFunction_1]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__subapId", subapId)
            Return db.GetDataTable("")
        End Function

#Region "Properties Methods"

        Public ReadOnly Property Link() As String
            Get
                If Me.RowValue IsNot Nothing Then
                    ' Item returns an Object, which is converted to String on return.
                    Return Me.RowValue.Item("subap_link")
                End If
                Return String.Empty
            End Get
        End Property


        Public ReadOnly Property Name() As String
            Get
                If Me.RowValue IsNot Nothing Then
                    ' Reads the subap_name column of the same cached row that Link uses.
                    Return Me.RowValue.Item("subap_name")
                End If
                Return String.Empty
            End Get
        End Property

#End Region

    End Class
End Namespace
