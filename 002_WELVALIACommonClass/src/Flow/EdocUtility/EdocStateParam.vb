Namespace Flow.EdocUtility
    ''' <summary>
    ''' Holds signing state: a closed flag, a valid flag and an Extminimum number. The *Value
    ''' properties render the flags as "1" or "0" strings.
    ''' </summary>
    Public Class EdocStateParam
        Private m_isclose As Boolean = False
        Private m_isvalid As Boolean = True
        Private extminimum_val As Double = 0

        Public Sub New()
            Me.Init()
        End Sub

        ''' <summary>
        ''' Restores the same defaults the field initialisers set (valid, open, Extminimum 0), so
        ''' one instance can be reused by calling it again.
        ''' </summary>
        Public Sub Init()
            Me.IsValid = True
            Me.IsClose = False
            Me.extminimum_val = 0
        End Sub

        ''' <summary>
        ''' Signable only when open and valid, so it is False after SetClose and also False whenever
        ''' IsValid is set to False.
        ''' </summary>
        Public Function IsSignable() As Boolean
            If Not IsClose And IsValid Then
                Return True
            End If
            Return False
        End Function

        Public ReadOnly Property SignableValue() As String
            Get
                If IsSignable() Then
                    Return "1"
                Else
                    Return "0"
                End If
            End Get
        End Property


        ''' <summary>
        ''' Closing also invalidates the state and clears Extminimum. Setting IsClose back to False
        ''' alone still leaves IsSignable False until IsValid is set to True.
        ''' </summary>
        Public Sub SetClose()
            Me.IsClose = True
            Me.IsValid = False
            Me.extminimum_val = 0
        End Sub

        Public Property IsClose() As Boolean
            Get
                Return m_isclose
            End Get
            Set(ByVal value As Boolean)
                m_isclose = value
            End Set
        End Property

        Public ReadOnly Property CloseValue() As String
            Get
                If Me.IsClose Then
                    Return "1"
                Else
                    Return "0"
                End If
            End Get
        End Property

        Public Property IsValid() As Boolean
            Get
                Return m_isvalid
            End Get
            Set(ByVal value As Boolean)
                m_isvalid = value
            End Set
        End Property

        Public ReadOnly Property ValidValue() As String
            Get
                If Me.IsValid Then
                    Return "1"
                Else
                    Return "0"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Init and SetClose reset this to 0, and the setter accepts any value without a range
        ''' check.
        ''' </summary>
        Public Property Extminimum() As Double
            Get
                Return extminimum_val
            End Get
            Set(ByVal value As Double)
                extminimum_val = value
            End Set
        End Property
    End Class
End Namespace
