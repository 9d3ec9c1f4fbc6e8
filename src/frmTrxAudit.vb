Imports System.Data.SqlClient

''' <summary>
''' The audit window of TrxTrace: the first tab lists the audit lines, each with its type and the
''' time it was added; the second tab, shown by TrxTrace.AddStartUpValues, lists the start-up values.
''' </summary>
Public Class frmTrxAudit

    Public Enum AuditImageType
        Information
        Success
        Warning
        [Error]
        Sql
    End Enum

    Public Sub AddAuditLine(ByVal eImageType As AuditImageType, ByVal sText As String)
        Dim oItem As New ListViewItem(New String() {eImageType.ToString, Now.ToString("HH:mm:ss.fff"), sText})
        lvAudit.Items.Add(oItem)
        oItem.EnsureVisible()
    End Sub

    ''' <summary>
    ''' Adds the line, then the command's SQL and each parameter with its value under it.
    ''' </summary>
    Public Sub AddAuditLine(ByVal eImageType As AuditImageType, ByVal sText As String, ByVal oSqlCommand As SqlCommand)
        AddAuditLine(eImageType, sText)
        If oSqlCommand Is Nothing Then Exit Sub
        Dim sIndent As String = Space(sText.Length - sText.TrimStart.Length + 2)
        AddAuditLine(AuditImageType.Sql, sIndent & oSqlCommand.CommandText)
        For Each oParameter As SqlParameter In oSqlCommand.Parameters
            AddAuditLine(AuditImageType.Sql, sIndent & oParameter.ParameterName & " = " & Convert.ToString(oParameter.Value))
        Next
    End Sub

End Class
