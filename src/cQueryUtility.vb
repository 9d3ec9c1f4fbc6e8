' Turns raw SQL text into a syntax-highlighted rich-text string using the gudusoft SQL parser.
' Failures come back as a return code and message rather than an exception. FormatRichTextSQL
' rewrites options on the library's global format object on every call, so those values also apply
' to any other use of that object. Disposal only records a flag.
Imports System.Windows.Forms

Public Class cQueryUtility
    Implements IDisposable

    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Returns 0 on success and -1 on failure. sRtnErrMsg is written only on failure, so callers
    ''' should test the return code rather than the message.
    ''' </summary>
    Public Function FormatRichTextSQL(ByVal sRawSQL As String, ByRef sRtnRichTextSQL As String, ByRef sRtnErrMsg As String) As Integer
        Dim iRC As Integer = 0
        ' Seeded with the input so a caller still has the plain SQL if formatting throws.
        sRtnRichTextSQL = sRawSQL

        Try
            Dim sqlparser As New gudusoft.gsqlparser.TGSqlParser(CType(0, gudusoft.gsqlparser.TDbVendor))
            Dim clr As New Drawing.Color
            clr = System.Drawing.Color.Magenta
            ' These writes go to a shared static object and overwrite whatever settings were there
            ' before.
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.Select_Columnlist_Style = CType(0, gudusoft.gsqlparser.TAlignStyle)
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.Select_Columnlist_Comma = CType(0, gudusoft.gsqlparser.TLinefeedsCommaOption)
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.SelectItemInNewLine = False
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.AlignAliasInSelectList = False
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.TreatDistinctAsVirtualColumn = False
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.HighlightingFontsize = 10
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.linenumber_enabled = False
            gudusoft.gsqlparser.Units.lzbasetype.gFmtOpt.Select_FromclauseJoinOnInNewline = False

            Dim i_attr_sqlkey As New gudusoft.gsqlparser.TLzHighlighterAttributes(CType(0, gudusoft.gsqlparser.TLzHighlightingElement))
            i_attr_sqlkey.setAttributes(Drawing.ColorTranslator.ToHtml(clr), True, False, False, False)


            sqlparser.SqlText.Text = sRawSQL
            ' Replaces the seeded value only when the conversion completes without throwing.
            sRtnRichTextSQL = sqlparser.ToRTF(CType(21, gudusoft.gsqlparser.TOutputFmt))

        Catch ex As Exception
            sRtnErrMsg = "FormatRichTextSQL: An error occurred formatting the SQL - " & ex.Message
            iRC = -1
        End Try

        Return iRC
    End Function

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Set unconditionally, so repeated Dispose calls do nothing further.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
