' Wraps SharpZipLib to zip a folder, zip a single file, and unzip an archive into a folder. All
' three methods check that their input exists and log through CronUtility under the tag CZip. They
' report a missing input or any exception as False instead of throwing, so callers have to test
' the Boolean. ZipDir is Shared, while ZipFile and UnZipFile need an instance.
Namespace data_transfer
	Public Class CZip

		Public Shared Function ZipDir(ByVal SourceDir As String, ByVal TargetFile As String) As Boolean

			Dim d2z As New ICSharpCode.SharpZipLib.Zip.FastZip
			Try
				If Not System.IO.Directory.Exists(SourceDir) Then
					Cron.CronUtility.Log("CZip", "資料夾不存在!!")
					Return False
				End If
				' The True argument makes the archive include the subfolders of SourceDir.
				d2z.CreateZip(TargetFile, SourceDir, True, "")

				Return True
			Catch ex As Exception
				Cron.CronUtility.Log("CZip", ex.Message)
				Return False
			End Try

		End Function
		Public Function ZipFile(ByVal SourceFile As String, ByVal TargetFile As String) As Boolean
			Dim oTarget As IO.FileStream = Nothing
			Dim ozo As ICSharpCode.SharpZipLib.Zip.ZipOutputStream = Nothing
			Dim oReader As IO.FileStream = Nothing
			Try
				If IO.File.Exists(SourceFile) = False Then
					WELVALIA.CommonClass.Cron.CronUtility.Log("CZip", "要壓縮的檔案【" & SourceFile & "】不存在")
					Return False
				End If

				oTarget = IO.File.Create(TargetFile)
				ozo = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(oTarget)


				' 9 is the highest compression level the library accepts.
				ozo.SetLevel(9)

				Dim file2Compress As String = SourceFile
				oReader = IO.File.OpenRead(file2Compress)
				' The whole file is read into memory at once; an empty file gives a zero-length
				' array and a zero-byte entry.
				Dim bufferContent(oReader.Length - 1) As Byte
				oReader.Read(bufferContent, 0, bufferContent.Length)
				' The entry name is the file's own name and keeps no folder.
				Dim tuper As New ICSharpCode.SharpZipLib.Zip.ZipEntry(IO.Path.GetFileName(SourceFile))
				' The entry time is the moment of zipping, not the source file's timestamp.
				tuper.DateTime = Date.Now
				tuper.Size = oReader.Length
				oReader.Close()
				ozo.PutNextEntry(tuper)

				ozo.Write(bufferContent, 0, bufferContent.Length)
				ozo.Finish()
				ozo.Close()

				Return True
			Catch ex As Exception
				WELVALIA.CommonClass.Cron.CronUtility.Log("CZip", ex.Message)
				Return False
			Finally
				If oReader IsNot Nothing Then oReader.Close()
				Try
					' Close is wrapped so that a failure on this second close can't escape Finally
					' and replace the method's return value.
					If ozo IsNot Nothing Then ozo.Close()
				Catch
				End Try
				If oTarget IsNot Nothing Then oTarget.Close()
			End Try
		End Function
		Public Function UnZipFile(ByVal SourceFile As String, ByVal TargetDir As String) As Boolean
			Dim d2z As New ICSharpCode.SharpZipLib.Zip.FastZip
			Try
				If System.IO.File.Exists(SourceFile) = False Then
					Cron.CronUtility.Log("CZip", "要解壓縮的檔案【" + SourceFile + "】不存在，無法執行")
					Return False
				End If

				d2z.ExtractZip(SourceFile, TargetDir, "")
				Return True
			Catch ex As Exception
				Cron.CronUtility.Log("CZip", ex.Message)
				Return False
			End Try

		End Function
	End Class
End Namespace
