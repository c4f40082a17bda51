' Runs agent updates through a strategy class chosen by the "UpdateAgent.Mode" application
' setting. GetInstance appends the mode number to "UpdateAgent_", creates that type by reflection
' on first use, and keeps it in a shared Hashtable keyed by mode so later calls reuse the same
' instance. Each concrete agent loads rows from StateUidItemBase.GetDataTable and calls
' ProcessMain on one state item per row, in row order. A full run loads every row, and a partial
' run loads only the rows for one ouid.
Namespace hum_agent
	Public MustInherit Class UpdateAgentBase
		Protected p_Item As AutoTransfer.StateUidItemBase

		Public MustOverride Sub Action(ByVal now As Date)
		Public MustOverride Sub PartialAction(ByVal ouid As Integer)


		Shared ht As New Hashtable
		Public Shared ReadOnly Property UpdateAgentMode() As Integer
			Get
				Return CInt(Param.Current.Application("UpdateAgent.Mode"))
			End Get
		End Property
		Private Shared Function GetInstance() As UpdateAgentBase
			If Not ht.ContainsKey(UpdateAgentMode) Then
				' Passing True to Type.GetType makes it throw when no class has the built name, so
				' a mode of 2 fails here unless an UpdateAgent_2 class exists.
				Dim t As Type = System.Type.GetType("WELVALIA.CommonClass.hum_agent.UpdateAgent_" & UpdateAgentMode, True)
				ht.Add(UpdateAgentMode, Activator.CreateInstance(t))
			End If
			Return CType(ht(UpdateAgentMode), UpdateAgentBase)
		End Function
		Public Shared Sub UpdateAgent(ByVal now As Date)
			GetInstance().Action(now)
		End Sub

		Public Shared Sub PartialUpdateAgent(ByVal ouid As Integer)
			GetInstance().PartialAction(ouid)
		End Sub
	End Class

	Public Class UpdateAgent_0
		Inherits UpdateAgentBase

		Public Overrides Sub Action(ByVal now As Date)
			Dim dt As DataTable = AutoTransfer.StateUidItemBase.GetDataTable()
			For Each dr As DataRow In dt.Rows
				p_Item = New AutoTransfer.StateUidItem_0(dr, now)
				p_Item.ProcessMain()
			Next
		End Sub
		Public Overrides Sub PartialAction(ByVal ouid As Integer)
			Dim dt As DataTable = AutoTransfer.StateUidItemBase.GetDataTable(ouid)
			For Each dr As DataRow In dt.Rows
				' This method has no date parameter, so Now is the current clock time. In Action,
				' the parameter named now hides it.
				p_Item = New AutoTransfer.StateUidItem_0(dr, Now)
				p_Item.ProcessMain()
			Next
		End Sub

	End Class
	Public Class UpdateAgent_1
		Inherits UpdateAgentBase

		Public Overrides Sub Action(ByVal now As Date)
			Dim dt As DataTable = AutoTransfer.StateUidItemBase.GetDataTable()
			For Each dr As DataRow In dt.Rows
				p_Item = New AutoTransfer.StateUidItem_1(dr, now)
				p_Item.ProcessMain()
			Next
		End Sub

		Public Overrides Sub PartialAction(ByVal ouid As Integer)
			Dim dt As DataTable = AutoTransfer.StateUidItemBase.GetDataTable(ouid)
			For Each dr As DataRow In dt.Rows
				p_Item = New AutoTransfer.StateUidItem_1(dr, Now)
				p_Item.ProcessMain()
			Next
		End Sub

	End Class
End Namespace
