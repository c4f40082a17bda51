' Splits a "date time" string at its space so that DateStr and TimeStr can format the two halves
' separately. Shared helpers format times and minute totals.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Utility.EZFn

Namespace P2kExport
''' <summary>
''' 處理 P2k 轉檔系列程式中的日期格式
''' </summary>
''' <remarks></remarks>
Public Class DatetypeP2k

    Private m_str() As String


    Public Shared Function Change(ByVal dateTimeStr As String) As DatetypeP2k

        Return New DatetypeP2k(dateTimeStr)

    End Function

    Public Sub New(ByVal dateTimeStr As String)

        Initialize(dateTimeStr)

    End Sub

    Private Sub Initialize(ByVal dateTimeStr As String)

        ' m_str(0) must hold the date and m_str(1) the time; input without a space leaves no time
        ' part for TimeStr to read.
        m_str = StringToArray(dateTimeStr, " ")

    End Sub

    ''' <summary>
    ''' 西元年
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DateStr() As String
        Get
            Return DateChange.Change(m_str(0), Datetype.AnnoDomini).DateStr
        End Get
    End Property

    Public ReadOnly Property TimeStr() As String
        Get
            Return P2kTimeStr(m_str(1))
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the hour and minute: "08:30:00" becomes "0830". Input with no colon gives "0000"
    ''' through the caught IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function P2kTimeStr(ByVal timeStr As String) As String
        Dim parts() As String
        Dim result As String
        parts = StringToArray(timeStr, ":")
        Try
            result = parts(0) & parts(1)
        Catch ex As System.IndexOutOfRangeException
            result = "0000"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Splits minutes into whole days of dayMins and leftover whole hours. Example: 600 and 480
    ''' give Fix(1.25) = 1, and 120 \ 60 = 2, so the result is "1.2". A dayMins of zero makes the
    ''' integer Mod throw DivideByZeroException.
    ''' </summary>
    Public Shared Function P2kTotalStr(ByVal totalMins As Integer, ByVal dayMins As Integer) As String
        Return Fix(Convert.ToDouble(totalMins) / Convert.ToDouble(dayMins)) & "." & (totalMins Mod dayMins) \ 60
    End Function

End Class
End Namespace
