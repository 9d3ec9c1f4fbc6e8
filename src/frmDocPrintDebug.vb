''' <summary>
''' Shown by cDocuments.GetDefaultDocuments when printing debug is on: the values the document
''' query was run with, how many documents it found, and the query itself.
''' </summary>
Public Class frmDocPrintDebug

    Public WriteOnly Property SqlTextDetail() As String
        Set(ByVal value As String)
            txtSql.Text = value
        End Set
    End Property

End Class
