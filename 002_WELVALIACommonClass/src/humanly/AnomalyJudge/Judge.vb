' Chooses the anomaly rule object for work records from a configured mode string. GetInstance
' builds the class named Judge plus the mode through reflection. It keeps one instance per mode
' string in a shared dictionary, guarded by a lock on that dictionary. GetAnomalyJudgeObject asks
' the cached judge for a rule object, and every JudgeN shown here returns a new one on each call,
' so callers never share its state.
Imports System.Collections.Generic


Namespace humanly.AnomalyJudge
    ''' <summary>
    ''' Chooses the anomaly rules by the setting WkrecordClassset.Mode. For example, mode "3" loads
    ''' type Judge3 in this namespace, which yields WkrecordClasssetBelmeza.
    ''' </summary>
    Public MustInherit Class JudgeBase

        ''' <summary>
        ''' Read from the settings on every access, so a changed mode applies on the next call.
        ''' </summary>
        Private Shared ReadOnly Property Mode() As String
            Get
                Return Param.Current.Application("WkrecordClassset.Mode")
            End Get
        End Property
        ''' <summary>
        ''' Cache keyed by the exact mode text, also used as the lock object. "3" and "03" are
        ''' different keys, and "03" looks for a class named Judge03.
        ''' </summary>
        Private Shared Dictionary As New Dictionary(Of String, JudgeBase)

        ''' <summary>
        ''' Type.GetType is called with throwOnError True and a name with no assembly part. A mode
        ''' that has no matching JudgeN class throws instead of returning Nothing.
        ''' </summary>
        Private Shared Function GetInstance() As JudgeBase
            SyncLock Dictionary
            If Not Dictionary.ContainsKey(Mode) Then
                Dictionary.Add(Mode, DirectCast(System.Activator.CreateInstance(System.Type.[GetType]("WELVALIA.CommonClass.humanly.AnomalyJudge.Judge" + Mode, True)), JudgeBase))
            End If
            Return Dictionary(Mode)
            End SyncLock
        End Function

        ''' <summary>
        ''' Gets the rule object through the cached judge for the current mode.
        ''' </summary>
        Public Shared Function GetAnomalyJudgeObject() As WkrecordClassset
            Return GetInstance().GetJudgeObject()
        End Function

        Protected MustOverride Function GetJudgeObject() As WkrecordClassset

    End Class


    ''' <summary>
    ''' Mode 0 uses the base WkrecordClassset rules without a subclass.
    ''' </summary>
    Public Class Judge0
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClassset()
        End Function

    End Class
    ''' <summary>
    ''' Each JudgeN maps mode N to one rule class. Activator.CreateInstance needs a public
    ''' parameterless constructor, so a new mode needs a class named JudgeN in this namespace that
    ''' inherits JudgeBase and has such a constructor.
    ''' </summary>
    Public Class Judge1
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetLanroro()
        End Function
    End Class
    Public Class Judge2

        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetStandard()
        End Function
    End Class
    Public Class Judge3
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetBelmeza()
        End Function
    End Class
    Public Class Judge4
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClassset_BRATAREX()
        End Function
    End Class
    Public Class Judge5
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetAlmelia()
        End Function
    End Class
    Public Class Judge6
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClassset_BRITEZO()
        End Function
    End Class
    Public Class Judge7
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetZALDETRA()
        End Function
    End Class
    Public Class Judge8
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetLORSAREX()
        End Function
    End Class

    Public Class Judge9
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetZALVIRIO()
        End Function
    End Class

    Public Class Judge10
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetPrivinex()
        End Function
    End Class

    Public Class Judge11
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetValbeVo()
        End Function
    End Class
    Public Class Judge12
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClassset_YM()
        End Function
    End Class
    Public Class Judge13
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClassset_Ellatec()
        End Function
    End Class
    Public Class Judge14
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetPRIVORIO()
        End Function
    End Class
    Public Class Judge15
        Inherits JudgeBase
        Protected Overrides Function GetJudgeObject() As WkrecordClassset
            Return New WkrecordClasssetCALTAVEL()
        End Function
    End Class
End Namespace
