Imports LumenWorks.Framework.IO.Csv

Namespace data_transfer.SalaryDataUpload
    ''' <summary>
    ''' Every field is a String, so an instance can be serialized with no custom handling, and all
    ''' values stay text, including the computed money.
    ''' </summary>
    <Serializable()> _
Public Class SalaryDataUploadFileItem
        ''' <summary>
        ''' Each field stays Nothing when its column cannot be read, and the getters below turn that
        ''' Nothing into the placeholder text.
        ''' </summary>
        Private id As String
        Private salary As String
        Private pro As String
        Private manage As String
        Private point As String
        ''' <summary>
        ''' money is never read from the CSV. Init computes it from salary, pro and manage after
        ''' those three have been cleaned.
        ''' </summary>
        Private money As String
        Private pay As String
        Private crkcode As String

        ''' <summary>
        ''' The reader must already be positioned on a data row. Each remaining argument is the
        ''' column name whose cell goes into the matching field, and the values are copied once
        ''' here, so later reads on the reader do not change this item.
        ''' </summary>
        Sub New(ByVal doc As CsvReader, ByVal idtype As String, ByVal salarytype As String, ByVal protype As String, ByVal managetype As String, ByVal pointtype As String, ByVal paytype As String, ByVal crkcodetype As String)
            Init(doc, idtype, salarytype, protype, managetype, pointtype, paytype, crkcodetype)
        End Sub

        Protected Sub Init(ByVal doc As CsvReader, ByVal idtype As String, ByVal salarytype As String, ByVal protype As String, ByVal managetype As String, ByVal pointtype As String, ByVal paytype As String, ByVal crkcodetype As String)

            ' Each column is read in its own Try, so one missing column does not stop the others.
            Try
                ' Trim runs before DeMark, so only spaces outside the marks are removed: " $30,000
                ' " becomes "30000", but "$ 30" becomes " 30", keeping the space that followed the
                ' dollar sign.
                id = Me.DeMark(doc(idtype).Trim())
            Catch ex As Exception

            End Try
            Try
                salary = Me.DeMark(doc(salarytype).Trim())
            Catch ex As Exception

            End Try
            Try
                pro = Me.DeMark(doc(protype).Trim())
            Catch ex As Exception

            End Try
            Try
                manage = Me.DeMark(doc(managetype).Trim())
            Catch ex As Exception

            End Try
            Try
                point = Me.DeMark(doc(pointtype).Trim())
            Catch ex As Exception

            End Try
            Try
                pay = Me.DeMark(doc(paytype).Trim())
            Catch ex As Exception

            End Try
            Try
                crkcode = Me.DeMark(doc(crkcodetype).Trim())
            Catch ex As Exception

            End Try
            ' This step must stay after the reads above because it parses the cleaned salary, pro
            ' and manage text. Thanks to DeMark, a cell such as "30,000" still parses. If the
            ' integer sum grows too large for Integer, the exception is caught and money also
            ' stays Nothing.
            Try
                ' money is (salary + pro + manage) / 240, truncated toward zero. For example,
                ' 30000 + 2000 + 4000 = 36000, and 36000 / 240 = 150. 30100 + 0 + 0 gives 125.41,
                ' truncated to 125. Text CInt can't convert, such as empty text, leaves money
                ' Nothing.
                money = Fix((CInt(salary) + CInt(pro) + CInt(manage)) / 240).ToString
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' 獲得ID列
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetID() As String
            Get
                ' The getters return "無資料" only for Nothing. An empty cell gives empty text, not
                ' the placeholder.
                If id Is Nothing Then
                    Return "無資料"
                Else
                    Return id
                End If
            End Get

        End Property

        ''' <summary>
        ''' 獲得月薪列
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetSalary() As String
            Get
                ' Same rule as GetID: only a missing value gives the placeholder, so a caller
                ' cannot tell an unreadable column from one whose cell really holds that text.
                If salary Is Nothing Then
                    Return "無資料"
                Else
                    Return salary
                End If
            End Get
        End Property

        ''' <summary>
        ''' 獲得三節獎列
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetPro() As String
            Get
                If pro Is Nothing Then
                    Return "無資料"
                Else
                    Return pro
                End If
            End Get
        End Property

        ''' <summary>
        ''' 獲得職務加給
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetManage() As String
            Get
                If manage Is Nothing Then
                    Return "無資料"
                Else
                    Return manage
                End If
            End Get
        End Property

        ''' <summary>
        ''' 獲得編制職務點數
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetPoint() As String
            Get
                If point Is Nothing Then
                    Return "無資料"
                Else
                    Return point
                End If
            End Get
        End Property

        ''' <summary>
        ''' 獲得津貼金額
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property GetMoney() As String
            Get
                ' A placeholder here can mean that salary, pro or manage was missing or was not a
                ' whole number, not only that the column was absent.
                If money Is Nothing Then
                    Return "無資料"
                Else
                    Return money
                End If
            End Get
        End Property

        ''' <summary>
        ''' pay and crkcode follow the same Nothing-to-placeholder rule as the documented getters
        ''' above.
        ''' </summary>
        Public ReadOnly Property GetPay() As String
            Get
                If pay Is Nothing Then
                    Return "無資料"
                Else
                    Return pay
                End If

            End Get
        End Property

        Public ReadOnly Property GetCrkCode() As String
            Get
                If crkcode Is Nothing Then
                    Return "無資料"
                Else
                    Return crkcode
                End If
            End Get
        End Property


        ''' <summary>
        ''' 去除最常用的符號 ,;$
        ''' </summary>
        ''' <param name="temp"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public ReadOnly Property DeMark(ByVal temp As String) As String
            Get
                ' Because this is the Default property, indexing an instance with a string, as in
                ' item("$1,200"), returns "1200" and does not look up a field.
                Dim siqn() As String = {",", ";", "$"}

                ' Each mark is removed everywhere it appears, not only at the ends, so "1;2$3"
                ' becomes "123".
                For i As Integer = 0 To siqn.Length - 1
                    temp = temp.Replace(siqn(i), "")
                Next

                Return temp
            End Get
        End Property

    End Class
End Namespace
