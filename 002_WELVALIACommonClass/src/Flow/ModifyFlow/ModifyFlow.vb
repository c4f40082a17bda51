' Checks and applies a change to the signers of one stage (Instord) of a document's flow instance.
' A ChangeSignerStruct carries the document id, the stage, and lists of people to add and to
' change. ModifyInstordSigner loads the FlowInstance for that document once, when it is
' constructed. Check returns the first rule the request breaks, testing parameters,
' stored-procedure validation and flags on the instance. Action deletes the stage's unfilled
' signers when change entries exist, adds the changed and added uids in an order ranked by the
' database, and then runs PostProcess. Action does not call Check itself, so callers must run
' Check first.
Imports System.Linq
Imports System
Imports System.Collections.Generic
Imports WELVALIA.CommonClass.Flow.EdocUtility
Imports WELVALIA.CommonClass.Db
Imports WELVALIA.CommonClass.Cron
Imports WELVALIA.CommonClass.Utility

Namespace Flow.ModifyFlow

    ''' <summary>
    ''' Base class holding the follow-up step shared by flow modifications.
    ''' </summary>
    Public Class ModifyFlowBase
        ''' <summary>
        ''' Runs a stored procedure on the "edoc" connection for the document id. It returns True
        ''' only when the scalar is greater than zero, so a result of zero or a negative number
        ''' gives False.
        ''' </summary>
        Protected Function PostProcess(ByVal did As Integer) As Boolean
            Dim dbObj As GenericDb = GenericDb.GetDbInstance()
            dbObj.NewCommand("edoc")
            dbObj.CommandType = CommandType.StoredProcedure
            dbObj.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.ModifyFlow.ModifyFlowBase_1]"
            dbObj.ParametersAdd("@__did", did)
            If dbObj.ExecuteScalar > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
    End Class


    ''' <summary>
    ''' Both Check and Action read the same FlowInstaceValue, so the flags they see come from the
    ''' moment this object was built, not from the moment of the call.
    ''' </summary>
    Public Class ModifyInstordSigner
        Inherits ModifyFlowBase
        Dim ModifyInfoValue As ChangeSignerStruct
        Dim FlowInstaceValue As FlowInstance
        Public Sub New(ByVal modifyInfo As ChangeSignerStruct)
            ModifyInfoValue = modifyInfo
            ' The instance is loaded even when DId is still its default of -1; only Check later
            ' rejects that value.
            FlowInstaceValue = New FlowInstance(ModifyInfoValue.DId)
        End Sub
        Public ReadOnly Property ModifyInfo As ChangeSignerStruct
            Get
                Return ModifyInfoValue
            End Get
        End Property
        ''' <summary>
        ''' Pass is the only positive member; every failure reason is negative.
        ''' </summary>
        Public Enum CheckResults
            Pass = 1
            ParamInComplete = -1
            PeopleNotFound = -2
            ChangeSignerNotValid = -3
            AddSignerNotValid = -4
            InstordIsClosed = -5
        End Enum

        ''' <summary>
        ''' The rules run in a fixed order and the first failure wins. The Changeable and
        ''' IsModifiable flags map to ChangeSignerNotValid, and the IsValid and IsInsertable flags
        ''' map to AddSignerNotValid. All four flags are tested even when the request has only adds
        ''' or only changes.
        ''' </summary>
        Public Function Check() As CheckResults
            If ModifyInfoValue.DId = -1 Then
                Return CheckResults.ParamInComplete
            End If
            If ModifyInfoValue.Instord = -1 Then
                Return CheckResults.ParamInComplete
            End If
            ' A stage earlier than the instance's current one is closed. For example, with a
            ' current Instord of 3, a request for 2 returns InstordIsClosed, while a request for 3
            ' or 4 goes on.
            If ModifyInfoValue.Instord < FlowInstaceValue.Instord Then
                Return CheckResults.InstordIsClosed
            End If
            ' Building these hashtables throws if FlowAdd or FlowChange is Nothing, or if a uid
            ' repeats. The throw happens here, before either XML is sent for validation.
            If ModifyInfoValue.FlowAddUidHt.Count + ModifyInfoValue.FlowChangeUidHt.Count = 0 Then
                CronUtility.DebugLog("ModifyInsotrdSigner", "ModifyInfoValue.FlowAdd.Count + ModifyInfoValue.FlowChange.Count = 0")
                Return CheckResults.ParamInComplete
            End If
            ' Both lists are validated even when one is empty; an empty list is sent as a root
            ' element with no entries.
            If IsAddSignerValid(ModifyInfoValue.FlowAddXml.InnerXml) = False Then
                CronUtility.DebugLog("ModifyInsotrdSigner", "IsAddSignerValid(ModifyInfoValue.FlowAddXml.InnerXml) = False")
                Return CheckResults.AddSignerNotValid
            End If
            If IsAddSignerValid(ModifyInfoValue.FlowChangeXml.InnerXml) = False Then
                CronUtility.DebugLog("ModifyInsotrdSigner", ModifyInfoValue.FlowChangeXml.InnerXml)
                CronUtility.DebugLog("ModifyInsotrdSigner", "IsAddSignerValid(ModifyInfoValue.FlowChangeXml.InnerXml) = False")
                Return CheckResults.ChangeSignerNotValid
            End If
            ' The flags are read from the stage the request names, not from the instance's current
            ' stage.
            If FlowInstaceValue.FlowState.Instord(ModifyInfoValue.Instord).Changeable = "0" Then
                CronUtility.DebugLog("ModifyInsotrdSigner", "FlowInstaceValue.FlowState.Instord(ModifyInfoValue.Instord).Changeable = 0")
                Return CheckResults.ChangeSignerNotValid
            End If
            If FlowInstaceValue.IsModifiable = "0" Then
                CronUtility.DebugLog("ModifyInsotrdSigner", "FlowInstaceValue.IsModifiable = 0")
                Return CheckResults.ChangeSignerNotValid
            End If
            If FlowInstaceValue.FlowState.Instord(ModifyInfoValue.Instord).IsValid = "0" Then
                CronUtility.DebugLog("ModifyInsotrdSigner", "FlowInstaceValue.FlowState.Instord(ModifyInfoValue.Instord).IsValid = 0")
                Return CheckResults.AddSignerNotValid
            End If
            If FlowInstaceValue.IsInsertable = "0" Then
                CronUtility.DebugLog("ModifyInsotrdSigner", "FlowInstaceValue.IsInsertable= 0")
                Return CheckResults.AddSignerNotValid
            End If
            Return CheckResults.Pass
        End Function

        ''' <summary>
        ''' Serves both the add list and the change list. Only the scalar results -1 and -2 count as
        ''' invalid; any other value is accepted.
        ''' </summary>
        Private Function IsAddSignerValid(ByVal iXml As String) As Boolean
            Dim dbObj As GenericDb = GenericDb.GetDbInstance()
            dbObj.NewCommand("edoc")
            dbObj.CommandType = CommandType.StoredProcedure
            dbObj.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.ModifyFlow.ModifyInstordSigner_1]"
            dbObj.ParametersAddNtext("@__idxml", iXml)
            Dim result As Integer = dbObj.ExecuteScalar
            If result = -1 Then
                CronUtility.DebugLog("ModifySigner.IsAddSignerValid", "result = -1")
                Return False
            End If
            If result = -2 Then
                CronUtility.DebugLog("ModifySigner.IsAddSignerValid", "result = -2")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Steps run in this order: clear and re-add for change entries, then add the added people,
        ''' then PostProcess. It returns False at the first failing Delete, Add or PostProcess, and
        ''' steps already done are not reversed here.
        ''' </summary>
        Public Function Action() As Boolean
            'no need to cancel signer , just add/delete order
            ' This is only for change signer
            If ModifyInfoValue.FlowChangeUidHt.Count > 0 Then
                ' 1. for each changed signer delete - to the 1st hr=changeSigner-delete else return false
                'If the signer is unfilled is mean he not fill this form
                For Each fifsu As FlowInstanceFlowStateUidStruct In FlowInstaceValue.FlowState.Instord(ModifyInfo.Instord).FlowStateUid.List
                    CronUtility.DebugLog("ModifyInstordSigner.Actioin", "fifsu.FillTime=" & fifsu.FillTime.ToString)
                    CronUtility.DebugLog("ModifyInstordSigner.Actioin", "TimeCalculate.IsDateTimeNull(fifsu.FillTime)=" & TimeCalculate.IsDateTimeNull(fifsu.FillTime).ToString)
                    ' Only signers whose FillTime is null are removed. People who have already
                    ' filled in the form stay at the stage.
                    If TimeCalculate.IsDateTimeNull(fifsu.FillTime) Then
                        If FlowInstaceValue.FlowState.Instord(ModifyInfo.Instord).FlowStateUid.Delete(fifsu) = False Then
                            Return False
                        End If
                    End If
                Next
                ' order primary key acoording to the hr
                Dim signerStack As Stack = OrderUidByRoleClassCode(ModifyInfoValue.FlowChangeUidHt)
                ' The loop bound is fixed before the first Pop, so all n uids are taken. The Stack
                ' reverses the query order: if the query rows are uids 5, 9, 2, they are added as
                ' 2, 9, 5.
                For i As Integer = 0 To signerStack.Count - 1
                    Dim uid As Integer = signerStack.Pop()
                    Dim info As New FlowInstanceFlowStateUidStruct
                    info.Did = ModifyInfoValue.DId
                    info.Instord = ModifyInfoValue.Instord
                    info.Uid = uid
                    ' A freshly added entry gets the same uid as both Uid and OUid.
                    info.OUid = uid
                    If FlowInstaceValue.FlowState.Instord(ModifyInfo.Instord).FlowStateUid.Add(info) = False Then
                        Return False
                    End If

                Next
            End If


            ' 1. order primary key acoording to the hr
            Dim addStack As Stack = OrderUidByRoleClassCode(ModifyInfoValue.FlowAddUidHt)
            ' This runs whether or not change entries exist; with an empty FlowAdd the ranking
            ' query gets an empty list and the loop adds nothing.
            For i As Integer = 0 To addStack.Count - 1
                Dim uid As Integer = addStack.Pop()
                Dim info As New FlowInstanceFlowStateUidStruct
                info.Did = ModifyInfoValue.DId
                info.Instord = ModifyInfoValue.Instord
                info.Uid = uid
                info.OUid = uid
                If FlowInstaceValue.FlowState.Instord(ModifyInfo.Instord).FlowStateUid.Add(info) = False Then
                    Return False
                End If

            Next
            ' PostProcess runs once, after both the change and the add steps succeeded, and its
            ' result decides the final True.
            If PostProcess(FlowInstaceValue.Did) = False Then
                Return False
            End If
            Return True
        End Function


        ''' <summary>
        ''' Hashtable order is unspecified, so the query's row order alone decides the signing
        ''' order. The rows are pushed in that order, which means the caller's Pop sequence yields
        ''' the last row first.
        ''' </summary>
        Protected Function OrderUidByRoleClassCode(ByVal ht As Hashtable) As Stack
            ' 1. order primary key acoording to the hr
            Dim db As GenericDb = GenericDb.GetDbInstance()
            ' The ranking query uses the "WELVALIA" connection, while the validation and follow-up
            ' procedures use "edoc".
            db.NewCommand("WELVALIA")
            db.CommandType = CommandType.StoredProcedure
            db.CommandText = "[WELVALIA.CommonClass.Flow.EdocUtility.ModifyFlow.ModifyInstordSigner_2]"
            db.ParametersAddNtext("@__idxml", XmlParameter.FromHashKey(ht, "value").InnerXml)
            Dim personDt As DataTable = db.GetDataTable("")
            Dim signerStack = New Stack
            For Each dr As DataRow In personDt.Rows
                ' The uid column is pushed as an object and becomes an Integer only when the
                ' caller pops it.
                signerStack.Push(dr("uid"))
            Next
            Return signerStack
        End Function
    End Class

    ''' <summary>
    ''' Request describing a signer change. DId and Instord default to -1, which Check treats as not
    ''' supplied. FlowAdd and FlowChange start as Nothing and must be set before any derived
    ''' property is read.
    ''' </summary>
    Public Class ChangeSignerStruct
        Dim DIdValue As Integer = -1
        Public Property DId As Integer
            Get
                Return DIdValue
            End Get
            Set(ByVal value As Integer)
                DIdValue = value
            End Set
        End Property

        Dim InstordValue As Integer = -1
        Public Property Instord As Integer
            Get
                Return InstordValue
            End Get
            Set(ByVal value As Integer)
                InstordValue = value
            End Set
        End Property

        Dim AdminValue As Integer
        ' 1 admin 0 nread
        Public Property Admin As Integer
            Get
                Return AdminValue
            End Get
            Set(ByVal value As Integer)
                AdminValue = value
            End Set
        End Property

        Dim FlowAddValue As List(Of FlowAddStruct)
        Public Property FlowAdd() As List(Of FlowAddStruct)
            Get
                Return FlowAddValue
            End Get
            Set(ByVal value As List(Of FlowAddStruct))
                FlowAddValue = value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilt on every read, with each uid as both key and value. A uid listed twice, in one
        ''' entry or across entries, makes Hashtable.Add throw, and so does a Nothing list, Person
        ''' or Uid.
        ''' </summary>
        Public ReadOnly Property FlowAddUidHt() As Hashtable
            Get
                Dim uidHt As New Hashtable
                For Each addInfo As FlowAddStruct In FlowAdd
                    For Each uid As Integer In addInfo.Person.Uid
                        uidHt.Add(uid, uid)
                    Next
                Next
                Return uidHt
            End Get
        End Property

        ''' <summary>
        ''' Emits one parameter element per uid, carrying a "value" attribute. Duplicates would
        ''' reach this point, but Check builds FlowAddUidHt first, so a repeated uid throws there
        ''' before this XML is built.
        ''' </summary>
        Public ReadOnly Property FlowAddXml() As XmlParameter
            Get
                Dim xmlParam = New XmlParameter("root")
                CronUtility.DebugLog("ChangeSignStruct.FlowAddXml.FlowAddCount", "FlowAddCount=" & FlowAdd.Count.ToString)
                For Each addInfo As FlowAddStruct In FlowAdd
                    CronUtility.DebugLog("ChangeSignStruct.FlowAddXml.Person.Uid.Count", "addInfo.Person.Uid.Count=" & addInfo.Person.Uid.Count.ToString)
                    For Each uid As Integer In addInfo.Person.Uid
                        CronUtility.DebugLog("ChangeSignStruct.FlowAddXml", Now.ToString())
                        CronUtility.DebugLog("ChangeSignStruct.FlowAddXml", "value=" & uid.ToString)
                        xmlParam.AddParam()
                        xmlParam.AddParamValue("value", uid.ToString, XmlParameterElementMode.Attribute)
                    Next
                Next
                Return xmlParam
            End Get
        End Property


        Dim FlowChangeValue As List(Of FlowChangeStruct)
        Public Property FlowChange() As List(Of FlowChangeStruct)
            Get
                Return FlowChangeValue
            End Get
            Set(ByVal value As List(Of FlowChangeStruct))
                FlowChangeValue = value
            End Set
        End Property

        ''' <summary>
        ''' Same construction and the same duplicate and Nothing rules as FlowAddUidHt, but over
        ''' FlowChange.
        ''' </summary>
        Public ReadOnly Property FlowChangeUidHt() As Hashtable
            Get
                Dim uidHt As New Hashtable
                For Each changeInfo As FlowChangeStruct In FlowChange
                    For Each uid As Integer In changeInfo.Person.Uid
                        uidHt.Add(uid, uid)
                    Next
                Next
                Return uidHt
            End Get
        End Property

        ''' <summary>
        ''' Same XML shape as FlowAddXml, built from FlowChange without the debug logging.
        ''' </summary>
        Public ReadOnly Property FlowChangeXml() As XmlParameter
            Get
                Dim xmlParam = New XmlParameter("root")
                For Each changeInfo As FlowChangeStruct In FlowChange
                    For Each uid As Integer In changeInfo.Person.Uid
                        xmlParam.AddParam()
                        xmlParam.AddParamValue("value", uid.ToString, XmlParameterElementMode.Attribute)
                    Next
                Next
                Return xmlParam
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Of these members, only Person is read by ChangeSignerStruct, through its Uid list.
    ''' </summary>
    Public Class FlowAddStruct
        Dim IdValue As Integer
        Public Property Id As Integer
            Get
                Return IdValue
            End Get
            Set(ByVal value As Integer)
                IdValue = value
            End Set
        End Property

        Dim PersonValue As PersonStruct
        Public Property Person() As PersonStruct
            Get
                Return PersonValue
            End Get
            Set(ByVal value As PersonStruct)
                PersonValue = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same shape as FlowAddStruct. ChangeSignerStruct reads only Person.Uid from it.
    ''' </summary>
    Public Class FlowChangeStruct
        Dim IdValue As Integer
        Public Property Id As Integer
            Get
                Return IdValue
            End Get
            Set(ByVal value As Integer)
                IdValue = value
            End Set
        End Property

        Dim PersonValue As PersonStruct
        Public Property Person() As PersonStruct
            Get
                Return PersonValue
            End Get
            Set(ByVal value As PersonStruct)
                PersonValue = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Uid must be non-null for any person placed in FlowAdd or FlowChange, because the derived
    ''' properties iterate it directly.
    ''' </summary>
    Public Class PersonStruct
        Dim IdnoValue As List(Of String)
        Public Property Idno() As List(Of String)
            Get
                Return IdnoValue
            End Get

            Set(ByVal value As List(Of String))
                IdnoValue = value
            End Set
        End Property

        Dim UidValue As List(Of Integer)
        Public Property Uid() As List(Of Integer)
            Get
                Return UidValue
            End Get
            Set(ByVal value As List(Of Integer))
                UidValue = value
            End Set
        End Property
    End Class

End Namespace
