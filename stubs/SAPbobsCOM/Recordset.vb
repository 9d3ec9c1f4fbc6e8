' Stand-in for SAP Business One's DI API (SAPbobsCOM): Recordset, Fields and Field. DoQuery runs
' its SQL on the Company's connection (inside its transaction if one is open) and holds the rows
' of the first result.
Imports System.Data.SqlClient

Namespace SAPbobsCOM

    Public Class Recordset

        Private ReadOnly c_oCompany As Company
        Private c_asNames As String() = {}
        Private c_aeTypes As BoFieldTypes() = {}
        Private c_oRows As New List(Of Object())
        Private c_iPosition As Integer

        Friend Sub New(ByVal oCompany As Company)
            c_oCompany = oCompany
        End Sub

        Public Sub DoQuery(ByVal QueryStr As String)
            Dim oRows As New List(Of Object())
            Using oCommand As SqlCommand = c_oCompany.NewCommand(QueryStr)
                Using oReader As SqlDataReader = oCommand.ExecuteReader()
                    Dim iCount As Integer = oReader.FieldCount
                    Dim asNames(iCount - 1) As String
                    Dim aeTypes(iCount - 1) As BoFieldTypes
                    If iCount > 0 Then
                        Dim oSchema As DataTable = oReader.GetSchemaTable()
                        For i As Integer = 0 To iCount - 1
                            asNames(i) = oReader.GetName(i)
                            aeTypes(i) = FieldType(oReader.GetFieldType(i), CInt(oSchema.Rows(i)("ColumnSize")))
                        Next
                    End If
                    While oReader.Read()
                        Dim aoValues(iCount - 1) As Object
                        ' NULL columns stay DBNull.Value in the row here. The DI API's Recordset
                        ' gives an empty string, zero or an empty date for them instead.
                        oReader.GetValues(aoValues)
                        oRows.Add(aoValues)
                    End While
                    c_asNames = asNames
                    c_aeTypes = aeTypes
                End Using
            End Using
            c_oRows = oRows
            c_iPosition = 0
        End Sub

        ''' <summary>Alpha up to 254 characters, Memo beyond; whole numbers Numeric; other numbers Float.</summary>
        Private Shared Function FieldType(ByVal oType As Type, ByVal iSize As Integer) As BoFieldTypes
            Select Case Type.GetTypeCode(oType)
                Case TypeCode.DateTime
                    Return BoFieldTypes.db_Date
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                    Return BoFieldTypes.db_Float
                Case TypeCode.Boolean, TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64,
                     TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
                    Return BoFieldTypes.db_Numeric
                Case TypeCode.String
                    If iSize > 254 Then Return BoFieldTypes.db_Memo
                    Return BoFieldTypes.db_Alpha
                Case Else
                    Return BoFieldTypes.db_Alpha
            End Select
        End Function

        Public ReadOnly Property RecordCount As Integer
            Get
                Return c_oRows.Count
            End Get
        End Property

        Public ReadOnly Property EoF As Boolean
            Get
                Return c_iPosition >= c_oRows.Count
            End Get
        End Property

        Public Sub MoveNext()
            If Not EoF Then c_iPosition += 1
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Friend ReadOnly Property FieldCount As Integer
            Get
                Return c_asNames.Length
            End Get
        End Property

        Friend Function FieldName(ByVal iIndex As Integer) As String
            Return c_asNames(iIndex)
        End Function

        Friend Function FieldTypeOf(ByVal iIndex As Integer) As BoFieldTypes
            Return c_aeTypes(iIndex)
        End Function

        Friend Function FieldValue(ByVal iIndex As Integer) As Object
            If EoF Then Throw New InvalidOperationException("The recordset has no current record.")
            Return c_oRows(c_iPosition)(iIndex)
        End Function

    End Class

    Public Class Fields

        Private ReadOnly c_oRecordset As Recordset

        Friend Sub New(ByVal oRecordset As Recordset)
            c_oRecordset = oRecordset
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return c_oRecordset.FieldCount
            End Get
        End Property

        ''' <summary>
        ''' Only a zero-based index is taken here. The DI API's Fields.Item also accepts a column
        ''' name.
        ''' </summary>
        Public Function Item(ByVal Index As Integer) As Field
            Return New Field(c_oRecordset, Index)
        End Function

    End Class

    Public Class Field

        Private ReadOnly c_oRecordset As Recordset
        Private ReadOnly c_iIndex As Integer

        Friend Sub New(ByVal oRecordset As Recordset, ByVal iIndex As Integer)
            c_oRecordset = oRecordset
            c_iIndex = iIndex
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return c_oRecordset.FieldName(c_iIndex)
            End Get
        End Property

        Public ReadOnly Property Type As BoFieldTypes
            Get
                Return c_oRecordset.FieldTypeOf(c_iIndex)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return c_oRecordset.FieldValue(c_iIndex)
            End Get
        End Property

    End Class

End Namespace
