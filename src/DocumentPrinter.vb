Partial Public Class DataStructures
    ''' <summary>
    ''' One document-to-printer assignment, with flags and a paper size.
    ''' </summary>
    <ComClass(DocumentPrinter.ClassId, DocumentPrinter.InterfaceId, DocumentPrinter.EventsId)> _
    Public Class DocumentPrinter

        ''' <summary>
        ''' As in DocumentParameter, these GUIDs fix the COM identities of the class and its
        ''' interfaces, so they must stay unchanged for existing COM clients.
        ''' </summary>
        Public Const ClassId As String = "e8a36a06-b560-49b9-a0c1-ffb215d9cdcd"
        Public Const InterfaceId As String = "3ac6de47-c866-4a12-892d-33c3e6c0d52f"
        Public Const EventsId As String = "bca1f0f9-2da3-4db4-861c-80982be60371"

        Private c_sDocumentName As String = ""
        Private c_sPrinterName As String = ""
        Private c_sDocumentType As String = ""
        Private c_bSaveOutputChangeToXML As Boolean = False
        Private c_bPrintingCancelled As Boolean = False
        ''' <summary>
        ''' A new entry starts with ThisDocFoundInXML and IsCrystalReport set to True and Enabled
        ''' set to False.
        ''' </summary>
        Private c_bThisDocFoundInXML As Boolean = True
        Private c_bIsCrystalReport As Boolean = True
        Private c_bEnabled As Boolean = False
        Private c_sPaperSize As String = "" '2018-03-12

        ''' <summary>
        ''' Arguments come in the order type, name, printer, paper size, which differs from the
        ''' field order above, so positional callers must keep DocumentType first. The four strings
        ''' are stored untrimmed and every flag keeps its field default, so a new entry stays
        ''' disabled until a caller sets Enabled.
        ''' </summary>
        Public Sub New(ByVal DocumentType As String, _
                       ByVal DocumentName As String, _
                       ByVal PrinterName As String, _
                       ByVal PaperSize As String) '2018-03-12

            c_sDocumentName = DocumentName
            c_sPrinterName = PrinterName
            c_sDocumentType = DocumentType
            c_sPaperSize = PaperSize '2018-03-12
        End Sub

        Public Property Enabled() As Boolean
            Get
                Return c_bEnabled
            End Get
            Set(ByVal Value As Boolean)
                c_bEnabled = Value
            End Set
        End Property

        Public Property IsCrystalReport() As Boolean
            Get
                Return c_bIsCrystalReport
            End Get
            Set(ByVal Value As Boolean)
                c_bIsCrystalReport = Value
            End Set
        End Property

        Public Property ThisDocFoundInXML() As Boolean
            Get
                Return c_bThisDocFoundInXML
            End Get
            Set(ByVal Value As Boolean)
                c_bThisDocFoundInXML = Value
            End Set
        End Property

        ''' <summary>
        ''' A plain flag: setting it True has no effect inside this class and is only kept for
        ''' callers to read.
        ''' </summary>
        Public Property PrintingCancelled() As Boolean
            Get
                Return c_bPrintingCancelled
            End Get
            Set(ByVal Value As Boolean)
                c_bPrintingCancelled = Value
            End Set
        End Property

        Public Property SaveOutputChangeToXML() As Boolean
            Get
                Return c_bSaveOutputChangeToXML
            End Get
            Set(ByVal Value As Boolean)
                c_bSaveOutputChangeToXML = Value
            End Set
        End Property

        Public Property DocumentName() As String
            Get
                ' The getters trim, but the setters store text as given. A Nothing value makes the
                ' getter throw.
                Return c_sDocumentName.Trim
            End Get
            Set(ByVal Value As String)
                ' Because the raw text is stored, " Doc " and "Doc" set here both read back as
                ' "Doc", so readers cannot tell them apart.
                c_sDocumentName = Value
            End Set
        End Property

        Public Property PaperSize() As String
            Get
                Return c_sPaperSize.Trim
            End Get
            Set(ByVal Value As String)
                ' A paper size of all spaces reads back as an empty string, the same as the
                ' field's default.
                c_sPaperSize = Value
            End Set
        End Property

        Public Property PrinterName() As String
            Get
                ' Readers always see the trimmed name, so " Printer1 " reads as "Printer1" while
                ' the field keeps the spaces.
                Return c_sPrinterName.Trim
            End Get
            Set(ByVal Value As String)
                c_sPrinterName = Value
            End Set
        End Property

        Public Property DocumentType() As String
            Get
                ' Also upper-cased, so " invoice " reads back as "INVOICE".
                Return c_sDocumentType.Trim.ToUpper
            End Get
            Set(ByVal Value As String)
                ' Comparisons must use the getter's upper-cased value: after setting "Invoice",
                ' testing DocumentType = "Invoice" is False, since it reads "INVOICE".
                c_sDocumentType = Value
            End Set
        End Property

    End Class
End Class
