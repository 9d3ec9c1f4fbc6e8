' Builds a list of SQL Server names. It first uses the SQLDMO COM object's list of available
' servers. If that path throws any exception, it falls back to the Windows network browser through
' NetServerEnum, filtered to SQL Server hosts. Names are appended to the caller's Collection, and
' both paths return True.
Imports System.Runtime.InteropServices

''' <summary>
''' Retrieve information about the network
''' </summary>
Public Class clsNetAPI32

#Region " Module Level Variables and Constants "

    ' Structures
    Private Structure SERVER_INFO_100
        ''' <summary>
        ''' Field order and types must match the native level-100 record, a platform id followed by
        ''' a pointer to a Unicode name, because PtrToStructure copies it from the returned buffer.
        ''' </summary>
        Public sv100_platform_id As Integer
        Public sv100_name As IntPtr
    End Structure

    Private Const SV_TYPE_SQLSERVER As Int16 = 4     ' Includes SQL Server
    Private Const ERR_SUCCESS As Integer = 0
    Private Const ERROR_MORE_DATA As Integer = 234
    Private Const ERROR_NO_BROWSER_SERVERS_FOUND As Integer = 6118

#End Region

#Region " Win32 API Declarations "

    ''' <summary>
    ''' Declared Unicode so the returned name pointers decode with PtrToStringUni. The native call
    ''' allocates the buffer, which NetApiBufferFree then releases.
    ''' </summary>
    Private Declare Unicode Function NetServerEnum Lib "netapi32" _
    (ByVal servername As IntPtr, _
     ByVal level As Integer, _
     ByRef bufptr As IntPtr, _
     ByVal prefmaxlen As Integer, _
     ByRef entriesread As Integer, _
     ByRef totalentries As Integer, _
     ByVal servertype As Integer, _
     ByVal domain As IntPtr, _
     ByVal resume_handle As Integer) As Integer

    Private Declare Function NetApiBufferFree Lib "netapi32" _
    (ByVal BufPtr As IntPtr) As Integer

#End Region

    Public Sub New()

    End Sub
    Private Sub ShowServerInstances()

    End Sub
    Public Function GetListOfServers(ByRef colSQLServers As Collection) As Boolean
        Dim ptrBuffer As IntPtr = IntPtr.Zero
        Dim uLevel As Integer = 100
        ' -1 asks for all entries in a single buffer, so a resume-handle loop is not needed.
        Dim iPrefMaxLen As Integer = -1
        Dim iReadEntries As Integer
        Dim iTotalEntries As Integer
        Dim dResume_handle As Integer = 0

        Dim ptrServers As IntPtr = IntPtr.Zero
        Dim lRet As Integer
        Dim u_Servers As SERVER_INFO_100
        ' Byte size of one record, used as the step between entries in the returned array.
        Dim size As Integer = Marshal.SizeOf(u_Servers)

        Dim pScol As New Specialized.StringCollection
        Dim iCount As Integer
        Dim avntServers() As String
        Dim oSQLDmoApplication As Object
        Dim oSQLNameList As Object ' Nameslist
        Dim sThisServer As String
        Dim oSQLServer As Object ' SQLServer
        Dim iNameCounter As Short

        Try

            ' Nope, no Option Strict On, we'll need SQLServer late bound
            oSQLDmoApplication = CreateObject("SQLDMO.Application")

            iNameCounter = 0
            sThisServer = ""

            oSQLNameList = oSQLDmoApplication.ListAvailableSQLServers

            ' Build server list inspection report
            For iNameCounter = 1 To oSQLNameList.Count

                sThisServer = oSQLNameList.Item(iNameCounter)

                ' "(local)" is replaced by the machine's host name, read over a
                ' Windows-authenticated connection that is closed even if reading HostName fails.
                If sThisServer.Trim.ToUpper = "(LOCAL)" Then

                    oSQLServer = CreateObject("SQLDMO.SQLServer")
                    With oSQLServer
                        .LoginSecure = True
                        .Connect(sThisServer)
                        Try
                            sThisServer = .HostName
                        Finally
                            .DisConnect()
                        End Try
                    End With
                End If

                colSQLServers.Add(sThisServer)

            Next iNameCounter

            Return True

        Catch ex As Exception

        End Try

        ' Reached only when the first path threw. The collection is replaced first, which drops
        ' any names added before the failure.
        colSQLServers = New Collection

        ' Make the call.
        ' Make sure to pass the level as an integer
        lRet = NetServerEnum(Nothing, _
            uLevel, _
            ptrBuffer, _
            iPrefMaxLen, _
            iReadEntries, _
            iTotalEntries, _
            SV_TYPE_SQLSERVER, Nothing, dResume_handle)

        ' The SERVER_INFO_100 structure only contains two members
        If lRet = ERR_SUCCESS Then

            For iCount = 0 To iReadEntries - 1
                ' Get the pointer
                ptrServers = New IntPtr(ptrBuffer.ToInt64 + (CLng(size) * iCount))
                ' Read the INFO structure from memory
                u_Servers = DirectCast(Marshal.PtrToStructure( _
                  ptrServers, GetType(SERVER_INFO_100)), SERVER_INFO_100)

                pScol.Add(Marshal.PtrToStringUni(u_Servers.sv100_name))
            Next
        End If

        ' Free the allocated memory
        NetApiBufferFree(ptrBuffer)

        ' With no names found, this dimensions a zero-length array, so the loop below adds
        ' nothing.
        ReDim avntServers(pScol.Count - 1)
        pScol.CopyTo(avntServers, 0)

        For iCount = 0 To avntServers.GetUpperBound(0)
            colSQLServers.Add(avntServers(iCount))
        Next
        Return True

    End Function

End Class
