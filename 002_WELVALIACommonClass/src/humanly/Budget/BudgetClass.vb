' Looks up the budget amount and the amount used for a given did from the humanly database.
' BudgetUsedItemClass loads the item row for that did when it is constructed. BudgetClass and
' BudgetUsedClass each build one and use its type and source ids whenever the caller passed 0 for
' them. Budget and BudgetUsed run their procedures on every read, with no caching.
Imports System.Data

Imports WELVALIA.CommonClass.Db

Namespace humanly.Budget
    Public Class BudgetClass
        Private DidValue As Integer = 0
        Private TypeIdValue As Integer = 0
        Private FromIdValue As Integer = 0
        Private BudgetUsedItemObj As BudgetUsedItemClass
        ''' <summary>
        ''' The item query runs here, even when both typeId and fromId are supplied and the item's
        ''' ids are never used.
        ''' </summary>
        Public Sub New(ByVal did As Integer, Optional ByVal typeId As Integer = 0, Optional ByVal fromId As Integer = 0)
            DidValue = did
            TypeIdValue = typeId
            FromIdValue = fromId
            BudgetUsedItemObj = New BudgetUsedItemClass(did)
        End Sub
        Public ReadOnly Property Budget() As Double
            Get
                Return GetBudget()
            End Get
        End Property
        Public ReadOnly Property BudgetUsedItem() As BudgetUsedItemClass
            Get
                Return BudgetUsedItemObj
            End Get
        End Property


        ''' <summary>
        ''' Treats 0 as "not given". For example, New BudgetClass(5, 0, 3) sends the item's type and
        ''' from id 3. With no item row, the fallback is also 0.
        ''' </summary>
        Private ReadOnly Property TypeId() As Integer
            Get
                If TypeIdValue = 0 Then
                    Return BudgetUsedItemObj.TypeId
                Else
                    Return TypeIdValue
                End If
            End Get
        End Property
        Private ReadOnly Property FromId() As Integer
            Get
                If FromIdValue = 0 Then
                    Return BudgetUsedItemObj.FromId
                Else
                    Return FromIdValue
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns humbg_amount from the first row, or 0 when there are no rows. The Object is
        ''' converted implicitly to Double, so a DBNull amount would throw.
        ''' </summary>
        Private Function GetBudget() As Double

            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.Budget.BudgetClass_1]"
            db.ParametersAdd("@__did", DidValue)
            db.ParametersAdd("@__typeId", TypeId)
            db.ParametersAdd("@__fromId", FromId)
            Dim dt As DataTable = db.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("humbg_amount")
            End If
            Return 0

        End Function
    End Class
    Public Class BudgetUsedClass
        Private DidValue As Integer = 0
        Private TypeIdValue As Integer = 0
        Private FromIdValue As Integer = 0
        Private BudgetUsedItemObj As BudgetUsedItemClass
        Private IsApplicantOnlyValue As Boolean = False
        Public Sub New(ByVal did As Integer, Optional ByVal typeId As Integer = 0, Optional ByVal fromId As Integer = 0)
            DidValue = did
            TypeIdValue = typeId
            FromIdValue = fromId
            BudgetUsedItemObj = New BudgetUsedItemClass(did)
        End Sub
        Public ReadOnly Property BudgetUsedItem() As BudgetUsedItemClass
            Get
                Return BudgetUsedItemObj
            End Get
        End Property
        ''' <summary>
        ''' Write-only and False by default. Set it before reading BudgetUsed, because that read is
        ''' what sends it to the procedure.
        ''' </summary>
        Public WriteOnly Property IsApplicantOnly() As Boolean
            Set(ByVal value As Boolean)
                IsApplicantOnlyValue = value
            End Set
        End Property

        Public ReadOnly Property BudgetUsed() As Double
            Get
                Return GetBudgetUsed()
            End Get
        End Property


        ''' <summary>
        ''' Uses the same 0-means-fallback rule as BudgetClass.TypeId.
        ''' </summary>
        Private ReadOnly Property TypeId() As Integer
            Get
                If TypeIdValue = 0 Then
                    Return BudgetUsedItemObj.TypeId
                Else
                    Return TypeIdValue
                End If
            End Get
        End Property
        Private ReadOnly Property FromId() As Integer
            Get
                If FromIdValue = 0 Then
                    Return BudgetUsedItemObj.FromId
                Else
                    Return FromIdValue
                End If
            End Get
        End Property

        Private Function GetBudgetUsed() As Double

            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.Budget.BudgetUsedClass_1]"

            db.ParametersAdd("@__did", DidValue)
            db.ParametersAdd("@__typeId", TypeId)
            db.ParametersAdd("@__fromId", FromId)
            ' Sent as the lowercase text "true" or "false", not as a Boolean.
            db.ParametersAdd("@__isApplicantOnly", IsApplicantOnlyValue.ToString.ToLower)
            Dim dt As DataTable = db.GetDataTable("")
            ' Reads the first row without checking the count, so an empty result throws rather
            ' than returning 0.
            Return dt.Rows(0)("yearBudgetUsed")

        End Function
    End Class

    Public Class BudgetUsedItemClass
        Private ItemRowValue As DataRow
        ''' <summary>
        ''' Protected, so derived classes can swap the row that all the properties read.
        ''' </summary>
        Protected Property ItemRow() As DataRow
            Get
                Return ItemRowValue
            End Get
            Set(ByVal value As DataRow)
                ItemRowValue = value
            End Set
        End Property
        Public Sub New(ByVal did As Integer)
            ItemRow = GetItemRow(did)
        End Sub

        ''' <summary>
        ''' Keeps only the first row when the procedure returns several, and Nothing when it returns
        ''' none.
        ''' </summary>
        Private Function GetItemRow(ByVal did As Integer) As DataRow
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("humanly")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.humanly.Budget.BudgetUsedItemClass_1]"
            db.ParametersAdd("@__did", did)

            Dim dt As DataTable = db.GetDataTable("")
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Every property returns 0 or "" when no row was found, so a missing item reads the same
        ''' as zero values.
        ''' </summary>
        Public ReadOnly Property Id() As Integer
            Get
                If ItemRow Is Nothing Then Return 0
                Return ItemRow("humbu_id")

            End Get
        End Property
        Public ReadOnly Property TypeId() As Integer
            Get
                If ItemRow Is Nothing Then Return 0
                Return ItemRow("humbu_type")

            End Get
        End Property
        ''' <summary>
        ''' TypeName and FromName come from columns of the item row other than its own humbu_
        ''' fields.
        ''' </summary>
        Public ReadOnly Property TypeName() As String
            Get
                If ItemRow Is Nothing Then Return ""
                Return ItemRow("humbt_name")
            End Get
        End Property
        Public ReadOnly Property FromName() As String
            Get
                If ItemRow Is Nothing Then Return ""
                Return ItemRow("humbf_name")
            End Get
        End Property
        Public ReadOnly Property FromId() As Integer
            Get
                If ItemRow Is Nothing Then Return 0
                Return ItemRow("humbu_from")
            End Get
        End Property
        Public ReadOnly Property RealAmount() As Integer
            Get
                If ItemRow Is Nothing Then Return 0
                Return ItemRow("humbu_realAmount")
            End Get
        End Property
    End Class
End Namespace
