' Produces a person's photo as a Bitmap and saves it to a file. Both GetImageBmp overloads keep
' the first image they produce in one field and return it on every later call, so whichever call
' succeeds first decides the bitmap an instance holds. The integer overload starts from a template
' image at Path and replaces it with the stored photo when the database has one. SavePhoto writes
' the kept image to SavePath joined with SavaFileName.
Imports System.IO
Imports System.Drawing
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db

Namespace data_transfer
    Public Class PeoplePhotoExport
        Private SavaFileNameValue As String = String.Empty
        Private ImageBmpVal As Bitmap = Nothing
        Private SavaPathValue As String = String.Empty
        ''' <summary>
        ''' Evaluated when the instance is created; change Path before the first GetImageBmp(uid)
        ''' call to use a different template.
        ''' </summary>
        Private PathValue As String = Current.Application("ApplicationPath") & "image/EcardTemplete.jpg"

        ''' <summary>
        ''' 取得照片
        ''' </summary>
        ''' <param name="byteImage"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetImageBmp(ByVal byteImage() As Byte) As Bitmap
            ' A kept image takes priority over the argument, so passing new bytes to an instance
            ' that already holds a bitmap has no effect.
            If Me.ImageBmpVal IsNot Nothing Then
                Return Me.ImageBmpVal
            End If

            ' With no bytes and no kept image, this returns Nothing.
            If byteImage Is Nothing Then
                Return Me.ImageBmpVal
            End If

            If Not byteImage Is Nothing Then
                '' 加載人員照片
                Dim myMemoryStream As New MemoryStream(byteImage)
                Me.ImageBmpVal = New Bitmap(myMemoryStream)
            End If

            Return Me.ImageBmpVal
        End Function

        ''' <summary>
        ''' 取得照片
        ''' </summary>
        ''' <param name="uid"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetImageBmp(ByVal uid As Integer) As Bitmap
            If Me.ImageBmpVal IsNot Nothing Then
                Return Me.ImageBmpVal
            End If

            ' The template is loaded first, so a bitmap is returned even when the person has no
            ' stored photo or uid is negative.
            Me.ImageBmpVal = New Bitmap(Me.Path)

            ' A negative uid skips the database and keeps the template.
            If uid >= 0 Then
                Dim db As GenericDb = GenericDb.GetDbInstance()
                db.NewCommand("WELVALIA")
                db.CommandType = CommandType.StoredProcedure
                db.CommandText = "[WELVALIA.humanly.personnel_photo_1]"
                db.ParametersAdd("@__uid", uid)

                Dim dt As DataTable = db.GetDataTable("")
                If dt.Rows.Count > 0 Then
                    ' Only the first returned row is used, and its photo column must hold the
                    ' image bytes.
                    Dim image() As Byte = CType(dt.Rows(0)("photo"), Byte())
                    Dim myMemoryStream As New MemoryStream(image)

                    Dim photoBmp As New Bitmap(myMemoryStream)
                    ' The template is released before the photo takes its place in the field.
                    Me.ImageBmpVal.Dispose()
                    Me.ImageBmpVal = photoBmp
                End If
            End If

            Return Me.ImageBmpVal
        End Function

        ''' <summary>
        ''' 儲存圖片
        ''' </summary>
        ''' <returns>True成功     False失敗</returns>
        ''' <remarks></remarks>
        Public Function SavePhoto() As Boolean
            ' Returns False when neither overload has produced an image.
            If Me.ImageBmpVal Is Nothing Then
                Return False
            Else
                EZFn.Write(Me.SavePath & Me.SavaFileName)
                ' The two parts are joined with no separator, so SavePath must end with its own
                ' path separator.
                Me.ImageBmpVal.Save(Me.SavePath & Me.SavaFileName)
            End If

            Return True
        End Function

        ''' <summary>
        ''' 來源路徑
        ''' </summary>
        ''' <remarks></remarks>
        Public Property Path() As String
            Get
                Return PathValue
            End Get
            Set(ByVal value As String)
                PathValue = value
            End Set
        End Property

        ''' <summary>
        ''' 儲存路徑
        ''' </summary>
        ''' <remarks></remarks>
        Public Property SavePath() As String
            Get
                Return SavaPathValue
            End Get
            Set(ByVal value As String)
                SavaPathValue = value
            End Set
        End Property

        ''' <summary>
        ''' 儲存檔案
        ''' </summary>
        ''' <remarks></remarks>
        Public Property SavaFileName() As String
            Get
                Return SavaFileNameValue
            End Get
            Set(ByVal value As String)
                SavaFileNameValue = value
            End Set
        End Property
    End Class
End Namespace
