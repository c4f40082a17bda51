' Replaces all of an applicant's default-sign settings with one vacation entry and one overtime
' entry, each listing the given chairmen as detail rows.
Namespace Flow.EdocUtility
    Partial Public Class DefaultSignInsert_Nordevel
        Inherits DefaultSignInsert_Standard

        Public Overrides Sub InsertDefaultSign(applicant As Integer, chiarManList As ArrayList)
            SetALLDefaultSignDelete(applicant)

            Dim vacationId As Integer = WriteVacationDefaultSign(applicant)

            ' sn is 1 only for the first chairman and 0 for the rest; for example, three chairmen
            ' give 1, 0, 0.
            Dim sn As Integer = 1
            For Each chairMan As String In chiarManList
                WriteVacationDefaultSignDetail(vacationId.ToString, chairMan, sn)
                sn = 0
            Next

            Dim overtime As Integer = WriteOvertimeDefaultSign(applicant)

            sn = 1
            For Each chairMan As String In chiarManList
                WriteVacationDefaultSignDetail(overtime.ToString, chairMan, sn)
                sn = 0
            Next
        End Sub
    End Class
End Namespace
