' Stand-in for SAP Business One's DI API (SAPbobsCOM): CompanyService, GeneralService, GeneralData
' and GeneralDataParams for user-defined objects (UDOs). A UDO's code maps to its main table as SAP
' B1 registers it: OUDO.TableName for OUDO.Code, and the user table is named "@" + TableName. Add
' and Update write that table on the Company's connection (inside its transaction if one is open);
' DocEntry is the key, and Add gives the new row MAX(DocEntry) + 1.
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Xml.Linq

Namespace SAPbobsCOM

    Public Class CompanyService

        Private ReadOnly c_oCompany As Company

        Friend Sub New(ByVal oCompany As Company)
            c_oCompany = oCompany
        End Sub

        Public Function GetGeneralService(ByVal pServiceCode As String) As GeneralService
            Dim oTableName As Object
            Using oCommand As SqlCommand = c_oCompany.NewCommand("SELECT TableName FROM OUDO WHERE Code = @Code")
                oCommand.Parameters.AddWithValue("@Code", If(pServiceCode, ""))
                oTableName = oCommand.ExecuteScalar()
            End Using
            If oTableName Is Nothing OrElse IsDBNull(oTableName) Then
                Throw New ArgumentException("No user-defined object with code " & pServiceCode & " (OUDO).")
            End If
            Return New GeneralService(c_oCompany, pServiceCode, "@" & CStr(oTableName).Trim)
        End Function

    End Class

    Public Class GeneralService

        Private ReadOnly c_oCompany As Company
        Private ReadOnly c_sCode As String
        Private ReadOnly c_sTable As String

        Friend Sub New(ByVal oCompany As Company, ByVal sCode As String, ByVal sTable As String)
            c_oCompany = oCompany
            c_sCode = sCode
            c_sTable = sTable
        End Sub

        Public Function GetDataInterface(ByVal Interface_Renamed As GeneralServiceDataInterfaces) As Object
            Return New GeneralData(c_sCode)
        End Function

        Public Function Add(ByVal oGeneralData As GeneralData) As GeneralDataParams
            Dim iDocEntry As Integer
            Using oCommand As SqlCommand = c_oCompany.NewCommand("SELECT ISNULL(MAX(DocEntry), 0) + 1 FROM " & Quote(c_sTable))
                iDocEntry = CInt(oCommand.ExecuteScalar())
            End Using
            ' In this stub, DocEntry is the key for every UDO. In the DI API, a master-data UDO is
            ' keyed by Code instead, and its Add returns that Code in the params.
            oGeneralData.SetProperty("DocEntry", iDocEntry)

            Dim oColumns As New List(Of String)
            Dim oValues As New List(Of String)
            Using oCommand As SqlCommand = c_oCompany.NewCommand("")
                For Each oEntry As DictionaryEntry In oGeneralData.Values
                    oColumns.Add(Quote(CStr(oEntry.Key)))
                    oValues.Add("@p" & oValues.Count)
                    oCommand.Parameters.AddWithValue(oValues(oValues.Count - 1), If(oEntry.Value, DBNull.Value))
                Next
                oCommand.CommandText = "INSERT INTO " & Quote(c_sTable) & " (" & String.Join(", ", oColumns) & ") VALUES (" & String.Join(", ", oValues) & ")"
                oCommand.ExecuteNonQuery()
            End Using

            Dim oParams As New GeneralDataParams
            oParams.SetProperty("DocEntry", iDocEntry)
            Return oParams
        End Function

        Public Sub Update(ByVal oGeneralData As GeneralData)
            Dim oDocEntry As Object = oGeneralData.Values("DocEntry")
            If oDocEntry Is Nothing Then Throw New ArgumentException("DocEntry is not set; Update needs the key of the row.")
            Dim oSets As New List(Of String)
            Using oCommand As SqlCommand = c_oCompany.NewCommand("")
                For Each oEntry As DictionaryEntry In oGeneralData.Values
                    If Not String.Equals(CStr(oEntry.Key), "DocEntry", StringComparison.OrdinalIgnoreCase) Then
                        oSets.Add(Quote(CStr(oEntry.Key)) & " = @p" & oSets.Count)
                        oCommand.Parameters.AddWithValue("@p" & (oSets.Count - 1), If(oEntry.Value, DBNull.Value))
                    End If
                Next
                If oSets.Count = 0 Then Return
                oCommand.Parameters.AddWithValue("@DocEntry", oDocEntry)
                oCommand.CommandText = "UPDATE " & Quote(c_sTable) & " SET " & String.Join(", ", oSets) & " WHERE DocEntry = @DocEntry"
                If oCommand.ExecuteNonQuery() = 0 Then
                    Throw New ArgumentException("No row of " & c_sTable & " has DocEntry " & CStr(oDocEntry) & ".")
                End If
            End Using
        End Sub

        Private Shared Function Quote(ByVal sName As String) As String
            Return "[" & sName.Replace("]", "]]") & "]"
        End Function

    End Class

    Public Class GeneralData

        Private ReadOnly c_sCode As String
        Friend ReadOnly Values As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal sCode As String)
            c_sCode = sCode
        End Sub

        ''' <summary>
        ''' Any name is accepted here, and an unknown one fails only when Add or Update runs its
        ''' SQL. The DI API's SetProperty rejects a property that the UDO does not have.
        ''' </summary>
        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object)
            Values(Name) = Value
        End Sub

        Public Function ToXMLString() As String
            Dim oRoot As New XElement(c_sCode)
            For Each oEntry As DictionaryEntry In Values
                oRoot.Add(New XElement(CStr(oEntry.Key), oEntry.Value))
            Next
            Return oRoot.ToString()
        End Function

    End Class

    Public Class GeneralDataParams

        Private ReadOnly c_oValues As New OrderedDictionary(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' This is Friend here, so callers cannot fill the params themselves. With the DI API's
        ''' public SetProperty they can, for example setting DocEntry before a lookup.
        ''' </summary>
        Friend Sub SetProperty(ByVal Name As String, ByVal Value As Object)
            c_oValues(Name) = Value
        End Sub

        Public Function GetProperty(ByVal Name As String) As Object
            Return c_oValues(Name)
        End Function

    End Class

End Namespace
