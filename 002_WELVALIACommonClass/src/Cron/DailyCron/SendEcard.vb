' Sends pending e-card notification mails, drawing each card as a JPEG and embedding it in a mail
' built from a template. SendEcard reads the receiver rows and passes each one to SendOut, which
' chooses one or more locales for the receiver address. For each locale, SendMail loads the card
' row, fills that locale's StringTemplate, draws the picture through GetEcardBmp and sends the
' mail, then records the outcome with UpdateEcardDetailStatus. GetEcardBmp lays out one of four
' templates on a 480 by 640 canvas, using GetTheLengthStringFromMixString to wrap the body and
' GetTheStringLenFromMixString to place the sender. Both helpers count a character whose ANSI code
' has two hex digits as half width. Every database call goes through a stored procedure on the
' ECARD connection.
Imports System.Drawing
Imports Antlr.StringTemplate

Namespace Cron.DailyCron
    ''' <summary>
    ''' The class holds no fields, and every call builds its own database command, so no state
    ''' carries over between calls or between cards.
    ''' </summary>
    Public Class SendEcard
        ''' <summary>
        ''' Each receiver row runs inside its own Try, so a card that fails is marked with status 2
        ''' and the loop goes on to the next row instead of ending the run.
        ''' </summary>
        Public Sub SendEcard()

            ' Each row must carry ecdsd_receiveMail and ecdsd_id. An empty table means nothing is
            ' sent and no status is written.
            Dim dtEcardMainReceiver As DataTable = GetEcardReceiver()
            For i As Integer = 0 To dtEcardMainReceiver.Rows.Count - 1
                Try
                    ' The mail column arrives as Object and is converted implicitly to the String
                    ' parameter, so a DBNull mail address throws here and falls into the Catch.
                    SendOut(dtEcardMainReceiver.Rows(i).Item("ecdsd_receiveMail"), CInt(dtEcardMainReceiver.Rows(i).Item("ecdsd_id")))
                Catch ex As Exception
                    UpdateEcardDetailStatus(2, CInt(dtEcardMainReceiver.Rows(i).Item("ecdsd_id")))
                End Try
            Next
        End Sub
        '總寄送信件func
        Public Sub SendOut(ByVal mail As String, ByVal EcardDetailId As Integer)

            ' Each row of this lookup produces one mail, and its language column goes straight to
            ' the template loader as the locale.
            Dim dtLocale As DataTable = WELVALIA.CommonClass.PeopleLdap.PeopleLdapUtility.GetReceiverLanguageByMail(mail)
            If dtLocale.Rows.Count > 0 Then
                ' With several language rows the same card is sent once per row, and each SendMail
                ' overwrites the status, so the last send decides it. For example, a first send
                ' that succeeds (1) followed by a failed one (2) leaves 2. An exception in one
                ' pass skips the remaining passes.
                For j As Integer = 0 To dtLocale.Rows.Count - 1
                    Call SendMail(mail, dtLocale.Rows(j).Item("language"), EcardDetailId)
                Next
            Else
                ' When no language is on record, an empty locale is passed on to GetEmailTemplate
                ' unchanged.
                Call SendMail(mail, "", EcardDetailId)
            End If
        End Sub


        ''' <summary>
        ''' Writes the status code for one detail row through procedure SendEcard_3 and returns the
        ''' procedure's scalar converted with CInt. The callers in this class ignore that value and
        ''' only ever pass 1 or 2.
        ''' </summary>
        Function UpdateEcardDetailStatus(ByVal Status As Integer, ByVal Id As Integer) As Integer

            Dim gdb As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance '連接主資料庫
            gdb.NewCommand("ECARD") '設定資料庫屬性                
            gdb.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.SendEcard_3]" '設定sql指令或函數
            gdb.ParametersAdd("@_ecdsd_status", Status) '設定輸入參數            
            gdb.ParametersAdd("@_ecdsd_id", Id) '設定輸入參數   
            gdb.CommandType = CommandType.StoredProcedure '設定sql種類
            Return CInt(gdb.ExecuteScalar())
        End Function

        ''' <summary>
        ''' Builds and sends one mail for a single detail id in one locale. Only row 0 of the card
        ''' lookup is read, so any further rows are ignored.
        ''' </summary>
        Public Sub SendMail(ByVal email As String, ByVal send_locale As String, ByVal EcardDetailId As Integer)
            ' This row supplies the sender name, subject, image id, pattern id, receiver, body
            ' text, sender label and body font size used below.
            Dim dtEcard As DataTable = GetEcardDataTableByEcdsdId(EcardDetailId)

            'locale
            Dim templateEcard As StringTemplate = GetEmailTemplate(send_locale)
            ' Reset clears the template's attributes before the two values below are set.
            templateEcard.Reset()
            templateEcard.SetAttribute("SystemUrl", WELVALIA.CommonClass.Param.Current.SystemUrl)
            templateEcard.SetAttribute("Nominal", dtEcard.Rows(0).Item("ecdsm_sendName"))

            ' A template size of 1 keeps the full 480 by 640 picture. The fixed JPEG under
            ' ApplicationPath is the fallback picture when no stored file is found for the image
            ' id, and bodyFontSize sets both the body font and the line widths.
            Dim ecardimage As Bitmap = GetEcardBmp(CInt(dtEcard.Rows(0).Item("ecdsm_imageId")), CInt(dtEcard.Rows(0).Item("ecdsm_patternId")), 1, dtEcard.Rows(0).Item("ecdsm_receiver"), dtEcard.Rows(0).Item("ecdsm_content"), dtEcard.Rows(0).Item("ecdsm_sender"), WELVALIA.CommonClass.Param.Current.Application("ApplicationPath") & "image/EcardTemplete.jpg", dtEcard.Rows(0).Item("ecdsm_bodyFontSize"))
            Dim ms As New System.IO.MemoryStream
            ecardimage.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
            ecardimage.Dispose()
            ' Save leaves ms positioned at its end, so the bytes are copied into a new stream that
            ' starts at position 0 for the attachment. The bitmap is already disposed by then
            ' because only its bytes are needed.
            Dim bytes As Byte() = ms.ToArray()
            Dim stream As New System.IO.MemoryStream(bytes)

            Dim msl As New WELVALIA.CommonClass.Utility.Mail.MailSender(True)
            msl.SetFrom(WELVALIA.CommonClass.Param.Current.PersonnelName, WELVALIA.CommonClass.Param.Current.PersonnelEmail)
            msl.AddSendTo(email)
            ' The subject is the card's own subject with a fixed bracketed prefix in front.
            msl.Subject = "[賀卡通知] " & dtEcard.Rows(0).Item("ecdsm_subject")
            msl.MailBody = templateEcard.ToString()
            ' The JPEG is attached as a linked resource under the id ecard, with content type
            ' image/jpeg.
            msl.AddLinkResource(stream, "image/jpeg", "ecard")

            ' Only sending is guarded. Status 1 means sent and 2 means failed, and a Send that
            ' throws also counts as failed. An error before this point escapes, such as an empty
            ' data table or a drawing failure; the caller then marks this card as failed and
            ' goes on with the next one.
            Try
                If msl.Send() Then
                    UpdateEcardDetailStatus(1, EcardDetailId)
                Else
                    UpdateEcardDetailStatus(2, EcardDetailId)
                End If
            Catch ex As Exception
                UpdateEcardDetailStatus(2, EcardDetailId)
            End Try
        End Sub


        ''' <summary>
        ''' Loads template EcardNotify_email from the Ecard/Resource folder under ApplicationPath,
        ''' passing the locale exactly as received, even when it is empty.
        ''' </summary>
        Private Function GetEmailTemplate(ByVal locale As String) As StringTemplate
            Return WELVALIA.CommonClass.Utility.StringTemplated.FromFile(WELVALIA.CommonClass.Param.Current.Application("ApplicationPath") & "Ecard/Resource", "EcardNotify_email", locale)
        End Function

        Public Function GetEcardDataTableByEcdsdId(ByVal EcdsdId As Integer) As Data.DataTable
            Dim gdb As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance '連接主資料庫
            gdb.NewCommand("ECARD") '設定資料庫屬性                
            gdb.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.SendEcard_1]" '設定sql指令或函數
            ' This parameter name has two underscores, unlike @_ecdsd_id in
            ' UpdateEcardDetailStatus, and each name must match its own procedure.
            gdb.ParametersAdd("@__ecdsd_id", EcdsdId) '設定輸入參數            
            gdb.CommandType = CommandType.StoredProcedure '設定sql種類
            Return gdb.GetDataTable("")

        End Function

        Public Function GetEcardReceiver() As Data.DataTable
            Dim gdb As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance '連接主資料庫
            gdb.NewCommand("ECARD") '設定資料庫屬性                
            ' The procedure takes no parameters, so which detail rows count as pending is decided
            ' entirely inside SendEcard_2.
            gdb.CommandText = "[WELVALIA.CommonClass.Cron.DailyCron.SendEcard_2]" '設定sql指令或函數
            gdb.CommandType = CommandType.StoredProcedure '設定sql種類
            Return gdb.GetDataTable("")
        End Function


#Region "Bitmap"
        '載入圖片
        Public Shared Function GetEcardBmp(ByVal cardId As Integer, ByVal template As Integer, ByVal templatesize As Integer, ByVal receiver As String, ByVal content As String, ByVal cardsender As String, ByVal path As String, Optional ByVal fontSize As Integer = 14) As Bitmap

            ' The canvas size is fixed, and every template coordinate below assumes 480 by 640.
            ' The templatesize argument only scales the finished picture.
            Dim width As Integer = 480
            Dim height As Integer = 640
            Dim img As New Bitmap(width, height)
            Dim g As Graphics = Graphics.FromImage(img)
            ' The file at path is always opened first, so it must exist even when a stored image
            ' replaces it below.
            Dim loadimg As New Bitmap(path)
            Dim fontone As Font
            Dim fonttwo As Font
            Dim fontthree As Font

            Dim tmpX As Integer
            Dim tmpY As Integer
            Dim fontHeight As Integer
            Dim fontTitleWith As Integer
            Dim fontDearWith As Integer
            ' A negative cardId skips the lookup and keeps the file picture. Otherwise the stored
            ' file for that id replaces it when a row comes back, and the file bitmap is disposed
            ' before the swap.
            If (cardId >= 0) Then
                Dim gdb As WELVALIA.CommonClass.Db.GenericDb = WELVALIA.CommonClass.Db.GenericDb.GetDbInstance()
                gdb.NewCommand("ECARD")
                gdb.CommandType = CommandType.StoredProcedure
                gdb.CommandText = "[WELVALIA.CommonControl.Ecard.ImageManagement.MidResizeImageFileDownload_1]"
                gdb.ParametersAdd("@__ecdid_id", cardId)
                Dim dt As DataTable = gdb.GetDataTable("")
                If dt.Rows.Count > 0 Then
                    Dim mybinary As Byte() = dt.Rows(0).Item("ecdif_file")
                    Dim stream As New System.IO.MemoryStream(mybinary)
                    loadimg.Dispose()
                    loadimg = New Bitmap(stream)
                End If
            End If

            ' In VB, / is floating-point division and the assignment rounds to Integer, so the
            ' widths shrink as the font grows. fontSize 12 gives tmpY 23, fontTitleWith 13 and
            ' fontDearWith 25, while fontSize 14 gives 20, 11 and 21 (for example, 23 × 12/14 =
            ' 19.71 rounds to 20). A fontSize of 0 makes 12/0 infinite, and the conversion throws
            ' an OverflowException.
            tmpX = 21 * (12 / fontSize)
            tmpY = 23 * (12 / fontSize)
            fontHeight = 11 * (12 / fontSize)
            fontTitleWith = 13 * (12 / fontSize)
            fontDearWith = 25 * (12 / fontSize)

            ' fontone and fontthree stay at 14 bold for the receiver and sender whatever fontSize
            ' is. Only the body font, fonttwo, follows fontSize.
            fontone = New Font("標楷體", 14, FontStyle.Bold)
            fonttwo = New Font("標楷體", fontSize, FontStyle.Regular)
            fontthree = New Font("標楷體", 14, FontStyle.Bold)


            ' endWidth is the vertical step between body lines, so line n is drawn at the starting
            ' Y plus 30 × n.
            Dim endWidth As Integer = 30

            ' template selects the layout. Any value other than 0 to 3 draws nothing, leaving the
            ' canvas blank.
            Select Case template
                '橫式排列範本一 ok
                Case 0

                    g.FillRectangle(Brushes.White, 0, 0, width, height)
                    ' Centres the picture on the point (240, 160). A 300 by 200 image lands at
                    ' (90, 60), and an image larger than the canvas gets negative offsets and is
                    ' cropped.
                    g.DrawImage(loadimg, (width \ 2) - CInt(loadimg.Width / 2), (height \ 4) - CInt(loadimg.Height / 2))

                    '******************************收件人*******************************
                    If (receiver.Length > 0) Then
                        ' A non-empty receiver gets a "Dear " prefix, and an empty one shows a
                        ' fixed label at the same point.
                        g.DrawString("Dear " & receiver, fontone, Brushes.Black, New Point(20, 320))

                    Else
                        g.DrawString("收件人", fontone, Brushes.Black, New Point(20, 320))
                    End If
                    '******************************收件人*******************************
                    If (content.Length > 0) Then
                        Dim tmpIndexY As Integer = 380 '開始下第一行的Y座標
                        Dim tmpindex_x As Integer = 40 '第一行的X座標
                        Dim tmpIndex As Integer = 0 '已寫入行數
                        While Len(content) > 0
                            ' tmpY serves as the line width in width units. With a width of 20, a
                            ' line holds 19 full-width characters or 39 single-byte ones before it
                            ' wraps.
                            Dim theStringAndLastString As ArrayList = GetTheLengthStringFromMixString(content, tmpY)
                            Dim thestring As String = theStringAndLastString(0)

                            g.DrawString(thestring, fonttwo, Brushes.Black, New Point(tmpindex_x, tmpIndexY + tmpIndex * endWidth))
                            ' The loop ends when the remainder is empty. Each pass must take at
                            ' least one character, which holds whenever the width is at least 2.
                            content = theStringAndLastString(1)
                            tmpIndex += 1
                        End While

                        '******************************賀卡內文*******************************
                    Else
                        ' When the body is empty, four dotted guide lines spaced 60 pixels apart
                        ' take the place of the text.
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 380))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 440))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 500))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 560))

                    End If

                    '****************************** 賀卡邊的訊息*******************************

                    If (cardsender.Length > 0) Then
                        ' The sender is placed so that it ends near x 444, at 18 pixels per width
                        ' unit. A name of three full-width characters has width 3 and starts at
                        ' 390, the same X as the fixed sender label.
                        g.DrawString(cardsender, fontthree, Brushes.Black, New Point(444 - (18 * GetTheStringLenFromMixString(cardsender)), 590))
                    Else
                        g.DrawString("寄件人", fontthree, Brushes.Black, New Point(390, 590))
                    End If

                    '******************************賀卡邊的訊息 end *******************************

                    '橫式排列範本二  ok
                Case 1


                    g.FillRectangle(Brushes.White, 0, 0, width, height)
                    ' From template 1 onward, white pixels in the picture are made transparent
                    ' before it is drawn on the white canvas.
                    loadimg.MakeTransparent(Color.White)
                    ' The picture is centred on (240, 480) in the lower half, while the receiver
                    ' and body move to the top.
                    g.DrawImage(loadimg, (width \ 2) - CInt(loadimg.Width / 2), (height * 3 \ 4) - CInt(loadimg.Height / 2))
                    '******************************收件人*******************************
                    If (receiver.Length > 0) Then
                        g.DrawString("Dear " & receiver, fontone, Brushes.Black, New Point(20, 40))
                    Else
                        g.DrawString("收件人", fontone, Brushes.Black, New Point(20, 40))
                    End If

                    '******************************收件人*******************************

                    If (content.Length > 0) Then


                        Dim tmpIndexY As Integer = 90 '開始下第一行的Y座標
                        Dim tmpindex_x As Integer = 40 '第一行的X座標
                        Dim tmpIndex As Integer = 0 '已寫入行數
                        While Len(content) > 0
                            Dim theStringAndLastString As ArrayList = GetTheLengthStringFromMixString(content, tmpY)
                            Dim thestring As String = theStringAndLastString(0)

                            g.DrawString(thestring, fonttwo, Brushes.Black, New Point(tmpindex_x, tmpIndexY + tmpIndex * endWidth))
                            content = theStringAndLastString(1)

                            tmpIndex += 1
                        End While

                        '******************************賀卡內文*******************************
                    Else
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 100))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 160))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 220))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ ", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(60, 280))
                    End If

                    '****************************** 賀卡邊的訊息*******************************

                    If (cardsender.Length > 0) Then
                        ' Sender placement matches template 0 but sits at Y 310, below the body.
                        g.DrawString(cardsender, fontthree, Brushes.Black, New Point(444 - (18 * GetTheStringLenFromMixString(cardsender)), 310))
                    Else
                        g.DrawString("寄件人", fontthree, Brushes.Black, New Point(390, 310))
                    End If

                    '******************************賀卡邊的訊息 end *******************************


                    '橫式排列範本三 ok
                Case 2
                    g.FillRectangle(Brushes.White, 0, 0, width, height)
                    loadimg.MakeTransparent(Color.White)
                    ' Template 2 centres the picture on (120, 160) at the top left, and the
                    ' receiver and body start at x 240 beside it.
                    g.DrawImage(loadimg, (width \ 4) - CInt(loadimg.Width / 2), (height \ 4) - CInt(loadimg.Height / 2))

                    '******************************收件人*******************************

                    If (receiver.Length > 0) Then
                        g.DrawString("Dear " & receiver, fontone, Brushes.Black, New Point(240, 50))
                    Else
                        g.DrawString("收件人", fontone, Brushes.Black, New Point(240, 50))
                    End If

                    '******************************收件人*******************************

                    If (content.Length > 0) Then
                        Dim tmpIndexY As Integer = 110 '開始下第一行的Y座標
                        Dim tmpindex_x As Integer = 240 '第一行的X座標
                        Dim tmpMinus_index_x As Integer = 200
                        Dim tmpIndex As Integer = 0 '已寫入行數
                        While Len(content) > 0
                            Dim theStringAndLastString As ArrayList
                            Dim thestring As String
                            Dim theX As Integer
                            Dim theLength As Integer
                            ' The first seven lines (tmpIndex 0 to 6) sit beside the picture at x
                            ' 240 with the narrow width fontTitleWith. From the eighth line on,
                            ' text runs below the picture at x 40 (240 minus 200) with the wider
                            ' fontDearWith.
                            If tmpIndex < 7 Then
                                theLength = fontTitleWith
                                theX = tmpindex_x
                            Else
                                theLength = fontDearWith
                                theX = tmpindex_x - tmpMinus_index_x
                            End If
                            theStringAndLastString = GetTheLengthStringFromMixString(content, theLength)
                            thestring = theStringAndLastString(0)

                            g.DrawString(thestring, fonttwo, Brushes.Black, New Point(theX, tmpIndexY + tmpIndex * endWidth))
                            content = theStringAndLastString(1)

                            tmpIndex += 1
                        End While

                        '******************************賀卡內文*******************************
                    Else

                        ' The guide lines follow the text layout: three short ones beside the
                        ' picture, then five long ones across the page.
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(240, 120))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(240, 180))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(240, 240))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 320))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 380))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 440))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 500))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 560))

                    End If

                    '****************************** 賀卡邊的訊息*******************************

                    If (cardsender.Length > 0) Then
                        g.DrawString(cardsender, fontthree, Brushes.Black, New Point(444 - (18 * GetTheStringLenFromMixString(cardsender)), 590))
                    Else
                        g.DrawString("寄件人", fontthree, Brushes.Black, New Point(390, 590))
                    End If

                    '******************************賀卡邊的訊息 end *******************************

                    '直式排列範本四 ok
                Case 3
                    g.FillRectangle(Brushes.White, 0, 0, width, height)
                    loadimg.MakeTransparent(Color.White)
                    ' Template 3 centres the picture on (360, 160) at the top right, so the text
                    ' starts at the left.
                    g.DrawImage(loadimg, (width * 3 \ 4) - CInt(loadimg.Width / 2), (height \ 4) - CInt(loadimg.Height / 2))

                    '******************************收件人******************************* 


                    If (receiver.Length > 0) Then
                        g.DrawString("Dear " & receiver, fontone, Brushes.Black, New Point(30, 50))
                    Else
                        g.DrawString("收件人", fontone, Brushes.Black, New Point(30, 50))
                    End If

                    '******************************收件人*******************************

                    If (content.Length > 0) Then
                        Dim tmpIndexY As Integer = 110 '開始下第一行的Y座標
                        Dim tmpindex_x As Integer = 40 '第一行的X座標
                        ' An offset of 0 keeps every line at x 40, so after seven lines only the
                        ' width changes, from fontTitleWith to fontDearWith.
                        Dim tmpMinus_index_x As Integer = 0
                        Dim tmpIndex As Integer = 0 '已寫入行數
                        While Len(content) > 0
                            Dim theStringAndLastString As ArrayList
                            Dim thestring As String
                            Dim theX As Integer
                            Dim theLength As Integer
                            If tmpIndex < 7 Then
                                theLength = fontTitleWith
                                theX = tmpindex_x
                            Else
                                theLength = fontDearWith
                                theX = tmpindex_x - tmpMinus_index_x
                            End If
                            theStringAndLastString = GetTheLengthStringFromMixString(content, theLength)
                            thestring = theStringAndLastString(0)

                            g.DrawString(thestring, fonttwo, Brushes.Black, New Point(theX, tmpIndexY + tmpIndex * endWidth))
                            content = theStringAndLastString(1)

                            tmpIndex += 1
                        End While

                        '******************************賀卡內文*******************************
                    Else
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 120))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 180))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 240))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 320))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 380))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 440))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 500))
                        g.DrawString("_ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _ _", New Font("arial", 12, FontStyle.Bold), Brushes.Black, New Point(30, 560))

                    End If


                    '****************************** 賀卡邊的訊息*******************************


                    If (cardsender.Length > 0) Then
                        g.DrawString(cardsender, fontthree, Brushes.Black, New Point(444 - (18 * GetTheStringLenFromMixString(cardsender)), 590))
                    Else
                        g.DrawString("寄件人", fontthree, Brushes.Black, New Point(390, 590))
                    End If

                    '******************************賀卡邊的訊息 end *******************************


            End Select

            ' The graphics object, the three fonts and the source picture are released once
            ' drawing is done, and only img is still needed.
            g.Dispose()
            fontone.Dispose()
            fonttwo.Dispose()
            fontthree.Dispose()
            loadimg.Dispose()
            ' canvas keeps a reference to the drawn bitmap so it can be disposed after the scaled
            ' copy is made.
            Dim canvas As Bitmap = img
            ' templatesize 4 gives 120 by 160 and 2 gives 240 by 320. Any other value, including
            ' the 1 that SendMail passes, gives a full-size copy.
            Select Case templatesize
                Case 4
                    img = New Bitmap(img, width \ 4, height \ 4)
                Case 2
                    img = New Bitmap(img, width \ 2, height \ 2)
                Case Else
                    img = New Bitmap(img, width \ 1, height \ 1)
            End Select
            canvas.Dispose()

            Return img
        End Function

        '取字串function
        Public Shared Function GetTheLengthStringFromMixString(ByVal MixedString As String, ByVal TheLength As Integer) As ArrayList
            ' Splits MixedString into a head that fits within TheLength width units and the rest,
            ' returned as a two-item ArrayList of head then remainder. Callers draw the head and
            ' loop on the remainder.
            Dim startindex As Integer
            Dim length As Single
            Dim arrStrings As New ArrayList

            '判斷字串、指定長度是否為空
            If MixedString = "" Or TheLength <= 0 Then
                ' Empty text, or a width of 0 or less, returns two empty strings, so a caller's
                ' loop sees an empty remainder and stops.
                arrStrings.Add("")
                arrStrings.Add("")
                Return arrStrings
            End If
            '判斷 MixedString的確有 \r\n存在並且TheLength大於 \r\n的位置
            If InStr(MixedString, vbCrLf) > 0 And _
                InStr(MixedString, vbCrLf) <= TheLength Then

                ' A CRLF within the first TheLength character positions ends the line there, and
                ' this check counts characters, not width units. InStr is 1-based, so Left keeps
                ' the carriage return as the head's last character, and the remainder starts after
                ' both break characters.
                arrStrings.Add(Left(MixedString, InStr(MixedString, vbCrLf)))
                arrStrings.Add(Mid(MixedString, InStr(MixedString, vbCrLf) + vbCrLf.Length))
                Return arrStrings
            End If

            Dim arrMixed() As Char
            Dim TheChar As Char

            length = 0.0         '由於英文字母所佔的長度為中文字的一半，所以length有可能是整數亦有可能是1.5倍的整數
            startindex = 0

            ' Asc gives each character's code in the current ANSI code page. A code from 16 to 255
            ' has two hex digits and counts 0.5, while double-byte codes and control characters
            ' below 16 count 1.
            arrMixed = MixedString.ToCharArray
            For Each TheChar In arrMixed
                If Hex(Asc(TheChar)).Length = 2 Then
                    length += 0.5
                Else
                    length += 1
                End If
                ' A character is kept only if another half unit would still fit. With TheLength
                ' 20, a full-width run stops after 19 characters (19.5 ≤ 20, but 20.5 > 20), and a
                ' single-byte run stops after 39.
                If length + 0.5 <= TheLength Then
                    startindex += 1
                Else
                    Exit For
                End If
            Next
            ' startindex is a character count, so Left takes the head and Mid from startindex + 1
            ' takes the rest. If the first character does not fit, the head is empty and the
            ' remainder is the whole string.
            arrStrings.Add(Left(MixedString, startindex))    '將startindex當成長度，取出需要的字串
            arrStrings.Add(Mid(MixedString, startindex + 1))

            Return arrStrings
        End Function

        '取字串長度function
        Public Shared Function GetTheStringLenFromMixString(ByVal MixedString As String) As Integer
            ' Sums the same character widths as the wrapping function, but without a limit. Return
            ' converts the Single to Integer with banker's rounding, so "AB" gives 1, "ABC" (1.5)
            ' gives 2 and "ABCDE" (2.5) gives 2.
            Try
                Dim length As Single

                If MixedString = "" Then
                    Return 0
                End If


                Dim arrMixed() As Char
                Dim TheChar As Char

                length = 0.0         '由於英文字母所佔的長度為中文字的一半，所以length有可能是整數亦有可能是1.5倍的整數

                arrMixed = MixedString.ToCharArray
                For Each TheChar In arrMixed
                    If Hex(Asc(TheChar)).Length = 2 Then
                        length += 0.5
                    Else
                        length += 1
                    End If

                Next

                Return length

            Catch ex As Exception
                ' Any error is rethrown as a plain Exception whose message starts with "HalfWay,
                ' ", so the original exception type is lost.
                Throw New Exception("HalfWay, " & ex.Message)
            End Try
        End Function
#End Region
    End Class

End Namespace
