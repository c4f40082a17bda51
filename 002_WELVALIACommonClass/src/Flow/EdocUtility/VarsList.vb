' Keeps named string variables, each stored under its name plus a role id, where role -1 holds the
' default value. Item looks up the role-specific entry and falls back to the default, returning
' the shared NullVarItem when neither exists. NameKeys lists each distinct name once in
' first-added order, and InnerXml writes every stored entry, defaults and role-specific ones
' alike, into an XmlParameter document.
Imports WELVALIA.CommonClass.Utility

Namespace Flow.EdocUtility
Public Class VarsList
    Dim m_List As Hashtable = New Hashtable
    Dim m_NameKeys As ArrayList = New ArrayList
    ''' <summary>
    ''' Shared by every instance as a "not found" marker, and Item detects it by reference. Its Val
    ''' is Nothing, and AddParam never writes to it because it only updates stored keys.
    ''' </summary>
    Private Shared NullVarItem As New VarItem(Nothing)
    ''' <summary>
    ''' Example: name "amount" with role 3 gives "amount_3", and the default gives "amount_-1".
    ''' </summary>
    Private Function GetKey(ByVal name As String, ByVal roleid As Integer) As String
        Return name + "_" + roleid.ToString()
    End Function

    Private Function ContainsKey(ByVal key As String) As Boolean
        Return m_List.ContainsKey(key)
    End Function

    ''' <summary>
    ''' 取得變數內容,可自動判斷roleid是否有設定而會使用預設設定
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="roleid"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal name As String, ByVal roleid As Integer) As VarItem
        Get
            Dim key As String
            key = GetKey(name, roleid)

            If roleid = -1 Then
                Return Me.PItems(key)
            Else
                ' Example: after AddParam("x","a") and AddParam("x","b",5), role 5 returns b, and
                ' role 7 misses and recurses with -1 to return a; an unknown name yields
                ' NullVarItem.
                If Object.ReferenceEquals(Me.PItems(key), NullVarItem) = True Then
                    Return Me(name, -1)
                Else
                    Return Me.PItems(key)
                End If
            End If

        End Get
    End Property
    Private ReadOnly Property PItems(ByVal key As String) As VarItem
        Get
            If ContainsKey(key) Then
                Return m_List(key)
            End If

            Return NullVarItem
        End Get
    End Property

    Public Sub AddParam(ByVal name As String, ByVal val As String, Optional ByVal roleid As Integer = -1)
        ' Names are recorded once regardless of role, so adding one name for several roles keeps a
        ' single entry in NameKeys.
        If m_NameKeys.Contains(name) = False Then
            m_NameKeys.Add(name)
        End If

        Dim key As String
        key = GetKey(name, roleid)
        ' A repeated name and role replaces the stored Val in place; no second entry is added.
        If ContainsKey(key) Then
            Me.PItems(key).Roleid = roleid
            Me.PItems(key).Val = val
        Else

            Dim row As VarItem = New VarItem
            row.Name = name
            row.Val = val
            row.Roleid = roleid
            m_List.Add(key, row)
        End If
    End Sub

    ''' <summary>
    ''' Returns the list object itself, so names added later also show up to callers already holding
    ''' it.
    ''' </summary>
    Public ReadOnly Property NameKeys() As System.Collections.ICollection
        Get
            Return m_NameKeys
        End Get
    End Property

    Public ReadOnly Property InnerXml() As String
        Get
            Dim xmlParam As New XmlParameter("root")
            ' Hashtable key order is not insertion order, so the XML entries do not follow
            ' AddParam order.
            For Each key As String In m_List.Keys
                xmlParam.AddParam()
                xmlParam.AddParamValue("name", Me.PItems(key).Name, XmlParameterElementMode.ElementCDATA)
                xmlParam.AddParamValue("value", Me.PItems(key).Val, XmlParameterElementMode.ElementCDATA)
                xmlParam.AddParamValue("roleid", Me.PItems(key).Roleid, XmlParameterElementMode.Element)
            Next
            Return xmlParam.InnerXml
        End Get
    End Property

End Class
''' <summary>
''' Plain holder; the parameterless constructor leaves Name and Val empty and Roleid 0, while
''' AddParam sets all three.
''' </summary>
Public Class VarItem

    Private m_Name As String = ""
    Private m_Val As String = ""
    Private m_Roleid As Integer = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal val As String)
        m_Val = val
    End Sub

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set

    End Property

    Public Property Val() As String
        Get
            Return m_Val
        End Get
        Set(ByVal Value As String)
            m_Val = Value
        End Set
    End Property

    Public Property Roleid() As Integer
        Get
            Return m_Roleid
        End Get
        Set(ByVal Value As Integer)
            m_Roleid = Value
        End Set
    End Property
End Class

End Namespace
