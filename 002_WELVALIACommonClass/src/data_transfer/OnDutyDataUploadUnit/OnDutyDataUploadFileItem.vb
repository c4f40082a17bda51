' Builds one on-duty upload record from the current row of a CsvReader, copying and converting its
' columns into read-only properties once, in the constructor. The person fields come from
' ClassUserData, looked up by the row's id. The leave-type name comes from VacationType, looked up
' by vaid. Start and end are built from one shared date and two times, and the end moves past
' midnight when needed. The hours and addmut columns are stored as minutes. A parse failure in a
' required column goes up to the caller; only the user lookup, addmut and memo fall back to
' defaults.
Imports LumenWorks.Framework.IO.Csv
Imports WELVALIA.CommonClass.dayoff

Namespace data_transfer.OnDutyDataUploadUnit
    <Serializable()> _
Public Class OnDutyDataUploadFileItem

        Private IdValue As String
        Private UidValue As Integer
        Private PlNameValue As String
        Private PlRoleClassNameValue As String
        Private PlDeptNameValue As String
        Private VaidValue As Integer
        Private VacNameValue As String
        Private SdatetimeValue As DateTime
        Private EdatetimeValue As DateTime
        Private HoursValue As Integer
        Private ReasonValue As String
        Private PlaceValue As String
        Private AllowValue As Integer
        Private AddmutValue As Integer
        Private MemoValue As String

        ''' <summary>
        ''' Reads the row the CsvReader is currently on, so the reader must already have moved to a
        ''' record.
        ''' </summary>
        Sub New(ByVal doc As CsvReader)
            Init(doc)
        End Sub

        Protected Sub Init(ByVal doc As CsvReader)

            Try
                ' If the user lookup fails for any reason, including an unknown id, Uid stays 0
                ' and the name, role and department fields stay Nothing; ValidationOnDutyData
                ' treats Uid 0 as a person who is not active.
                Dim c As New ClassUserData(doc("id").Trim())
                UidValue = c.Uid
                PlNameValue = c.Name
                PlRoleClassNameValue = c.RoleClassName
                PlDeptNameValue = c.Depdn
                PlDeptNameValue = c.DepName
            Catch exp As Exception
                UidValue = 0
            End Try

            IdValue = doc("id").Trim()
            ' vaid, vacDate, sTime, eTime, hours and allow have no fallback: an empty or
            ' non-numeric value throws out of the constructor.
            VaidValue = Integer.Parse(doc("vaid").Trim())
            Dim vac As New VacationType(VaidValue)
            VacNameValue = vac.Name
            ' Times are expected as hours and minutes, and seconds are added before parsing, so an
            ' sTime of 22:00 becomes 22:00:00 on vacDate.
            SdatetimeValue = DateTime.Parse(doc("vacDate").Trim() & " " & doc("sTime").Trim() & ":00")
            EdatetimeValue = DateTime.Parse(doc("vacDate").Trim() & " " & doc("eTime").Trim() & ":00")
            ' An end time earlier than the start means the shift crosses midnight: sTime 22:00 and
            ' eTime 06:00 give an end of 06:00 on the next day. Equal times are left as they are.
            If SdatetimeValue.CompareTo(EdatetimeValue) > 0 Then
                EdatetimeValue = EdatetimeValue.AddDays(1)
            End If

            ' Stored in minutes, not hours: an hours value of 3 becomes 180.
            HoursValue = Integer.Parse(doc("hours").Trim()) * 60
            ReasonValue = doc("reason").Trim()
            PlaceValue = doc("place").Trim()
            AllowValue = Integer.Parse(doc("allow").Trim())

            Try
                ' Also converted to minutes. An empty, missing or non-numeric addmut gives 0,
                ' which later makes the overtime charge value 0.
                AddmutValue = Integer.Parse(doc("addmut").Trim()) * 60
            Catch ex As Exception
                AddmutValue = 0
            End Try

            Try
                ' If reading the memo column fails for any reason, the memo is empty and the row
                ' is still kept.
                MemoValue = doc("memo").Trim()
            Catch ex As Exception
                MemoValue = ""
            End Try
        End Sub

        Public ReadOnly Property IdVal() As String
            Get
                Return IdValue
            End Get
        End Property

        Public ReadOnly Property Uid() As Integer
            Get
                Return UidValue
            End Get
        End Property

        Public ReadOnly Property PlName() As String
            Get
                Return PlNameValue
            End Get
        End Property

        Public ReadOnly Property PlRoleClassName() As String
            Get
                Return PlRoleClassNameValue
            End Get
        End Property

        Public ReadOnly Property PlDeptName() As String
            Get
                Return PlDeptNameValue
            End Get
        End Property

        Public ReadOnly Property Vaid() As Integer
            Get
                Return VaidValue
            End Get
        End Property

        Public ReadOnly Property VacName() As String
            Get
                Return VacNameValue
            End Get
        End Property

        Public ReadOnly Property Sdatetime() As DateTime
            Get
                Return SdatetimeValue
            End Get
        End Property

        Public ReadOnly Property Edatetime() As DateTime
            Get
                Return EdatetimeValue
            End Get
        End Property

        Public ReadOnly Property Hours() As Integer
            Get
                Return HoursValue
            End Get
        End Property

        Public ReadOnly Property Reason() As String
            Get
                Return ReasonValue
            End Get
        End Property

        Public ReadOnly Property Place() As String
            Get
                Return PlaceValue
            End Get
        End Property

        Public ReadOnly Property Allow() As Integer
            Get
                Return AllowValue
            End Get
        End Property

        Public ReadOnly Property Addmut() As Integer
            Get
                Return AddmutValue
            End Get
        End Property

        Public ReadOnly Property Memo() As String
            Get
                Return MemoValue
            End Get
        End Property
    End Class
End Namespace
