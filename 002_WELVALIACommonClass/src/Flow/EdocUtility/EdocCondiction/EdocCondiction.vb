Imports System.Text
Imports System.IO
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Python

Namespace Flow.EdocUtility.EdocCondiction
    ''' <summary>
    ''' Loads every condition row for one pattern and node with a single call to Edoc_2 in the
    ''' constructor. It then serves the rows by index through one reusable CondictionItem.
    ''' </summary>
    Public Class CondictionHolder

        Private m_Dt As DataTable
        ''' <summary>
        ''' Index of the row the shared item is bound to. The value -1 means no row is bound yet, so
        ''' the first Item call always binds one.
        ''' </summary>
        Private m_CurrentIndex As Integer = -1
        Private m_CondictionItem As New CondictionItem

        Sub New(ByVal patternid As Integer, ByVal instord As Integer)
            m_CondictionItem = New CondictionItem
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.Edoc.Edoc_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__patternid", patternid)
            db.ParametersAdd("@__instord", instord)
            ' The rows stay in memory, so Count and Item never go back to the database.
            m_Dt = db.GetDataTable("")
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Dt.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the same CondictionItem object for every index and only rebinds its row. A
        ''' reference taken from holder(0) shows row 1 once holder(1) is read, so copy the values
        ''' before moving on. Reading the same index again skips SetData, and an index outside 0 to
        ''' Count-1 throws from the Rows collection.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As CondictionItem
            Get
                If m_CurrentIndex <> index Then
                    m_CondictionItem.SetData(m_Dt.Rows(index))
                    m_CurrentIndex = index
                End If
                Return m_CondictionItem
            End Get
        End Property

    End Class
    'CREATE TABLE [dbo].[Edoc_patternCondiction] (
    '    [cdtp_id] [int] IDENTITY (1, 1) NOT NULL ,
    '    [cd_patternid] [int] NOT NULL ,
    '    [cdtp_instord] [int] NOT NULL ,
    '    [cdtp_group] [int] NOT NULL ,
    '    [cdtp_key] [nvarchar] (255)  NOT NULL ,
    '    [cdtp_op] [nvarchar] (50)  NOT NULL,
    '    [cdtp_value] [nvarchar] (255)  NOT NULL 
    ') ON [PRIMARY]
    Public Class CondictionItem

        ''' <summary>
        ''' Row bound by SetData. Every property reads a column of it directly, so SetData must run
        ''' before any property is read.
        ''' </summary>
        Private m_Row As DataRow

        Sub New()
        End Sub

        Public Sub SetData(ByVal row As DataRow)
            m_Row = row
        End Sub

        Public ReadOnly Property Instord() As Integer
            Get
                Return m_Row.Item("cdtp_instord")
            End Get
        End Property

        Public ReadOnly Property Group() As Integer
            Get
                Return m_Row.Item("cdtp_group")
            End Get
        End Property

        Public ReadOnly Property Key() As String
            Get
                Return m_Row.Item("cdtp_key")
            End Get
        End Property

        Public ReadOnly Property Op() As String
            Get
                Return m_Row.Item("cdtp_op")
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                Return m_Row.Item("cdtp_value")
            End Get
        End Property

        ''' <summary>
        ''' Parses the stored text with Double.Parse under the current culture, so a non-numeric
        ''' value such as "abc" throws FormatException instead of giving 0.
        ''' </summary>
        Public ReadOnly Property IValue() As Double
            Get
                Return Double.Parse(Me.Value)
            End Get
        End Property

    End Class

    Public Class ECondiction

        ''' <summary>
        ''' Turns a threshold into an absolute minimum. Type "A" returns checksum unchanged, and
        ''' type "P" treats checksum as a percentage of total: checksum 50 with total 5 gives
        ''' 5*50/100 = 2.5.
        ''' </summary>
        Public Shared Function CountMin(ByVal type As String, ByVal checksum As Integer, ByVal total As Integer) As Double
            Select Case type
                Case "A"
                    Return checksum
                Case "P"
                    Return total * checksum / 100
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Base for the two ways of combining condition checks. Callers get an instance from
    ''' GetInstance, feed each comparison through AddCheck, then read the verdict from CheckOut, and
    ''' Initialize clears the collected results so the instance can be reused.
    ''' </summary>
    Public MustInherit Class SCondiction

        Public MustOverride Sub AddCheck(ByVal operand As String, ByVal op1 As Object, ByVal op2 As Object, Optional ByVal group As Integer = 0)

        Public MustOverride Function CheckOut() As Boolean

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' A cond_type of -1 selects grouped evaluation. Any other value becomes the minimum number
        ''' of passing checks: 2 needs at least two passes, while 0 or a negative number other than
        ''' -1 passes even when no checks are added.
        ''' </summary>
        Public Shared Function GetInstance(ByVal cond_type As Integer) As SCondiction
            Select Case cond_type
                Case -1
                    Return New SCondictionGroup
                Case Else
                    Return New SCondictionNormal(cond_type)
            End Select
        End Function

        Public MustOverride Sub Initialize()
    End Class

    ''' <summary>
    ''' Passes when at least one group holds only passing checks. The group number given to AddCheck
    ''' decides which checks must hold together.
    ''' </summary>
    Public Class SCondictionGroup
        Inherits SCondiction

        Private group_obj As CondictionGroup

        Public Sub New()
            Me.Initialize()
        End Sub

        Public Overrides Sub AddCheck(ByVal operand As String, ByVal op1 As Object, ByVal op2 As Object, Optional ByVal group As Integer = 0)
            ' A missing left operand is recorded as a failure, which makes its whole group fail.
            If op1 Is Nothing Then
                group_obj.AddGroupCheck(group, False)
            Else
                group_obj.AddGroupCheck(group, ConditionOp.Op(operand).CheckCondiction(op1, op2))
            End If

        End Sub

        Public Overrides Function CheckOut() As Boolean
            Return group_obj.CheckOut()
        End Function

        Public Overrides Sub Initialize()
            group_obj = New CondictionGroup
        End Sub
    End Class

    ''' <summary>
    ''' Counts passing checks and compares the count with cond_type, ignoring the group argument.
    ''' </summary>
    Public Class SCondictionNormal
        Inherits SCondiction

        Private count As Integer
        Private cond_type As Integer

        Public Overloads Overrides Sub Initialize()
            count = 0
        End Sub

        Public Sub New(ByVal cond_type As Integer)
            Me.cond_type = cond_type
            Me.Initialize()
        End Sub

        Public Overrides Sub AddCheck(ByVal operand As String, ByVal op1 As Object, ByVal op2 As Object, Optional ByVal group As Integer = 0)
            ' A missing left operand is skipped without counting, so it neither adds a pass nor
            ' blocks one.
            If op1 Is Nothing Then Return
            If ConditionOp.Op(operand).CheckCondiction(op1, op2) Then
                count += 1
            End If
        End Sub

        ''' <summary>
        ''' With cond_type 2 and three checks of which two passed, count is 2 and the result is
        ''' True. With only one pass the result is False.
        ''' </summary>
        Public Overrides Function CheckOut() As Boolean
            If count >= cond_type Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class

    ''' <summary>
    ''' Maps each group number to the list of check results added for it, in the order they were
    ''' added.
    ''' </summary>
    Public Class CondictionGroup
        Private ht As New Hashtable
        Public Sub AddGroupCheck(ByVal group As Integer, ByVal checkVal As Boolean)
            If Not ht.ContainsKey(group) Then
                Dim al As New ArrayList
                al.Add(checkVal)
                ht.Add(group, al)
            Else
                CType(ht(group), ArrayList).Add(checkVal)
            End If
        End Sub

        ''' <summary>
        ''' Returns True at the first group whose list holds no False, and returns False when the
        ''' table is empty. For example, group 1 [True, False] and group 2 [True, True] give True
        ''' because of group 2.
        ''' </summary>
        Public Function CheckOut() As Boolean
            Dim e As IDictionaryEnumerator = ht.GetEnumerator
            While e.MoveNext
                If CType(e.Value, ArrayList).Contains(False) Then
                Else
                    Return True
                End If
            End While


            Return False
        End Function

    End Class

    ''' <summary>
    ''' Shared lookup from operator text to a comparison object. The table is built on first use
    ''' under a lock on the type, so concurrent first calls cannot both fill it.
    ''' </summary>
    Public Class ConditionOp

        Shared ht As Hashtable

        Public Shared Function Op(ByVal op_str As String) As OperatorInterface
            SyncLock GetType(ConditionOp)
            If ht Is Nothing Then
                ht = New Hashtable
                ht.Add(">", New OpGT())
                ht.Add(">=", New OpGE())

                ht.Add("<", New OpLT())
                ht.Add("<=", New OpLE())

                ht.Add("=", New OpEQ())
                ht.Add("!=", New OpNE())
            End If
            End SyncLock

            If ht.ContainsKey(op_str) Then
                Return CType(ht(op_str), OperatorInterface)
            End If
            ' Any text not in the table, such as "<>" or "==", falls back to string equality.
            Return CType(ht("="), OperatorInterface)
        End Function

        Private Sub New()

        End Sub
    End Class

    Public Class OpGT
        Implements OperatorInterface

        Public Function CheckCondiction(ByVal op1 As Object, ByVal op2 As Object) As Boolean Implements OperatorInterface.CheckCondiction
            ' Val reads the leading number in each operand's text and gives 0 when there is none,
            ' so "12abc" counts as 12 and "abc" as 0. OpGE, OpLT and OpLE compare the same way.
            If Val(op1) > Val(op2) Then Return True
            Return False
        End Function
    End Class

    Public Class OpGE
        Implements OperatorInterface

        Public Function CheckCondiction(ByVal op1 As Object, ByVal op2 As Object) As Boolean Implements OperatorInterface.CheckCondiction
            If Val(op1) >= Val(op2) Then Return True
            Return False
        End Function
    End Class

    Public Class OpLT
        Implements OperatorInterface

        Public Function CheckCondiction(ByVal op1 As Object, ByVal op2 As Object) As Boolean Implements OperatorInterface.CheckCondiction
            If Val(op1) < Val(op2) Then Return True
            Return False
        End Function
    End Class

    Public Class OpLE
        Implements OperatorInterface

        Public Function CheckCondiction(ByVal op1 As Object, ByVal op2 As Object) As Boolean Implements OperatorInterface.CheckCondiction
            If Val(op1) <= Val(op2) Then Return True
            Return False
        End Function
    End Class

    Public Class OpEQ
        Implements OperatorInterface

        Public Function CheckCondiction(ByVal op1 As Object, ByVal op2 As Object) As Boolean Implements OperatorInterface.CheckCondiction
            ' Equality compares text, not numbers, so "1" and "1.0" are unequal here even though
            ' OpGE and OpLE treat them as equal. Both operands must be non-Nothing for ToString.
            If op1.ToString = op2.ToString Then
                Return True
            End If
            Return False
        End Function
    End Class

    Public Class OpNE
        Implements OperatorInterface

        Public Function CheckCondiction(ByVal op1 As Object, ByVal op2 As Object) As Boolean Implements OperatorInterface.CheckCondiction
            If op1.ToString <> op2.ToString Then
                Return True
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' Builds a Python script from a template and runs it to test condition logic for a pattern.
    ''' The script defines check(), whose body holds the pattern's function text, one assignment per
    ''' known variable and the caller's logic, then stores check()'s result in obj.Pass. Shared
    ''' fields cache the variable list and its assignment lines across instances, while instance
    ''' fields hold the filled template.
    ''' </summary>
    Public Class PythonTemplate

        ''' <summary>
        ''' Read by GetFunc when an instance's template is first built, so it must be set before the
        ''' first Template access. Valid sets it under the class lock.
        ''' </summary>
        Public Shared PatternId As Integer

#Region "Template"

        ''' <summary>
        ''' Variable names from PythonTemplate_1 followed by those from VarNameUtility. They are
        ''' loaded once and kept until Initialize runs.
        ''' </summary>
        Shared list As ArrayList

        ''' <summary>
        ''' Drops both shared caches so the next template rereads the variable names. Templates
        ''' already built keep their text.
        ''' </summary>
        Public Shared Sub Initialize()
            list = Nothing
            [var] = Nothing
        End Sub

        ''' <summary>
        ''' The result is "def check():", the indented function text, lines such as "
        ''' amount=$amount$", the $logic$ placeholder and the final assignment. Each $name$ is later
        ''' replaced by the attribute of that name.
        ''' </summary>
        Public Shared Function GetTemplateString() As String


            Dim builder As New StringBuilder()
            builder.Append("def check():" + vbCrLf)
            builder.Append(FuncTemplateString())
            builder.Append(VarsTemplateString())
            builder.Append("$logic$" + vbCrLf)
            builder.Append("obj.Pass = check()")

            Return builder.ToString()
        End Function

        Private Shared Function GetVarsList() As ArrayList
            If list Is Nothing Then

                list = New ArrayList


                Dim db As GenericDb = GenericDb.GetDbInstance()
                db.NewCommand("edoc")
                db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction.PythonTemplate_1]"
                db.CommandType = CommandType.StoredProcedure


                Dim dt As DataTable = db.GetDataTable("")
                Dim dr As DataRow
                For Each dr In dt.Rows
                    list.Add(dr.Item("varl_name"))
                Next


                'add var name
                Dim drVarName As DataRow
                For Each drVarName In VarName.VarNameUtility.GetVarList.Rows
                    list.Add(drVarName.Item("vn_name"))
                Next
            End If
            Return list
        End Function

        ''' <summary>
        ''' The result is not cached: each call queries PythonTemplate_2 with the current shared
        ''' PatternId and trims the text it returns.
        ''' </summary>
        Private Shared Function GetFunc() As String
            EZFn.DeBugWrite("PatternId=" + PatternId.ToString)
            Dim db As GenericDb = GenericDb.GetDbInstance()
            db.NewCommand("edoc")
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.EdocCondiction.PythonTemplate_2]"
            db.CommandType = CommandType.StoredProcedure
            db.ParametersAdd("@__patternId", PatternId)

            Return Trim(db.ExecuteScalar())
        End Function


