' Loads four code-to-id lookup tables into public Hashtables when an instance is constructed, each
' keyed by a code column with its id as the string value. Three of them read the "WELVALIA"
' connection and the fourth reads the "humanly" connection. Each loader clears its table first, so
' calling a loader again reloads the table rather than appending to it.
Imports System.Data
Imports WELVALIA.CommonClass.Db

Namespace Sync
Public Class SyncPersonBase

    Public RoleClass As New Hashtable
    Public CrkCode As New Hashtable
    Public PostCode As New Hashtable
    Public ClassSet As New Hashtable
    ''' <summary>
    ''' The tables load in a fixed order. A database error, or a code that repeats within one query,
    ''' throws out of the constructor, because Hashtable.Add rejects a key it already holds.
    ''' </summary>
    Public Sub New()
        Me.EstablishRoleClass()
        Me.EstablishCrkCode()
        Me.EstablishPostCode()
        ' The constructor calls an override of EstablishClassSet before the derived class's field
        ' initializers and constructor body have run.
        Me.EstablishClassSet()
    End Sub

    Private Sub EstablishRoleClass()
        RoleClass.Clear()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "Select * From role_class Where eiprc_issysrole = 0"
        db.CommandType = CommandType.Text
        Dim dt As DataTable = db.GetDataTable("")

        For Each dr As DataRow In dt.Rows
            RoleClass.Add(dr("eiprc_code").ToString, dr("eiprc_id").ToString)
        Next
    End Sub

    Private Sub EstablishCrkCode()
        CrkCode.Clear()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "Select * From crkcode Where 1=1"
        db.CommandType = CommandType.Text
        Dim dt As DataTable = db.GetDataTable("")

        For Each dr As DataRow In dt.Rows
            CrkCode.Add(dr("eipcc_code").ToString, dr("eipcc_id").ToString)
        Next
    End Sub

    Private Sub EstablishPostCode()
        PostCode.Clear()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("WELVALIA")
        db.CommandText = "Select * From postcode Where 1=1"
        db.CommandType = CommandType.Text
        Dim dt As DataTable = db.GetDataTable("")

        For Each dr As DataRow In dt.Rows
            PostCode.Add(dr("eippc_code").ToString, dr("eippc_id").ToString)
        Next
    End Sub

    ''' <summary>
    ''' Overridable, unlike the other loaders. It reads the "humanly" connection, not "WELVALIA", and
    ''' keeps only rows with humcs_status = 1.
    ''' </summary>
    Protected Overridable Sub EstablishClassSet()
        ClassSet.Clear()
        Dim db As GenericDb = GenericDb.GetDbInstance()
        db.NewCommand("humanly")
        db.CommandText = "Select * From hum_classSet Where humcs_status =1"
        db.CommandType = CommandType.Text
        Dim dt As DataTable = db.GetDataTable("")

        For Each dr As DataRow In dt.Rows
            ClassSet.Add(dr("humcs_code").ToString, dr("humcs_id").ToString)
        Next
    End Sub


End Class
End Namespace
