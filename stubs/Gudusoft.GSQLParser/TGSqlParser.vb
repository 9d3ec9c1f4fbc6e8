' Stand-in for the Gudusoft SQL parser (Gudusoft.GSQLParser) as cQueryUtility.vb calls it:
' TGSqlParser.ToRTF gives the SQL in SqlText.Text as RTF, its keywords, identifiers, strings, numbers
' and comments each in the colour and style set for it through TLzHighlighterAttributes. The T-SQL
' tokens come from Microsoft.SqlServer.TransactSql.ScriptDom. The text keeps its own layout; of the
' options in Units.lzbasetype.gFmtOpt, HighlightingFontsize and linenumber_enabled are applied.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Namespace Gudusoft.GSQLParser

    Public Enum TDbVendor
        SqlServer = 0
    End Enum

    Public Enum TOutputFmt
        RTF = 21
    End Enum

    ''' <summary>Layout of the select list; AsWritten keeps the SQL's own.</summary>
    Public Enum TAlignStyle
        AsWritten = 0
    End Enum

    ''' <summary>Place of the commas in the select list; AsWritten keeps the SQL's own.</summary>
    Public Enum TLinefeedsCommaOption
        AsWritten = 0
    End Enum

    Public Enum TLzHighlightingElement
        SqlKeyword = 0
        Identifier
        StringLiteral
        Number
        Comment
    End Enum

    ''' <summary>The formatting options, held in Units.lzbasetype.gFmtOpt for every parser.</summary>
    Public Class TFmtOpt
        Public Select_Columnlist_Style As TAlignStyle
        Public Select_Columnlist_Comma As TLinefeedsCommaOption
        Public SelectItemInNewLine As Boolean
        Public AlignAliasInSelectList As Boolean
        Public TreatDistinctAsVirtualColumn As Boolean
        Public HighlightingFontsize As Integer = 10
        Public linenumber_enabled As Boolean
        Public Select_FromclauseJoinOnInNewline As Boolean
    End Class

    ''' <summary>
    ''' The colour and style of one kind of token. Making one for an element makes it the one in force
    ''' for that element (starting from the element's default colour) in every parser.
    ''' </summary>
    Public Class TLzHighlighterAttributes

        Friend Shared ReadOnly Current As New Dictionary(Of TLzHighlightingElement, TLzHighlighterAttributes)
        Private Shared ReadOnly DefaultColours As String() = {"#0000FF", "#000000", "#FF0000", "#800080", "#008000"}

        Friend Colour As String
        Friend Bold, Italic, Underline, StrikeOut As Boolean

        Public Sub New(ByVal Element As TLzHighlightingElement)
            Colour = DefaultColours(Element)
            SyncLock Current
                Current(Element) = Me
            End SyncLock
        End Sub

        ''' <summary>sColour is an HTML colour (a name or #RRGGBB).</summary>
        Public Sub setAttributes(ByVal sColour As String, ByVal bBold As Boolean, ByVal bItalic As Boolean, ByVal bUnderline As Boolean, ByVal bStrikeOut As Boolean)
            Colour = sColour
            Bold = bBold
            Italic = bItalic
            Underline = bUnderline
            StrikeOut = bStrikeOut
        End Sub

        Friend Shared Function [For](ByVal Element As TLzHighlightingElement) As TLzHighlighterAttributes
            SyncLock Current
                If Not Current.ContainsKey(Element) Then Return New TLzHighlighterAttributes(Element)
                Return Current(Element)
            End SyncLock
        End Function

    End Class

    Public Class TSqlText
        Public Property Text As String = ""
    End Class

    Public Class TGSqlParser

        Private c_oRtf As StringBuilder
        Private c_iLine As Integer

        Public ReadOnly Property SqlText As New TSqlText

        ''' <summary>Only T-SQL (SqlServer) is tokenized.</summary>
        Public Sub New(ByVal eVendor As TDbVendor)
        End Sub

        Public Function ToRTF(ByVal eFormat As TOutputFmt) As String
            Dim sSql As String = If(SqlText.Text, "")
            Dim oErrors As IList(Of ParseError) = Nothing
            Dim oTokens As IList(Of TSqlParserToken) = New TSql160Parser(True).GetTokenStream(New StringReader(sSql), oErrors)
            Dim oOptions As TFmtOpt = Units.lzbasetype.gFmtOpt

            Dim aeElements As TLzHighlightingElement() = CType([Enum].GetValues(GetType(TLzHighlightingElement)), TLzHighlightingElement())
            c_oRtf = New StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0\fmodern Courier New;}}{\colortbl ;")
            For Each eElement As TLzHighlightingElement In aeElements
                Dim oColour As Color = ColorTranslator.FromHtml(TLzHighlighterAttributes.For(eElement).Colour)
                c_oRtf.Append("\red" & oColour.R & "\green" & oColour.G & "\blue" & oColour.B & ";")
            Next
            c_oRtf.Append("}\f0\fs" & (oOptions.HighlightingFontsize * 2) & " ")
            c_iLine = 1
            If oOptions.linenumber_enabled Then c_oRtf.Append("1 ")

            Dim iEnd As Integer = 0
            For Each oToken As TSqlParserToken In oTokens
                If String.IsNullOrEmpty(oToken.Text) Then Continue For
                Dim eElement As TLzHighlightingElement? = Classify(oToken)
                If eElement.HasValue Then
                    Dim oAttributes As TLzHighlighterAttributes = TLzHighlighterAttributes.For(eElement.Value)
                    c_oRtf.Append("{\cf" & (Array.IndexOf(aeElements, eElement.Value) + 1))
                    If oAttributes.Bold Then c_oRtf.Append("\b")
                    If oAttributes.Italic Then c_oRtf.Append("\i")
                    If oAttributes.Underline Then c_oRtf.Append("\ul")
                    If oAttributes.StrikeOut Then c_oRtf.Append("\strike")
                    c_oRtf.Append(" ")
                    AppendText(oToken.Text)
                    c_oRtf.Append("}")
                Else
                    AppendText(oToken.Text)
                End If
                iEnd = Math.Max(iEnd, oToken.Offset + oToken.Text.Length)
            Next
            ' Text that the tokenizer gave up on (an unclosed string or comment) follows as it is.
            If iEnd < sSql.Length Then AppendText(sSql.Substring(iEnd))
            c_oRtf.Append("}")
            Return c_oRtf.ToString
        End Function

        Private Shared Function Classify(ByVal oToken As TSqlParserToken) As TLzHighlightingElement?
            Select Case oToken.TokenType
                Case TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment
                    Return TLzHighlightingElement.Comment
                Case TSqlTokenType.AsciiStringLiteral, TSqlTokenType.UnicodeStringLiteral
                    Return TLzHighlightingElement.StringLiteral
                Case TSqlTokenType.Integer, TSqlTokenType.Numeric, TSqlTokenType.Real, TSqlTokenType.Money, TSqlTokenType.HexLiteral
                    Return TLzHighlightingElement.Number
                Case TSqlTokenType.Identifier, TSqlTokenType.QuotedIdentifier, TSqlTokenType.Variable
                    Return TLzHighlightingElement.Identifier
                Case Else
                    ' Every other word the tokenizer names is a keyword; the rest is punctuation.
                    If Char.IsLetter(oToken.Text(0)) Then Return TLzHighlightingElement.SqlKeyword
                    Return Nothing
            End Select
        End Function

        Private Sub AppendText(ByVal sText As String)
            For Each c As Char In sText
                Select Case c
                    Case "\"c, "{"c, "}"c
                        c_oRtf.Append("\" & c)
                    Case ControlChars.Cr
                    Case ControlChars.Lf
                        c_iLine += 1
                        c_oRtf.Append("\par" & vbCrLf)
                        If Units.lzbasetype.gFmtOpt.linenumber_enabled Then c_oRtf.Append(c_iLine & " ")
                    Case ControlChars.Tab
                        c_oRtf.Append("\tab ")
                    Case Else
                        If AscW(c) > 127 Then
                            c_oRtf.Append("\u" & CShort(AscW(c) - If(AscW(c) > 32767, 65536, 0)) & "?")
                        Else
                            c_oRtf.Append(c)
                        End If
                End Select
            Next
        End Sub

    End Class

End Namespace

Namespace Gudusoft.GSQLParser.Units

    Public Class lzbasetype
        Public Shared gFmtOpt As New TFmtOpt
    End Class

End Namespace
