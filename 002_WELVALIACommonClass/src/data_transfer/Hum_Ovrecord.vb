' Pushes two sets of per-fid integer values to the database through stored procedures, acting as
' the admin uid given at construction. UpdateAddmut is the only public entry point: it first
' writes every addat value, then every addmut value. It retries an addmut update while the
' procedure returns -1. The keys of both hashtables must be Integer and the values must parse as
' Integer, or the loops throw.
Imports WELVALIA.CommonClass.Db

Namespace data_transfer
	Public Class Hum_Ovrecord
		Private AddatHTValue As Hashtable
		Private AddmutHT As Hashtable
		Private Admin As Integer
		Public Sub New(ByVal hs As Hashtable, ByVal uid As Integer, ByVal addatHT As Hashtable)
			AddmutHT = hs
			AddatHTValue = addatHT
			Admin = uid
		End Sub
		Private Sub UpdateAddat()
			For Each fid As Integer In AddatHTValue.Keys
				' The result is only written to the debug output; a -1 here is neither retried nor
				' logged as a failure.
				Dim result As Integer = DoUpdateAddat(fid, Integer.Parse(AddatHTValue(fid).ToString()))
				Utility.EZFn.DeBugWrite("UpdateAddat result:" & result & " fid=" & fid & " addat=" & AddatHTValue(fid).ToString())
			Next
		End Sub
		Public Sub UpdateAddmut()
			Utility.EZFn.DeBugWrite("UpdateAddmut")
			UpdateAddat()

			For Each fid As Integer In AddmutHT.Keys
				Dim lostTime As Integer = 0

				Dim result As Integer = DoUpdateAddmut(fid, Integer.Parse(AddmutHT(fid).ToString()))
				' A fid that keeps returning -1 is called 21 times: once before the loop, then 20
				' retries.
				While result = -1 AndAlso lostTime < 20
					lostTime += 1
					If WELVALIA.CommonClass.Param.Current.IsDebug Then
						Cron.CronUtility.Log("Hum_Ovrecord.UpdateAddmut()", "result = " & result.ToString() & "fid=" & fid.ToString() & ", addmut=" & AddmutHT(fid).ToString() & ",NULL")
					End If

					'執行動作: 不斷重跑，準備把table 的 lock 拿掉
					result = DoUpdateAddmut(fid, Integer.Parse(AddmutHT(fid).ToString()))
				End While

				' A result that is still -1 after the retries is logged, and the loop moves on to
				' the next fid.
				If result = -1 Then
					Cron.CronUtility.Log("Hum_Ovrecord.UpdateAddmut()", "fid=" & fid.ToString() & ", addmut=" & AddmutHT(fid).ToString() & ",update fail")
				End If
			Next
		End Sub

		Private Function DoUpdateAddmut(ByVal fid As Integer, ByVal addmut As Integer) As Integer
			Dim dao As GenericDb = GenericDb.GetDbInstance
			dao.NewCommand("humanly")
			dao.ParametersAdd("@__admin", Admin)
			dao.ParametersAdd("@__fid", fid)
			dao.ParametersAdd("@__addmut", (addmut))
			dao.CommandType = CommandType.StoredProcedure
			dao.CommandText = "[WELVALIA.humanly.data_transfer.VacationDataUpload_7]"
			Return Integer.Parse(dao.ExecuteScalar)
		End Function

		Private Function DoUpdateAddat(ByVal fid As Integer, ByVal addat As Integer) As Integer
			Dim dao As GenericDb = GenericDb.GetDbInstance
			dao.NewCommand("humanly")
			dao.CommandType = CommandType.StoredProcedure
			dao.CommandText = "[WELVALIA.humanly.data_transfer.VacationDataUpload_8]"
			dao.ParametersAdd("@__admin", Admin)
			dao.ParametersAdd("@__fid", fid)
			dao.ParametersAdd("@__addat", addat)
			Return Integer.Parse(dao.ExecuteScalar)
		End Function

	End Class

End Namespace
