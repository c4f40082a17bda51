Imports LumenWorks.Framework.IO.Csv

Namespace data_process.BatchTranDept
	''' <summary>
	''' One staff/department CSV record, with every column kept as trimmed text. IsClosed is the
	''' only field not taken from the file.
	''' </summary>
	Public Class DeptNode

		''' <summary>
		''' Backing fields for one record. Each stays Nothing when its column could not be read, and
		''' otherwise holds the trimmed cell text, so callers can tell an unreadable column
		''' (Nothing) from a blank cell ("").
		''' </summary>
		Private m_idno As String
        Private m_orgname As String
        Private m_deptid As String
		Private m_deptname As String
        Private m_originorgname As String
		Private m_origindeptname As String
		Private m_name As String
		Private m_roleclassname As String
        Private m_gender As String
		Private m_birth As String
        Private m_initialempdate As String
		Private m_crkname As String
        Private m_point As String
		Private m_pointunit As String
		''' <summary>
		''' Backing store for IsClosed. Init never touches it, so every newly read record keeps this
		''' False value.
		''' </summary>
		Private m_Close As Boolean = False
		''' <summary>
		''' Copies the fields of the reader's current record, so the reader must already be on a
		''' record. Moving the reader on afterwards does not change this node, because each field
		''' keeps its own string.
		''' </summary>
		Public Sub New(ByVal doc As CsvReader)
			Init(doc)
		End Sub

		''' <summary>
		''' Each column is read in its own Try so that a column that cannot be read leaves just that
		''' field Nothing, and the rest of the record still loads. No error is logged.
		''' </summary>
		Protected Sub Init(ByVal doc As csvReader)

			Try
				' A cell " 0012 " is stored as "0012", and a cell of only spaces as "". If the
				' indexer throws for a name the reader lacks, or returns Nothing so that Trim
				' throws, the exception is swallowed and m_idno stays Nothing.
				m_idno = doc("idno").Trim()
			Catch ex As Exception
			End Try

            Try
                ' These reads run in a different order from the field declarations, which does no
                ' harm because no read depends on another.
                m_deptid = doc("deptid").Trim()
            Catch ex As Exception
            End Try

            Try
                m_orgname = doc("orgname").Trim()
            Catch ex As Exception
            End Try

            Try
                m_deptname = doc("deptname").Trim()
            Catch ex As Exception
            End Try

            Try
                m_originorgname = doc("originorgname").Trim()
            Catch ex As Exception
            End Try

            Try
                m_origindeptname = doc("origindeptname").Trim()
            Catch ex As Exception
            End Try
            
            Try
                m_name = doc("name").Trim()
            Catch ex As Exception
            End Try

            Try
                m_roleclassname = doc("roleclassname").Trim()
            Catch ex As Exception
            End Try

            Try
                m_gender = doc("gender").Trim()
            Catch ex As Exception
            End Try

            Try
                m_birth = doc("birth").Trim()
            Catch ex As Exception
            End Try

            Try
                m_initialempdate = doc("initialempdate").Trim()
            Catch ex As Exception
            End Try

            Try
                m_crkname = doc("crkname").Trim()
            Catch ex As Exception
            End Try

            Try
                ' Kept as text with no number parsing, so "1.5" and "abc" both load the same way,
                ' and any numeric check or conversion is left to the caller along with PointUnit.
                m_point = doc("point").Trim()
            Catch ex As Exception
            End Try

            Try
                m_pointunit = doc("pointunit").Trim()
            Catch ex As Exception
            End Try

		End Sub

		''' <summary>
		''' None of these properties has a setter, so code outside the class cannot change the
		''' loaded values. Each returns Nothing when its column failed to load.
		''' </summary>
		Public ReadOnly Property idno() As String
			Get
				Return m_idno
			End Get
		End Property

        Public ReadOnly Property OrgName() As String
            Get
                Return m_orgname
            End Get
        End Property

        Public ReadOnly Property Deptid() As String
            Get
                Return m_deptid
            End Get
        End Property

        Public ReadOnly Property DeptName() As String
            Get
                Return m_deptname
            End Get
        End Property

        Public ReadOnly Property OriginOrgName() As String
            Get
                Return m_originorgname
            End Get
        End Property

        Public ReadOnly Property OriginDeptName() As String
            Get
                Return m_origindeptname
            End Get
        End Property

		Public ReadOnly Property Name() As String
			Get
				Return m_name
			End Get
		End Property

		Public ReadOnly Property RoleclassName() As String
			Get
				Return m_roleclassname
			End Get
		End Property

        Public ReadOnly Property Gender() As String
            Get
                Return m_gender
            End Get
        End Property

		Public ReadOnly Property Birth() As String
			Get
				Return m_birth
			End Get
		End Property

        Public ReadOnly Property Initialempdate() As String
            Get
                Return m_initialempdate
            End Get
        End Property

		Public ReadOnly Property Crkname() As String
			Get
				Return m_crkname
			End Get
		End Property

		Public ReadOnly Property [Point]() As String
			Get
				Return m_point
			End Get
		End Property

		Public ReadOnly Property PointUnit() As String
			Get
				Return m_pointunit
			End Get
		End Property

		''' <summary>
		''' Starts False and is never set from the CSV, so only callers change it.
		''' </summary>
		Public Property IsClosed() As Boolean
			Get
				Return m_Close
			End Get
			Set(ByVal value As Boolean)
				' Nothing else in this class reads the flag, so setting it only changes what
				' IsClosed returns.
				m_Close = value
			End Set
		End Property

	End Class

End Namespace
