' Describes spot-check statuses read from the humanly database, each holding an id, a display name
' and a check-state flag. The shared CheckStatusHash property loads every status row through a
' stored procedure on its first call. It caches them in a Hashtable keyed by the CheckStatus enum
' and serves later lookups from that cache. Status, IsNotYet and IsNormal derive their answers
' from the id and check-state held in each instance.
Imports Microsoft.VisualBasic
Imports System.Collections
Imports WELVALIA.CommonClass.DB
Imports System.Data


Namespace humanly
    Public Class SpotCheckStatus
        ''' <summary>
        ''' 点检状态
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum CheckStatus
            NotYet = 0
            CheckNormal = 1
            CheckAbNormal = 2
        End Enum

        ''' <summary>
        ''' Nothing until the first CheckStatusHash call fills it, and shared by all instances.
        ''' </summary>
        Shared htCheckStatus As Hashtable

        ReadOnly Property Status As CheckStatus
            Get
                ' An id outside the enum still converts, so 5 yields CheckStatus 5.
                Return CType(m_Id, CheckStatus)
            End Get
        End Property

        Shared ReadOnly Property CheckStatusHash(index As CheckStatus) As SpotCheckStatus
            Get
                If htCheckStatus Is Nothing Then
                    Dim ht As New Hashtable

                    Dim db As GenericDb = GenericDb.GetDbInstance()
                    db.NewCommand("humanly")
                    db.CommandText = "[WELVALIA.CommonControl.data_transfer.hum_spotcheck.CheckStatus_1]"
                    db.CommandType = CommandType.StoredProcedure
                    Dim dt As DataTable = db.GetDataTable("")
                    For Each row As DataRow In dt.Rows
                        ' The table is assigned only after loading, so if a duplicate humss_id makes
                        ' Add throw, nothing is kept and a later call loads it again.
                        ht.Add(CType(row("humss_id"), CheckStatus), New SpotCheckStatus(CType(row("humss_id"), Integer), CType(row("humss_name"), String), CType(row("humss_checkstate"), Integer)))
                    Next
                    htCheckStatus = ht
                End If

                ' A key with no loaded row gives Nothing from the Hashtable, so callers receive
                ' Nothing rather than an error.
                Return CType(htCheckStatus(index), SpotCheckStatus)
            End Get
        End Property

        ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property

        ReadOnly Property IsNormal As Boolean
            Get
                ' Depends only on the checkstate column, not on the id: checkstate 0 gives True,
                ' and any other value, such as 1, gives False.
                If Me.m_CheckState = 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ReadOnly Property IsNotYet As Boolean
            Get
                If Me.Status = CheckStatus.NotYet Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Private m_Id As Integer

        Private m_Name As String

        Private m_CheckState As Integer


        Public Sub New(id As Integer, name As String, checkState As Integer)
            m_Id = id
            m_Name = name
            m_CheckState = checkState
        End Sub
    End Class


End Namespace
