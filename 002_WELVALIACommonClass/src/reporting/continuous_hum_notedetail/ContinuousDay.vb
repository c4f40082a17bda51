' Collects detail rows for one user on one date: the first row fixes Uid, Dated and the day's
' minute quota, and each added row adds its Total and records its note id once. ContinuousObj uses
' IsConform to decide whether a row joins the current day, and IsFullDay to check the summed
' minutes against the quota.
Imports WELVALIA.CommonClass.Utility

Namespace reporting.continuous_hum_notedetail
    Public Class ContinuousDay
        Private arr As ArrayList
        Private total As Integer

        Public Uid As Integer
        Public Dated As Date
        Private DayMins As Integer

        Public Function ContainsNoteId(ByVal noteId As Integer) As Boolean
            If arr.Contains(noteId) Then
                Return True
            End If
            Return False
        End Function

        Public ReadOnly Property NoteidList() As ArrayList
            Get
                Return arr
            End Get
        End Property

        Public ReadOnly Property InnerXml() As String
            Get
                ' Produces one param element per stored note id, with the id as a noteid
                ' attribute.
                Dim xml As New XmlParameter("root")
                For Each noteId As Integer In arr
                    xml.AddParam()
                    xml.AddParamValue("noteid", noteId.ToString, XmlParameterElementMode.Attribute)
                Next
                Return xml.InnerXml
            End Get
        End Property

        Public Sub New(ByVal row As IDetail)
            Me.Uid = row.Uid
            Me.Dated = row.Dated
            Me.DayMins = row.DayMins
            arr = New ArrayList
            total = 0
            Me.AddRow(row)
        End Sub

        Public Sub AddRow(ByVal row As IDetail)
            total += row.Total
            ' A note id repeated across rows is stored once, while its Total is still added each
            ' time.
            If Not arr.Contains(row.NoteId) Then
                arr.Add(row.NoteId)
            End If
        End Sub

        Public Function IsFullDay() As Boolean
            ' Example: DayMins 480 with rows of 240 and 240 gives total 480, which counts as full;
            ' 240 and 200 does not.
            If Me.total >= DayMins Then
                Return True
            End If
            Return False
        End Function

        Public Function IsConform(ByVal inRow As IDetail) As Boolean
            If inRow.Uid = Uid Then
                If inRow.Dated = Dated Then
                    Return True
                End If
            End If
            Return False
        End Function

        Public Function NextWorkDate() As Date
            Dim dt As Date = Dated
            ' Steps forward at least one day, then keeps going while Isvacation is true for this
            ' user, so the result is the next non-vacation date.
            Do
                dt = dt.AddDays(1)
            Loop While humanly.HumanlyUtility.Isvacation(Uid, dt)
            Return dt
        End Function

        Public Function NextDate() As Date
            Return Dated.AddDays(1)
        End Function
    End Class
End Namespace
