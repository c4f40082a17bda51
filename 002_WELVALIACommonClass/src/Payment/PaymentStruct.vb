' Wraps one payment DataRow and derives from it the fields the salary export writes: the branch
' code, an account of at most fourteen characters, the padded payee name and the amount. The bank
' properties build on each other. BankAccountReal reads the raw column, BankAccount trims it,
' BankAccountLeft and BankAccountRight cut it, and BankAccountEscort chooses among these by raw
' length. When there is no row, most properties return an empty string or zero.
Imports Microsoft.VisualBasic
Imports System.Text
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.WELVALIA
Imports WELVALIA.CommonClass.Param
Imports WELVALIA.CommonClass.Db
Namespace Payment

Public Class PaymentStruct

    Dim RowValue As DataRow

    Public Sub New()

    End Sub
    Public Sub New(ByVal row As DataRow)
        RowValue = row
    End Sub

    ''' <summary>
    ''' Chooses by raw length: 21 takes the first seven characters, and 14 or 11 uses
    ''' BankAccountLeft. Any other length returns the raw value whole, which the export rejects
    ''' unless it is exactly seven characters long.
    ''' </summary>
    Public Property BankAccountEscort() As String
        Get
            If Not RowValue Is Nothing Then
                If BankAccountReal.Length = 21 Then
                    Return Left(BankAccountReal, 7)
                ElseIf BankAccountReal.Length = 14 Then
                    Return BankAccountLeft
                ElseIf BankAccountReal.Length = 11 Then
                    Return BankAccountLeft
                Else
                    Return BankAccountReal
                End If

            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' A 14-character account gives its first seven characters. A 12-character account gives its
    ''' first five, zero-padded to seven, so "12345" becomes "0012345". Any other non-empty account
    ''' gives the eipbc_bank column followed by the account's first four characters, and an empty
    ''' one gives "".
    ''' </summary>
    Public Property BankAccountLeft() As String
        Get
            If Not RowValue Is Nothing Then
                Dim leftString As String = ""
                If BankAccount.Length = 14 Then
                    leftString = BankAccount.Substring(0, 7)
                ElseIf BankAccount.Length = 12 Then
                    leftString = (BankAccount.Substring(0, 5)).PadLeft(7, "0")
                ElseIf BankAccount <> String.Empty Then
                    leftString = RowValue("eipbc_bank") & Left(BankAccount, 4)
                End If
                Return leftString
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property BankAccountRight() As String

        Get
            If Not RowValue Is Nothing Then
                Return Right(BankAccount, 7)
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property BankAccount() As String
        Get
            If Not RowValue Is Nothing Then
                ' A 21-character raw value keeps its last 14 characters here, while its first
                ' seven become the escort code.
                If BankAccountReal.Length > 14 Then
                    Return Right(BankAccountReal, 14)
                Else
                    Return BankAccountReal
                End If
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property BankAccountReal() As String
        Get
            If Not RowValue Is Nothing Then
                Return RowValue("eippb_bankAccount")
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property


    Public Property Payee() As String
        Get
            ' Characters listed in code list "TBESW" are replaced by their mapped values. The name
            ' is then trimmed and padded to 68 bytes in the system default encoding.
            Dim name As String = Trim(ReplaceSpecialWordWithBig5(RowValue("name")))
            Dim strSpace As New StringBuilder
            Dim nameDouble As Integer = System.Text.Encoding.Default.GetBytes(name).Length + 1
            For i As Integer = nameDouble To 68
                strSpace.Append(" ")
            Next
            Return name & strSpace.ToString
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Private Function ReplaceSpecialWordWithBig5(ByVal name As String) As String
        Dim codelist As New CodeList("TBESW")
        For Each code As CodeListStruct In codelist.CodeListList
            name = name.Replace(CType(code, CodeListStruct).Code, CType(code, CodeListStruct).Value)
        Next
        Return name
    End Function

    Public Property FormatRealPay() As String
        Get
            If Not RowValue Is Nothing Then
                ' Whole amount zero-padded to twelve digits with "00" appended, so 35000 becomes
                ' "00000003500000", fourteen characters. Amounts of more than twelve digits come
                ' out longer.
                Return (RowValue("pypym_realPay").ToString.PadLeft(12, "0") & "00")
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property RealPay() As Integer
        Get
            If Not RowValue Is Nothing Then
                ' The column is implicitly converted to Integer; ExportMonthSalary adds this up
                ' for its trailer total.
                Return (RowValue("pypym_realPay"))
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

End Class
End Namespace
