' Holds document-to-printer assignments in insertion order and answers lookups by document type
' and name. The add overloads append a new DocumentPrinter; the three-argument overload gives it
' an empty paper size. FindPrinterObject returns the first matching entry, and FindPrinter returns
' that entry's trimmed printer name. Matching trims and upper-cases both sides, so an earlier
' entry hides any later one with the same type and name.
Partial Public Class DataStructures
    <ComClass(DocumentPrinters.ClassId, DocumentPrinters.InterfaceId, DocumentPrinters.EventsId)> _
    Public Class DocumentPrinters
        Implements System.Collections.IEnumerable

        Public Const ClassId As String = "5a7a23cf-47b3-4d94-92b3-09561661e451"
        Public Const InterfaceId As String = "c51987f2-c310-4818-935a-59e7d0aa05fb"
        Public Const EventsId As String = "fcc748da-618f-4c40-8cf2-9715c80a5e49"

        Private m_Parameters As New ArrayList

        Private Class DocEnumerator
            Implements IEnumerator

            Private m_Parameters As ArrayList
            Private m_Position As Integer = -1

            Public Sub New(ByVal Docs As ArrayList)
                m_Parameters = Docs
            End Sub

            Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return m_Parameters(m_Position)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                m_Position += 1
                If m_Position < m_Parameters.Count Then
                    Return True
                Else
                    Return False
                End If
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                m_Position = -1
            End Sub

        End Class

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Parameters.Count
            End Get
        End Property

        ''' <summary>
        ''' Behaves like the four-argument overload with PaperSize set to an empty string.
        ''' </summary>
        Public Function add(ByVal DocumentType As String, _
                            ByVal DocumentName As String, _
                            ByVal PrinterName As String) As DocumentPrinter
            Dim oPrinter As New DataStructures.DocumentPrinter(DocumentType, DocumentName, PrinterName, "") '2018-03-12
            m_Parameters.Add(oPrinter)
            Return oPrinter
        End Function


        Public Function add(ByVal DocumentType As String, _
                            ByVal DocumentName As String, _
                            ByVal PrinterName As String, _
                            ByVal PaperSize As String) As DocumentPrinter '2018-03-12
            Dim oPrinter As New DataStructures.DocumentPrinter(DocumentType, DocumentName, PrinterName, PaperSize) '2018-03-12
            m_Parameters.Add(oPrinter)
            Return oPrinter
        End Function

        ''' <summary>
        ''' Scans the list in insertion order, and the first entry whose trimmed, upper-cased
        ''' DocumentType and DocumentName equal the arguments' wins. For example, a stored "Invoice
        ''' " / "std" matches a query of "INVOICE", " STD". When nothing matches, including when the
        ''' list is empty, the result is Nothing. A Nothing argument throws once the list holds an
        ''' entry.
        ''' </summary>
        Public Function FindPrinterObject(ByVal DocumentType As String, _
                                          ByVal DocumentName As String) As DocumentPrinter
            Dim bFound As Boolean = False
            ' Each item is cast to DocumentPrinter as the loop reads it; the list receives items
            ' only through add, which stores DocumentPrinter objects.
            For Each Printer As DocumentPrinter In m_Parameters
                With Printer
                    If .DocumentType.Trim.ToUpper = DocumentType.Trim.ToUpper Then
                        If .DocumentName.Trim.ToUpper = DocumentName.Trim.ToUpper Then
                            bFound = True
                            Return Printer
                        End If
                    End If
                End With
            Next
            If bFound = False Then
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Uses the same match rule as FindPrinterObject but returns the printer name with
        ''' surrounding spaces removed. When nothing matches it returns an empty string instead of
        ''' Nothing.
        ''' </summary>
        Public Function FindPrinter(ByVal DocumentType As String, _
                                    ByVal DocumentName As String) As String
            Dim bFound As Boolean = False
            For Each Printer As DocumentPrinter In m_Parameters
                With Printer
                    If .DocumentType.Trim.ToUpper = DocumentType.Trim.ToUpper Then
                        If .DocumentName.Trim.ToUpper = DocumentName.Trim.ToUpper Then
                            bFound = True
                            Return .PrinterName.Trim
                        End If
                    End If
                End With
            Next
            If bFound = False Then
                Return ""
            End If
        End Function


        ''' <summary>
        ''' Reads an entry by zero-based position in insertion order; positions outside the list
        ''' throw.
        ''' </summary>
        Public ReadOnly Property Item(ByVal IndexKey As Object) As DocumentPrinter
            Get
                Return DirectCast(m_Parameters.Item(IndexKey), DocumentPrinter)
            End Get
        End Property

        ''' <summary>
        ''' The enumerator reads the live list, so entries added while looping are reached before
        ''' MoveNext returns False.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New DocEnumerator(m_Parameters)
        End Function

    End Class
End Class
