''' <summary>
''' Module performs data source related functions:
''' Build connection strings
''' Create/delete ODBC DSNs
''' </summary>
''' <remarks></remarks>
Module modDataSource
    ' Declares for Create/Remove DSN Constants
    Private Const ODBC_ADD_DSN = 1
    ''' <summary>
    ''' Only ODBC_ADD_DSN and ODBC_REMOVE_DSN are used, so the DSN is a user DSN, not a system DSN.
    ''' </summary>
    Private Const ODBC_CONFIG_DSN = 2
    Private Const ODBC_REMOVE_DSN = 3
    Private Const ODBC_ADD_SYS_DSN = 4
    Private Const ODBC_CONFIG_SYS_DSN = 5
    Private Const ODBC_REMOVE_SYS_DSN = 6
    Private Const ODBC_REMOVE_DEFAULT_DSN = 7
    'DSN name
    Private Const DSN_NAME As String = "FenbeNex"
    Private Const DSN_NAME2 As String = "FenbeNex2"
    ' Driver name
    Private Const DRIVER_NAME As String = "SQL Server"
    Private Const DRIVER_NAME2 As String = "SQL Native Client"
    'DESCRIPTION
    Private Const DSN_DESCRIPTION As String = "Fenbenex ODBC link for NiceLabel"

    ' Authentication mode, SQL or Windows
    Private Const AUTHENTICATION_MODE_SQL As String = "TRUSTED_CONNECTION=NO"
    Private Const AUTHENTICATION_MODE_NT As String = "TRUSTED_CONNECTION=YES"

    'ODBC call
    Public Declare Auto Function SQLConfigDataSource Lib "odbccp32.dll" _
        (ByVal hwndParent As Integer, ByVal fRequest As Integer, _
        ByVal lpszDriver As String, ByVal lpszAttributes As String) As Integer

    ''' <summary>
    ''' Recreates a label-printing data source by deleting any DSN of the same name and then adding
    ''' it. bPrimaryDSN picks both the name and the driver: FenbeNex with DRIVER_NAME, or FenbeNex2
    ''' with DRIVER_NAME2. Returns the SQLConfigDataSource result, or -1 with sRtnErrMsg set if an
    ''' exception is thrown.
    ''' </summary>
    Public Function CreateSQLServerDSN(ByVal ServerName As String, ByVal Database As String, ByVal bPrimaryDSN As Boolean, ByRef sRtnErrMsg As String) As Long

        Dim sDSNAttributes As String = String.Empty
        Dim DSNAttributeBuffer As New System.Text.StringBuilder
        Dim lRtnCode As Long = 0

        Try

            If bPrimaryDSN = True Then
                DSNAttributeBuffer.Append("DSN=")
                DSNAttributeBuffer.Append(DSN_NAME) 'DSN
            Else
                DSNAttributeBuffer.Append("DSN=")
                DSNAttributeBuffer.Append(DSN_NAME2) 'DSN
            End If
            ' SQLConfigDataSource takes keyword=value pairs, each ended by a null character, with
            ' an extra null closing the list. For example: "DSN=FenbeNex\0SERVER=srv\0...\0\0".
            DSNAttributeBuffer.Append(Chr(0))

            DSNAttributeBuffer.Append("SERVER=")
            DSNAttributeBuffer.Append(ServerName.Trim)
            DSNAttributeBuffer.Append(Chr(0))

            DSNAttributeBuffer.Append("DESCRIPTION=")
            DSNAttributeBuffer.Append(DSN_DESCRIPTION) 'Description
            DSNAttributeBuffer.Append(Chr(0))

            DSNAttributeBuffer.Append("DATABASE=")
            DSNAttributeBuffer.Append(Database.Trim) 'Database
            DSNAttributeBuffer.Append(Chr(0))

            ' SQL Server authentication, not Windows, for this data source.
            DSNAttributeBuffer.Append(AUTHENTICATION_MODE_SQL) 'Security
            DSNAttributeBuffer.Append(Chr(0))
            DSNAttributeBuffer.Append(Chr(0))

            sDSNAttributes = DSNAttributeBuffer.ToString

            If bPrimaryDSN Then
                ' The delete result is not checked, so a DSN that does not exist yet does not stop
                ' the create. The delete names the same driver that the create uses.
                lRtnCode = DeleteDSN(DRIVER_NAME, "DSN=FenbeNex" & Chr(0) & Chr(0)) 'delete DSN
                Return CreateDSN(DRIVER_NAME, sDSNAttributes) 'Create DSN
            Else
                lRtnCode = DeleteDSN(DRIVER_NAME2, "DSN=FenbeNex2" & Chr(0) & Chr(0)) 'delete DSN
                Return CreateDSN(DRIVER_NAME2, sDSNAttributes) 'Create DSN
            End If

        Catch ex As Exception
            sRtnErrMsg = "CreateSQLServerDSN:" & ex.Message
            Return -1
        End Try

    End Function

    Private Function CreateDSN(ByVal sDriver As String, ByVal sAttributes As String) As Long
        Dim lRtnCode As Long = 0

        ' A parent handle of 0 means no window is passed to the driver setup call.
        lRtnCode = SQLConfigDataSource(0, ODBC_ADD_DSN, sDriver, sAttributes)

        Return lRtnCode

    End Function

    Private Function DeleteDSN(ByVal sDriver As String, ByVal sAttributes As String) As Long
        Dim lRtnCode As Long = 0

        lRtnCode = SQLConfigDataSource(0, ODBC_REMOVE_DSN, sDriver, sAttributes)

        Return lRtnCode

    End Function

End Module
