' Stand-in for Microsoft SQL Server, for the tests and the example (not the real server).
' Native.vb: the declared type of each result column, read from SQLite itself (sqlite3_column_decltype).
Imports System.Runtime.InteropServices
Imports System.Text

Public Module Native
    <DllImport("e_sqlite3", CallingConvention:=CallingConvention.Cdecl)>
    Private Function sqlite3_prepare_v2(db As IntPtr, sql As Byte(), nByte As Integer, ByRef stmt As IntPtr, ByRef tail As IntPtr) As Integer
    End Function
    <DllImport("e_sqlite3", CallingConvention:=CallingConvention.Cdecl)>
    Private Function sqlite3_column_count(stmt As IntPtr) As Integer
    End Function
    <DllImport("e_sqlite3", CallingConvention:=CallingConvention.Cdecl)>
    Private Function sqlite3_column_decltype(stmt As IntPtr, i As Integer) As IntPtr
    End Function
    <DllImport("e_sqlite3", CallingConvention:=CallingConvention.Cdecl)>
    Private Function sqlite3_finalize(stmt As IntPtr) As Integer
    End Function

    ' Declared types of the result columns of a statement (Nothing for an expression), or Nothing.
    Public Function DeclTypes(conn As Microsoft.Data.Sqlite.SqliteConnection, sql As String) As List(Of String)
        Dim stmt As IntPtr = IntPtr.Zero, tail As IntPtr = IntPtr.Zero
        Dim bytes = Encoding.UTF8.GetBytes(sql & ChrW(0))
        Dim db = conn.Handle.DangerousGetHandle()
        If sqlite3_prepare_v2(db, bytes, bytes.Length, stmt, tail) <> 0 OrElse stmt = IntPtr.Zero Then Return Nothing
        Try
            Dim r As New List(Of String)
            For i = 0 To sqlite3_column_count(stmt) - 1
                Dim p = sqlite3_column_decltype(stmt, i)
                r.Add(If(p = IntPtr.Zero, Nothing, Marshal.PtrToStringUTF8(p)))
            Next
            Return r
        Finally
            sqlite3_finalize(stmt)
        End Try
    End Function
End Module
