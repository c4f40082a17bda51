' Collects signer entries as attributes of XML entries under a root element and exposes the XML
' text through InnerXml. Each entry holds an instance order, a user id and a role id. AddUid skips
' repeats of the same user at the same instance order and keeps a separate list of distinct user
' ids.
Imports WELVALIA.CommonClass.Utility
Imports WELVALIA.CommonClass.Flow.EdocUtility

Namespace Flow.EdocUtility
    Public Class FlowStateUidWrap
        Private m_FlowStateUid As New XmlParameter("root")
        Private m_UniqueUid As New ArrayList


        ''' <summary>
        ''' The duplicate check compares only uid and instord, so AddUid(1, 5, 3) after AddUid(1, 5)
        ''' is skipped and the stored roleid stays 0. AddUid(1, 5) then AddUid(2, 5) gives two
        ''' entries and UniqueUid {5}.
        ''' </summary>
        Public Sub AddUid(ByVal instord As Integer, ByVal uid As Integer, Optional ByVal roleid As Integer = 0)
            If m_FlowStateUid.Count > 0 Then
                For index As Integer = 0 To m_FlowStateUid.Count - 1
                    ' Attributes are stored as strings, so each one is converted with CDbl before
                    ' it is compared with the integer arguments.
                    If CDbl(m_FlowStateUid(index, "uid", XmlParameterElementMode.Attribute)) = uid And _
                       CDbl(m_FlowStateUid(index, "instord", XmlParameterElementMode.Attribute)) = instord Then
                        Exit Sub
                    End If
                Next
            End If

            m_FlowStateUid.AddParam()
            m_FlowStateUid.AddParamValue("instord", CStr(instord), XmlParameterElementMode.Attribute)
            m_FlowStateUid.AddParamValue("uid", CStr(uid), XmlParameterElementMode.Attribute)
            m_FlowStateUid.AddParamValue("roleid", CStr(roleid), XmlParameterElementMode.Attribute)
            If Not m_UniqueUid.Contains(uid) Then m_UniqueUid.Add(uid)

        End Sub

        ''' <summary>
        ''' Returns the list object itself. Changes made by callers also affect later checks in
        ''' AddUid.
        ''' </summary>
        Public ReadOnly Property UniqueUid() As ArrayList
            Get
                Return m_UniqueUid
            End Get
        End Property

        Public ReadOnly Property InnerXml() As String
            Get
                Return m_FlowStateUid.InnerXml
            End Get
        End Property
    End Class

End Namespace