#Region "测试"
        Public Shared Function Valid(ByVal script As String, ByVal patterIdValue As Integer) As Boolean
            Dim tpl As New PythonTemplate
            ' PatternId and UserLogic are set together under the lock because the UserLogic setter
            ' builds the template, and building the template reads PatternId.
            SyncLock GetType(PythonTemplate)
                PatternId = patterIdValue
                tpl.UserLogic = script
            End SyncLock

            ' Valid returns False only when an exception escapes Execute, and the value Execute
            ' returns is not used. On failure the generated script is written out, along with the
            ' exception details when debugging is on.
            Try
                tpl.Execute()
            Catch ex As Exception
                If Param.Current.IsDebug Then
                    EZFn.Write(ex.ToString())
                End If
                EZFn.Write(tpl.ToString())
                Return False
            End Try


            Return True
        End Function
#End Region

        Public Shared ReadOnly Space As String = "    "
        ''' <summary>
        ''' Cached assignment lines built from GetVarsList. Initialize clears them.
        ''' </summary>
        Private Shared [var] As StringBuilder

        Private Shared Function VarsTemplateString() As String
            If [var] Is Nothing Then
                [var] = New StringBuilder()

                For Each item As String In GetVarsList()
                    [var].Append(Space + item + "=$" + item + "$" + vbCrLf)
                Next
            End If

            Return [var].ToString()
        End Function

        ''' <summary>
        ''' Indents each line of the pattern's function text by four spaces so it sits inside
        ''' check(). When there is no text, a single blank line is emitted instead.
        ''' </summary>
        Private Shared Function FuncTemplateString() As String
            Dim builder As New StringBuilder
            builder.Length = 0

            Dim text As String = GetFunc()

            If Not (text = "") And Not (text = String.Empty) Then
                Dim reader As New StringReader(text)

                Do While reader.Peek <> -1
                    builder.Append(Space + reader.ReadLine + vbCrLf)
                Loop
            Else
                builder.Append(vbCrLf)
            End If
            Return builder.ToString()
        End Function
#End Region

#Region "python execute"

        Private m_PythonExecute As New PythonExecute()
        ''' <summary>
        ''' Filled template, created lazily by the Template property. m_CacheLogic below holds the
        ''' last indented user logic.
        ''' </summary>
        Private m_Tpl As Antlr.StringTemplate.StringTemplate
        Private m_CacheLogic As New StringBuilder

        ''' <summary>
        ''' 恢复所有的限制器的限制
        ''' </summary>
        Public Sub Reset()
            ' Gives every variable except "logic" a placeholder value so the rendered script
            ' assigns something to each name. For example, "listDept" gets "[-9]" and "amount"
            ' gets "-9".
            For Each key As String In GetVarsList()
                'logic is not return value during runng,so use String as define param type
                If key <> "logic" Then
                    Me.AddParam(key, GetDefaultValue(CType(Me.GetVarType(key), VarTypes)))
                End If
            Next
        End Sub

        Private Function GetDefaultValue(ByVal varType As VarTypes) As String
            Dim builder As New StringBuilder()
            builder.Append(GetLeftSymbol(varType))
            builder.Append("-9")

            builder.Append(GetRightSymbol(varType))

            Return builder.ToString()
        End Function

        Private Function GetLeftSymbol(ByVal varType As VarTypes) As String
            Select Case varType
                Case VarTypes.List
                    Return "["
                Case Else
                    Return String.Empty
            End Select
        End Function

        Private Function GetRightSymbol(ByVal varType As VarTypes) As String
            Select Case varType
                Case VarTypes.List
                    Return "]"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' The prefix test is case-sensitive, so "listA" is a list while "ListA" and "lis" are
        ''' ints. The enum comes back as a String, and Reset converts it back with CType.
        ''' </summary>
        Private Function GetVarType(ByVal var As String) As String
            If var.Length >= "list".Length Then
                If var.Substring(0, "list".Length) = "list" Then
                    Return VarTypes.List
                End If
            End If
            Return VarTypes.Int
        End Function

        Public Enum VarTypes
            Int
            List
        End Enum

        ''' <summary>
        ''' Built once per instance from GetTemplateString and followed at once by Reset, so
        ''' defaults are filled in before any caller's AddParam. The first access also fixes which
        ''' PatternId's function text this instance uses.
        ''' </summary>
        Protected ReadOnly Property Template() As Antlr.StringTemplate.StringTemplate
            Get
                If m_Tpl Is Nothing Then
                    m_Tpl = StringTemplated.FromString(GetTemplateString)
                    Me.Reset()
                End If
                Return m_Tpl
            End Get
        End Property

        ''' <summary>
        ''' Renders the template through ToString and hands the full script to PythonExecute.
        ''' </summary>
        Public Function Execute() As Boolean
            Return m_PythonExecute.ExecuteScript(ToString())
        End Function

        Public Overrides Function ToString() As String
            Return Me.Template.ToString()
        End Function

        ''' <summary>
        ''' Prefixes each line of the user script with four spaces so the $logic$ line lands inside
        ''' check(). The result replaces any earlier logic.
        ''' </summary>
        Public WriteOnly Property UserLogic() As String
            Set(ByVal value As String)
                m_CacheLogic.Length = 0
                Dim reader As New StringReader(value)

                Do While reader.Peek <> -1
                    m_CacheLogic.Append(Space + reader.ReadLine + vbCrLf)
                Loop

                Me.AddParam("logic", m_CacheLogic.ToString())
            End Set
        End Property

        Public Sub AddParam(ByVal ht As Hashtable)
            For Each key As String In ht.Keys
                Me.AddParam(key, ht(key))
            Next
        End Sub

        Public Sub AddParam(ByVal key As String, ByVal value As String)
            ' Removing the attribute first makes a repeated key replace its value instead of
            ' adding a second value. The Template access here can also trigger the lazy build and
            ' Reset.
            Template.RemoveAttribute(key)
            Template.SetAttribute(key, value)
        End Sub
#End Region
    End Class

End Namespace
