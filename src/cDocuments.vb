' Chooses, stages and prints stored documents for a document type, customer and item, and reprints
' saved carrier label PDFs, all through the report component. The constructor prepares reusable
' SQL commands. Each PrintDocuments overload fills in missing arguments and calls
' PrintDocumentsInternal, which resolves the customer type and product category, fetches the
' document rows, works out printer, destination, copies and paper size per row, and hands each
' file to DoPrinting. DoPrinting reads files from a local folder, so a SaveDocumentsToLocal method
' must first write the stored attachments there under the names the print path builds. Output
' settings live in fields that properties set and printing rewrites, so one instance carries state
' from call to call, while separate methods build the printer-association DataSets kept as XML
' files.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes

''' <summary>
''' Exposes the class to COM using the three GUID constants below as its class, interface and events
''' identifiers. Friend members such as the constructor's setters for connection details are not
''' part of the generated COM interface, so COM clients configure the object only through the Public
''' properties.
''' </summary>
<ComClass(cDocuments.ClassId, cDocuments.InterfaceId, cDocuments.EventsId)> _
Public Class cDocuments
    Implements IDisposable

#Region "COM interface"
    ''' <summary>
    ''' These identifiers are what COM registrations refer to, so they have to stay the same once
    ''' clients have registered against them; changing one makes existing registrations point at
    ''' nothing.
    ''' </summary>
    Public Const ClassId As String = "301090d5-255d-43fc-b218-955229333e52"
    Public Const InterfaceId As String = "2e617ad8-f23e-4009-bc4c-06cced504434"
    Public Const EventsId As String = "7ab8862f-ff2b-43ef-9839-4ca7ff6aff36"

    ''' <summary>
    ''' Print job id handed unchanged to every report that DoPrinting shows; it stays empty unless a
    ''' caller sets PrintJobID.
    ''' </summary>
    Private c_sPrintJobID As String = ""
#End Region

    ''' <summary>
    ''' When True, PrintDocumentsInternal prints a document even without a resolved printer, sets
    ''' the destination to File before choosing the output, and DoPrinting forwards the flag to the
    ''' report.
    ''' </summary>
    Private c_bFromBrowser As Boolean = False
    ''' <summary>
    ''' Selects which query set CreateQueries builds and whether PrintDocumentsInternal calls
    ''' GetDefaultDocuments or runs the default-printer and printer-picking block. Nothing in this
    ''' class changes it from True, so the constructor builds the first branch and the picking
    ''' dialog is not shown.
    ''' </summary>
    Private c_bUseNewLogic As Boolean = True
    ''' <summary>
    ''' Every query in the class runs through this processor. It starts as a company-data processor
    ''' and the SqlProcessor setter may replace it. Its methods return 0 on success and hand back
    ''' rows, found flags and messages through ByRef arguments, which is the pattern every caller
    ''' here checks.
    ''' </summary>
    Private c_oSqlProcessor As New cSqlProcessor(TrxEnums.DatabaseType.CompanyData)
    ''' <summary>
    ''' Commands built once by CreateQueries and reused for the life of the instance. Callers set
    ''' only their parameter values before running them, so each call overwrites the values the
    ''' previous call left, and two calls running at once on one instance would share them.
    ''' </summary>
    Private c_oCmdLabelRead As New System.Data.SqlClient.SqlCommand
    Private c_oCmdLabelCustomerRead As New System.Data.SqlClient.SqlCommand
    Private c_oCmdLabelCustomerTypeRead As New System.Data.SqlClient.SqlCommand
    Private c_oCmdCartonRead As New System.Data.SqlClient.SqlCommand
    Private c_oCmdLabelItemRead As New System.Data.SqlClient.SqlCommand
    Private c_oCmdLabelItemCatRead As New System.Data.SqlClient.SqlCommand

    ''' <summary>
    ''' c_oCmdCheckForNewCol is the schema probe GetDefaultDocuments runs first and
    ''' c_oCmdGetDocuments the combined document query it runs next; the other two fetch the
    ''' customer type and the item's product category for GetProdCategoryCustType and
    ''' CheckForPromptRequirement.
    ''' </summary>
    Private c_oCmdGetCustType As New System.Data.SqlClient.SqlCommand
    Private c_oCmdGetProdCat As New System.Data.SqlClient.SqlCommand
    Private c_oCmdGetDocuments As New System.Data.SqlClient.SqlCommand
    Private c_oCmdCheckForNewCol As New System.Data.SqlClient.SqlCommand

    ''' <summary>
    ''' Current output target. It starts as screen and may be set through Destination, but
    ''' PrintDocumentsInternal, ReprintShippingLabel and DoPrinting all overwrite it while they
    ''' work, so the value a caller set is not guaranteed to survive a call.
    ''' </summary>
    Private c_eDestination As Fenbenex.AllPrint.Report.DestinationEnum = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationScreen
    ''' <summary>
    ''' Printer and paper size given by the caller. PrintDocumentsInternal uses c_sPrinterName as
    ''' the fallback printer when a document has no association, and a non-blank c_sPaperSize
    ''' replaces the association's own paper size for every document.
    ''' </summary>
    Private c_sPrinterName As String = ""
    Private c_sPaperSize As String = ""
    ''' <summary>
    ''' Title given to the report in DoPrinting for screen output.
    ''' </summary>
    Private c_sScreenTitle As String = ""
    ''' <summary>
    ''' Filled from DefaultPrinterName only when c_bUseNewLogic is False; DoPrinting copies it into
    ''' c_sPrinterName when that is blank, so it stays empty under the query set the constructor
    ''' builds.
    ''' </summary>
    Private c_sDefaultPrinter As String = ""

    Private c_eCurrentVersion As TrxEnums.MacolaVersion = TrxEnums.MacolaVersion.VersionES
    ''' <summary>
    ''' Server, database, user and password copied into the report's ConnectionValues by DoPrinting
    ''' so the report component can reach the data itself; they are set only through the Friend
    ''' setters and stay empty strings otherwise.
    ''' </summary>
    Private c_sCurrentServer As String = ""
    Private c_sCurrentDataBase As String = ""
    Private c_sCurrentUser As String = ""
    Private c_sCurrentPassword As String = ""
    ''' <summary>
    ''' Set only through LegacyApp. In legacy mode PrintDocumentsInternal prints every selected
    ''' document, keeps the caller's destination and uses c_sPrinterName instead of the printer
    ''' chosen per document.
    ''' </summary>
    Private c_bLegacyApp As Boolean = False

    ''' <summary>
    ''' Carrier codes begin at 1, so an unassigned variable of this type holds 0, which matches none
    ''' of them; the PrintDocuments overloads that take no carrier pass exactly that 0.
    ''' </summary>
    Public Enum CarrierTypeEnum
        Ltl = 1
        FedEx = 2
        UPS = 3
        DHL = 4
        USPS = 5
    End Enum

    ''' <summary>
    ''' Builds every command text and parameter list up front so each public method can assume the
    ''' commands exist; parameters are created here with their types and sizes, and later methods
    ''' only assign Value.
    ''' </summary>
    Friend Sub New()
        CreateQueries()
    End Sub

    Public Property PrintJobID() As String
        Get
            Return c_sPrintJobID
        End Get
        Set(ByVal value As String)
            c_sPrintJobID = value
        End Set
    End Property
    Public Property FromBrowser() As Boolean
        Get
            Return c_bFromBrowser
        End Get
        Set(ByVal value As Boolean)
            c_bFromBrowser = value
        End Set
    End Property
    Public WriteOnly Property LegacyApp() As Boolean
        Set(ByVal value As Boolean)
            c_bLegacyApp = value
        End Set
    End Property
    ''' <summary>
    ''' Replaces the processor created in the field initializer. The commands built in the
    ''' constructor are never given a connection in this class, so they run through whichever
    ''' processor is set at the moment a method executes.
    ''' </summary>
    Friend WriteOnly Property SqlProcessor() As cSqlProcessor
        Set(ByVal value As cSqlProcessor)
            c_oSqlProcessor = value
        End Set
    End Property

    Friend WriteOnly Property CurrentVersion() As TrxEnums.MacolaVersion
        Set(ByVal Value As TrxEnums.MacolaVersion)
            c_eCurrentVersion = Value
        End Set
    End Property
    Friend WriteOnly Property CurrentServer() As String
        Set(ByVal Value As String)
            c_sCurrentServer = Value
        End Set
    End Property
    Friend WriteOnly Property CurrentDataBase() As String
        Set(ByVal Value As String)
            c_sCurrentDataBase = Value
        End Set
    End Property
    Friend WriteOnly Property CurrentUser() As String
        Set(ByVal Value As String)
            c_sCurrentUser = Value
        End Set
    End Property
    Friend WriteOnly Property CurrentPassword() As String
        Set(ByVal Value As String)
            c_sCurrentPassword = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the printer name and echoes it in a message box when debug mode is on. A blank name
    ''' leaves no fallback printer, so documents without an association are skipped unless legacy or
    ''' browser mode applies.
    ''' </summary>
    Public WriteOnly Property PrinterName() As String
        Set(ByVal Value As String)
            c_sPrinterName = Value
            If c_bDebugMode Then
                MsgBox("Passed in printer name = " & c_sPrinterName, MsgBoxStyle.Information)
            End If
        End Set
    End Property
    ''' <summary>
    ''' A non-blank value overrides the paper size of every document's printer association in
    ''' PrintDocumentsInternal and is echoed in debug mode; blank leaves each association's own size
    ''' in use.
    ''' </summary>
    Public WriteOnly Property PaperSize() As String
        Set(ByVal Value As String)
            c_sPaperSize = Value
            If c_bDebugMode Then
                MsgBox("Passed in Paper Size = " & c_sPaperSize, MsgBoxStyle.Information)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Sets the starting destination. Outside legacy mode PrintDocumentsInternal replaces it for
    ''' each document from the printer name, so this value mostly matters in legacy runs.
    ''' </summary>
    Public WriteOnly Property Destination() As Fenbenex.AllPrint.Report.DestinationEnum
        Set(ByVal Value As Fenbenex.AllPrint.Report.DestinationEnum)
            c_eDestination = Value
        End Set
    End Property
    Public WriteOnly Property ScreenTitle() As String
        Set(ByVal Value As String)
            c_sScreenTitle = Value
        End Set
    End Property
    ''' <summary>
    ''' Filled by DoPrinting from the report after each successful ShowReport, so after a run that
    ''' prints several documents it holds the value from the last one printed.
    ''' </summary>
    Public Property PrintToScreenOutputPath As String = ""

    ''' <summary>
    ''' Builds command texts for two schemes. The first branch relies on explicit customer and item
    ''' assignment rows together with the excludeDefaults check; the second unions each specific
    ''' lookup with rows whose key is 'all'. Any exception is swallowed, so commands not yet reached
    ''' keep empty text.
    ''' </summary>
    Private Sub CreateQueries()
        Dim strSql As String = ""
        Try
            If c_bUseNewLogic Then
                ' Returns one row per assignment table that has an excludeDefaults column. UNION
                ' ALL keeps both rows even though each selects null, which lets
                ' GetDefaultDocuments demand exactly two rows, one per table; plain UNION would
                ' collapse them into one.
                strSql = "select null from syscolumns where name = 'excludeDefaults' and id = object_id ('[dbo].wsDocumentCustomer')"
                strSql = strSql & "union all "
                strSql = strSql & "select null from syscolumns where name = 'excludeDefaults' and id = object_id ('[dbo].wsDocumentitem')"
                c_oCmdCheckForNewCol.CommandText = strSql

                ' First half of the document query: enabled documents whose AccessType is 'P' or
                ' null and whose name is not listed in the customer or item tables for this
                ' customer number (TableType 0), customer type (TableType 1), item (TableType 0)
                ' or product category (TableType 1). Listing a 'P' document against any of those
                ' four keys therefore drops it from this customer's defaults.
                strSql = "select DOCS.DocNumber, DOCS.PromptFor,'' as RecType,'' as Carrier, DOCS.DocumentName, DOCS.Orientation, 0 as seqNo,  "
                strSql = strSql & "DOCS.CalcCarton, DOCS.Collated, "
                strSql = strSql & "DOCS.Enabled, DOCS.FullPath, DOCS.AccessType "
                strSql = strSql & "from wsDocuments DOCS "
                strSql = strSql & "where DOCS.DocType = @DocType "
                strSql = strSql & "and DOCS.Enabled = 1 "
                strSql = strSql & "and isnull(DOCS.AccessType,'P') = 'P' "
                strSql = strSql & "and DOCS.DocumentName not in "
                strSql = strSql & "("
                strSql = strSql & "select DocumentName from wsDocumentCustomer DOCCUS "
                strSql = strSql & "where DOCCUS.DocType = @DocType "
                strSql = strSql & "and ((DOCCUS.Customer = @CusNumber "
                strSql = strSql & "and DOCCUS.TableType = 0) "
                strSql = strSql & "or (DOCCUS.Customer = @CusType "
                strSql = strSql & "and DOCCUS.TableType = 1)) "
                strSql = strSql & "union "
                strSql = strSql & "select DocumentName from wsDocumentItem DOCITEM "
                strSql = strSql & "where DOCITEM.DocType = @DocType "
                strSql = strSql & "and ((DOCITEM.ItemNo = @ItemNo "
                strSql = strSql & "and DOCITEM.TableType = 0) "
                strSql = strSql & "or (DOCITEM.ItemNo = @ProdCat "
                strSql = strSql & "and DOCITEM.TableType = 1))"
                strSql = strSql & ")"
                ' Second half: enabled documents with AccessType 'V' that are listed for one of
                ' the same four keys, so such a document prints only where assigned. Both halves
                ' return twelve columns in the same order as UNION requires; the tenth comes from
                ' Enabled in the first half and UseDefault in the second, under the first half's
                ' name. UNION also removes identical rows.
                strSql = strSql & "union "
                strSql = strSql & "select DOCS.DocNumber, DOCS.PromptFor,'' as RecType,'' as Carrier, DOCS.DocumentName, DOCS.Orientation, 0 as seqNo,  "
                strSql = strSql & "DOCS.CalcCarton, DOCS.Collated, "
                strSql = strSql & "DOCS.UseDefault, DOCS.FullPath, DOCS.AccessType "
                strSql = strSql & "from wsDocuments DOCS "
                strSql = strSql & "where DOCS.DocType = @DocType "
                strSql = strSql & "and DOCS.Enabled = 1 "
                strSql = strSql & "and DOCS.AccessType = 'V' "
                strSql = strSql & "and DOCS.DocumentName in "
                strSql = strSql & "("
                strSql = strSql & "select DocumentName from wsDocumentCustomer DOCCUS "
                strSql = strSql & "where DOCCUS.DocType = @DocType "
                strSql = strSql & "and ((DOCCUS.Customer = @CusNumber "
                strSql = strSql & "and DOCCUS.TableType = 0) "
                strSql = strSql & "or (DOCCUS.Customer = @CusType "
                strSql = strSql & "and DOCCUS.TableType = 1))"
                strSql = strSql & "union "
                strSql = strSql & "select DocumentName from wsDocumentItem DOCITEM "
                strSql = strSql & "where DOCITEM.DocType = @DocType "
                strSql = strSql & "and ((DOCITEM.ItemNo = @ItemNo "
                strSql = strSql & "and DOCITEM.TableType = 0) "
                strSql = strSql & "or (DOCITEM.ItemNo = @ProdCat "
                strSql = strSql & "and DOCITEM.TableType = 1))"
                strSql = strSql & ")"
                c_oCmdGetDocuments.CommandText = strSql

                ' One parameter object serves every occurrence of its name in the text, so
                ' GetDefaultDocuments sets the five values once per call even though @DocType
                ' appears in every subquery.
                With c_oCmdGetDocuments.Parameters
                    .Clear()
                    .Add("@DocType", SqlDbType.Char, 30)
                    .Add("@CusNumber", SqlDbType.Char, 20)
                    .Add("@CusType", SqlDbType.Char, 20)
                    .Add("@ItemNo", SqlDbType.Char, 20)
                    .Add("@ProdCat", SqlDbType.Char, 20)
                End With

                ' Single-value lookup of the customer's type code, which serves as the TableType 1
                ' key for customer assignment rows.
                strSql = "select cus_type_cd from arcusfil_sql where cus_no = @customer"
                c_oCmdGetCustType.CommandText = strSql
                With c_oCmdGetCustType.Parameters
                    .Clear()
                    .Add("@customer", SqlDbType.Char, 20)
                End With

                ' Returns the item's product category, the TableType 1 key for item rows, and
                ' cube_qty_per, which becomes the divisor of the CalcCarton copy count.
                strSql = "select prod_cat,cube_qty_per from imitmidx_sql where item_no = @Item_No"
                c_oCmdGetProdCat.CommandText = strSql
                With c_oCmdGetProdCat.Parameters
                    .Clear()
                    .Add("@Item_No", SqlDbType.Char, 30)
                End With

                ' Type-wide query returning every document of the type with no Enabled filter;
                ' CheckForPromptRequirement uses it only when customer, customer type, item and
                ' product category are all blank.
                strSql = "select '' as carrier, D.DocumentName, D.Orientation, D.CalcCarton, D.Enabled,D.PromptFor, D.DocNumber, D.fullPath, D.AccessType from wsDocuments D "
                strSql = strSql & "where D.DocType = @DocType "
                c_oCmdLabelRead.CommandText = strSql
                With c_oCmdLabelRead.Parameters
                    .Clear()
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                ' Documents assigned to one customer number (TableType 0), ordered by seqNo; c.*
                ' appends every column of the assignment row after the named ones, so the column
                ' set follows the table's definition.
                strSql = "select D.AccessType,  D.DocNumber, D.PromptFor, c.customer as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath, c.*  from wsDocumentCustomer c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType "
                strSql = strSql & "and c.customer = @customer and c.Tabletype = 0 "
                strSql = strSql & "order by c.seqNo"
                c_oCmdLabelCustomerRead.CommandText = strSql
                With c_oCmdLabelCustomerRead.Parameters
                    .Clear()
                    .Add("@customer", SqlDbType.Char, 20)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                ' Same shape keyed on the customer type with TableType 1; the parameter is sized
                ' 8, matching the type code that c_oCmdGetCustType returns.
                strSql = "select D.AccessType, D.DocNumber, D.PromptFor, c.customer as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath, c.*  from wsDocumentCustomer c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 1 and c.customer  = @Cus_type_cd "
                strSql = strSql & "order by c.seqNo "
                c_oCmdLabelCustomerTypeRead.CommandText = strSql
                With c_oCmdLabelCustomerTypeRead.Parameters
                    .Clear()
                    .Add("@Cus_type_cd", SqlDbType.Char, 8)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                ' Documents assigned to one item number with TableType 0, ordered by seqNo.
                strSql = "select D.AccessType, D.DocNumber, D.PromptFor, c.ItemNo as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath, c.*  from wsDocumentItem c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 0 "
                strSql = strSql & "and c.ItemNo = @Item_No "
                strSql = strSql & "order by c.seqNo"
                c_oCmdLabelItemRead.CommandText = strSql
                With c_oCmdLabelItemRead.Parameters
                    .Clear()
                    .Add("@Item_No", SqlDbType.Char, 30)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                ' Documents assigned to a product category with TableType 1; the parameter is
                ' sized 3 and this query has no ORDER BY, so rows come back in whatever order the
                ' server returns.
                strSql = "select D.AccessType, D.DocNumber, D.PromptFor, c.ItemNo as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath, c.*  from wsDocumentItem c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 1 and c.ItemNo = @prod_cat "
                c_oCmdLabelItemCatRead.CommandText = strSql
                With c_oCmdLabelItemCatRead.Parameters
                    .Clear()
                    .Add("@prod_cat", SqlDbType.Char, 3)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                strSql = "select carton_ucc128 from wspikpak where shipment = @shipment and carton = @carton "
                c_oCmdCartonRead.CommandText = strSql
                With c_oCmdCartonRead.Parameters
                    .Clear()
                    .Add("@shipment", SqlDbType.Char, 30)
                    .Add("@carton", SqlDbType.Char, 30)
                End With

            Else
                ' Alternative scheme used only when c_bUseNewLogic is False: each lookup is
                ' unioned with rows whose key is 'all', so such a row applies to every customer,
                ' customer type, item or category. There is no excludeDefaults handling and c.* is
                ' not appended here.
                strSql = "select cus_type_cd from arcusfil_sql where cus_no = @customer"
                c_oCmdGetCustType.CommandText = strSql
                With c_oCmdGetCustType.Parameters
                    .Clear()
                    .Add("@customer", SqlDbType.Char, 20)
                End With

                strSql = "select prod_cat,cube_qty_per from imitmidx_sql where item_no = @Item_No"
                c_oCmdGetProdCat.CommandText = strSql
                With c_oCmdGetProdCat.Parameters
                    .Clear()
                    .Add("@Item_No", SqlDbType.Char, 30)
                End With

                strSql = "select '' as carrier, D.DocumentName, D.Orientation, D.CalcCarton, D.Enabled,D.PromptFor, D.DocNumber, D.fullPath, D.AccessType from wsDocuments D "
                strSql = strSql & "where D.DocType = @DocType "
                c_oCmdLabelRead.CommandText = strSql
                With c_oCmdLabelRead.Parameters
                    .Clear()
                    .Add("@DocType", SqlDbType.Char, 30)
                End With


                ' UNION merges the 'all' row and the customer's own row only when every selected
                ' column matches, and ORDER BY c.seqNo sorts the combined result rather than
                ' either half.
                strSql = "select D.AccessType, D.DocNumber, D.PromptFor, c.customer as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentCustomer c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType "
                strSql = strSql & "and c.customer = 'all' and c.Tabletype = 0 "
                strSql = strSql & "union "
                strSql = strSql & "select D.AccessType, D.DocNumber, D.PromptFor, c.customer as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentCustomer c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType "
                strSql = strSql & "and c.customer = @customer and c.Tabletype = 0 "
                strSql = strSql & "order by c.seqNo"
                c_oCmdLabelCustomerRead.CommandText = strSql
                With c_oCmdLabelCustomerRead.Parameters
                    .Clear()
                    .Add("@customer", SqlDbType.Char, 20)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                ' Customer-type counterpart: rows for the given type code plus rows keyed 'ALL',
                ' both with TableType 1.
                strSql = "select D.AccessType, D.DocNumber, D.PromptFor, c.customer as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentCustomer c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 1 and c.customer  = @Cus_type_cd "
                strSql = strSql & "union "
                strSql = strSql & "select D.AccessType, D.DocNumber, D.PromptFor, c.customer as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentCustomer c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 1 "
                strSql = strSql & "and c.customer = 'ALL' "
                strSql = strSql & "order by c.seqNo "
                c_oCmdLabelCustomerTypeRead.CommandText = strSql
                With c_oCmdLabelCustomerTypeRead.Parameters
                    .Clear()
                    .Add("@Cus_type_cd", SqlDbType.Char, 8)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                ' Item counterpart with TableType 0; the item-category query below does the same
                ' for TableType 1.
                strSql = "select D.AccessType, D.DocNumber, D.PromptFor, c.ItemNo as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentItem c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 0 "
                strSql = strSql & "and c.ItemNo = 'all' "
                strSql = strSql & "union "
                strSql = strSql & "select D.AccessType, D.DocNumber, D.PromptFor, c.ItemNo as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentItem c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 0 "
                strSql = strSql & "and c.ItemNo = @Item_No "
                strSql = strSql & "order by c.seqNo"
                c_oCmdLabelItemRead.CommandText = strSql
                With c_oCmdLabelItemRead.Parameters
                    .Clear()
                    .Add("@Item_No", SqlDbType.Char, 30)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                strSql = "select D.AccessType, D.DocNumber, D.PromptFor, c.ItemNo as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentItem c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 1 and c.ItemNo = @prod_cat "
                strSql = strSql & "union "
                strSql = strSql & "select D.AccessType, D.DocNumber, D.PromptFor, c.ItemNo as RecType, c.Carrier, c.DocumentName, D.Orientation, c.seqNo, d.CalcCarton,D.Enabled, D.fullPath  from wsDocumentItem c "
                strSql = strSql & "inner join wsDocuments D on D.DocumentName = c.DocumentName and D.DocType = c.DocType "
                strSql = strSql & "where D.DocType = @DocType and c.Tabletype = 1 "
                strSql = strSql & "and c.ItemNo = 'ALL' "
                strSql = strSql & "order by c.seqNo "
                c_oCmdLabelItemCatRead.CommandText = strSql
                With c_oCmdLabelItemCatRead.Parameters
                    .Clear()
                    .Add("@prod_cat", SqlDbType.Char, 3)
                    .Add("@DocType", SqlDbType.Char, 30)
                End With

                strSql = "select carton_ucc128 from wspikpak where shipment = @shipment and carton = @carton "
                c_oCmdCartonRead.CommandText = strSql
                With c_oCmdCartonRead.Parameters
                    .Clear()
                    .Add("@shipment", SqlDbType.Char, 30)
                    .Add("@carton", SqlDbType.Char, 30)
                End With
            End If

        Catch ex As Exception
            'ignore errors here
        End Try
    End Sub
    ''' <summary>
    ''' Maps the label-version setting to one of three strings: a trimmed value of '6' or '2017' is
    ''' returned as is, and any other value, a missing row, a processor failure or an exception
    ''' gives '5'. Each print path passes the result to the report component before printing.
    ''' </summary>
    Private Function GetNicelLabelVerToUse() As String
        Dim sSql As String = "select stringvalue from wssettings_sql where settingname = 'NicelabelVersion'"
        Dim iRtnVal As Integer = 0
        Dim bRecFound As Boolean = False
        Dim oRtnRow As DataRow = Nothing
        Dim bRtnFound As Boolean = False
        Dim sRtnErrMsg As String = ""
        Try
            Using oCommand As New System.Data.SqlClient.SqlCommand(sSql)
                iRtnVal = c_oSqlProcessor.ReturnSingleRow(oCommand, False, oRtnRow, bRtnFound, sRtnErrMsg)
                If iRtnVal <> 0 Then
                    Return "5"
                Else
                    If bRtnFound Then
                        ' Trim means a stored '6 ' with padding still matches.
                        If oRtnRow.Item("stringvalue").ToString.Trim = "6" Then
                            Return "6"
                        Else
                            If oRtnRow.Item("stringvalue").ToString.Trim = "2017" Then
                                Return "2017"
                            End If
                        End If
                        Return "5"
                    Else
                        Return "5"
                    End If
                End If
            End Using
        Catch ex As Exception
            Return "5"
        End Try
    End Function
    ''' <summary>
    ''' Reprints a saved carrier label PDF for package iPkgNo: optionally reads an archive folder,
    ''' maps the parcel type to a template, finds the PDF in the reprint folder, sends it to the
    ''' associated printer or the screen, then moves it to the archive. Any failed step returns -1
    ''' with sRtnErrMsg; reaching the end returns the Integer default 0, including when nothing
    ''' prints because no printer is known.
    ''' </summary>
    Public Function ReprintShippingLabel(iPkgNo As Integer,
                                         ByRef colDocumentPrinters As DataStructures.DocumentPrinters,
                                         ByRef sRtnErrMsg As String) As Integer
        Dim iRtnVal As Integer = 0
        Dim sLabelArchiveFolder As String = ""

        'First check if we want to move the labels to an archive folder
        Dim sSql As String = "Select * from wssettings_sql where settingGroup = @settingGroup and SettingName = @SettingName"
        Dim oRtnRow As DataRow = Nothing
        Dim bRecsFound As Boolean = False
        ' The archive folder is read only when PPLabelMoveToArchive has IntValue 1; the same
        ' command is reused by changing both parameter values. When the first setting is missing
        ' or not 1, sLabelArchiveFolder stays blank and no move happens later.
        Using oCommand As New System.Data.SqlClient.SqlCommand(sSql)
            With oCommand.Parameters
                .AddWithValue("@settingGroup", "PikPak")
                .AddWithValue("@SettingName", "PPLabelMoveToArchive")
            End With
            iRtnVal = c_oSqlProcessor.ReturnSingleRow(oCommand, False, oRtnRow, bRecsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                Return -1
            Else
                If bRecsFound Then
                    If oRtnRow.Item("IntValue").ToString.Trim = "1" Then
                        'user wants to move all label reprints to an archive folder
                        oCommand.Parameters("@settingGroup").Value = "ws setup"
                        oCommand.Parameters("@SettingName").Value = "PPLabelArchiveFolder"
                        iRtnVal = c_oSqlProcessor.ReturnSingleRow(oCommand, False, oRtnRow, bRecsFound, sRtnErrMsg)
                        If iRtnVal <> 0 Then
                            Return -1
                        Else
                            sLabelArchiveFolder = oRtnRow.Item("stringvalue").ToString.Trim
                        End If
                    End If
                End If
            End If
        End Using

        'first we need to know which carrier we are getting this label for
        'so we can use the correct template to print the reprint
        Dim sNiceLabelVerToUse As String = GetNicelLabelVerToUse()
        ' The base names contain an asterisk, which Directory.GetFiles treats as a wildcard, so
        ' any characters may stand between the leading word and the carrier text. For tracking
        ' number 1234 the search pattern is the base name, a space, 1234 and .pdf.
        Dim sUPSTemplateName As String = "ShipRush* UPS Label for"
        Dim sFedExTemplateName As String = "ShipRush* fedex Label for"
        Dim sUSPSTemplateName As String = "ShipRush* USPS Label for"
        Dim sReprintedTemplateName As String = ""
        Dim sTrackingNo As String = ""
        Dim sPkgType As String = ""
        Dim sReprintLabelBaseName As String = ""

        bRecsFound = False
        ' Joins the package to its shipment row to get the tracking number and parcel type; a
        ' missing package row returns -1 with the package number in the message.
        sSql = "select trackingno, ParcelType  from wsPKG "
        sSql = sSql & "inner join wspkgshipment on wspkgshipment.Shipment_No = wspkg.Shipment_No "
        sSql = sSql & "where PKG_No = @Pkg_no"

        Using oCommand As New System.Data.SqlClient.SqlCommand(sSql)
            oCommand.Parameters.AddWithValue("@pkg_no", iPkgNo)
            iRtnVal = c_oSqlProcessor.ReturnSingleRow(oCommand, False, oRtnRow, bRecsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                Return -1
            Else
                If Not bRecsFound Then
                    sRtnErrMsg = "Package record not found for package number:" & iPkgNo.ToString
                    Return -1
                Else
                    ' Null parcel type and tracking number become blank. The parcel type picks the
                    ' template: 'USPS' or 'P' gives USPSReprint, 'FEDEX' or 'F' gives
                    ' FedExReprint, and anything else, blank included, falls to UPSReprint.
                    If Not IsDBNull(oRtnRow.Item("ParcelType")) Then
                        sPkgType = oRtnRow.Item("ParcelType").ToString.Trim.ToUpper
                    End If

                    If Not IsDBNull(oRtnRow.Item("trackingno")) Then
                        sTrackingNo = oRtnRow.Item("trackingno").ToString.Trim
                    End If

                    'UpperCaseNeeded
                    Select Case sPkgType.ToUpper.ToString
                        Case "USPS", "P"
                            sReprintedTemplateName = "USPSReprint"
                        Case "FEDEX", "F"
                            sReprintedTemplateName = "FedExReprint"
                        Case Else
                            sReprintedTemplateName = "UPSReprint"
                    End Select

                    ' Turns the template name into the file-name base; the template name itself is
                    ' kept because it is also the document name used to find a printer
                    ' association.
                    Select Case sReprintedTemplateName.Trim.ToUpper
                        Case "FedExReprint".ToUpper
                            sReprintLabelBaseName = sFedExTemplateName
                        Case "USPSReprint".ToUpper
                            sReprintLabelBaseName = sUSPSTemplateName
                        Case Else
                            sReprintLabelBaseName = sUPSTemplateName
                    End Select
                End If
            End If
        End Using

        'Get the folder in agility that has all available reprinted labels
        bRecsFound = False
        ' The reprint folder comes from the PPLabelReprintFolder setting; it must exist as a row,
        ' be non-blank and exist on disk, and the tracking number must be non-blank because the
        ' file name is built from it.
        sSql = "SELECT stringvalue,longvalue, SettingName AS setting, IntValue " _
             & " FROM wsSettings_sql WHERE SettingName = 'PPLabelReprintFolder'"

        Using oCommand As New System.Data.SqlClient.SqlCommand(sSql)
            iRtnVal = c_oSqlProcessor.ReturnSingleRow(oCommand, False, oRtnRow, bRecsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                sRtnErrMsg = "Failed reading wssettings table for Reprint Folder location"
                Return -1
            Else
                If Not bRecsFound Then
                    sRtnErrMsg = "Failed to find reprint label folder location entry in the wssettings table.  Check your ShipRush settings under APS options."
                    Return -1
                Else
                    Dim sLabelReprintFolder As String = ""
                    sLabelReprintFolder = oRtnRow.Item("StringValue").ToString.Trim
                    If sLabelReprintFolder.Trim = "" Then
                        sRtnErrMsg = "No entry has been made for reprint label folder location entry in the wssettings table.  Check your ShipRush settings under APS options."
                        Return -1
                    Else
                        If Not System.IO.Directory.Exists(sLabelReprintFolder) Then
                            sRtnErrMsg = "The folder name entered as the Label Reprint folder on the Agility\Options\Pickpack\Shipping screen does not exist." & vbCrLf & sLabelReprintFolder.Trim & "  Check your ShipRush settings under APS options."
                            Return -1
                        Else
                            If sTrackingNo.Trim = "" Then
                                sRtnErrMsg = "The tracking number is blank, must have a valid tracking number."
                                Return -1
                            Else

                                Dim sLabelName As String = ""
                                Dim sLabelNameWithoutExtension As String
                                sLabelName = sReprintLabelBaseName & " " & sTrackingNo
                                Dim sFoundReprintLabel As String = ""
                                ' GetFiles searches only the top folder. The first match's name
                                ' without .pdf replaces sTrackingNo, so from here on sTrackingNo
                                ' holds the whole file base name used for printing and archiving;
                                ' with several matches the first in the returned order wins.
                                Dim aFoundReprintLabel() As String = System.IO.Directory.GetFiles(sLabelReprintFolder & "\", sLabelName.Trim & ".pdf")
                                If aFoundReprintLabel.Length > 0 Then

                                    For Each sLabel As String In aFoundReprintLabel
                                        sTrackingNo = System.IO.Path.GetFileNameWithoutExtension(sLabel)
                                        Exit For
                                    Next
                                Else
                                    sRtnErrMsg = "No reprint PDF file exists for tracking number (" & sLabelReprintFolder & "\" & sLabelName.Trim & ".pdf)" & vbCrLf & "If this is your first time using this feature please contact your Fenbenex consultant"
                                    Return -1
                                End If

                                ' The archive folder is checked before printing, so a wrong folder
                                ' stops the reprint instead of failing after the label has already
                                ' printed.
                                If sLabelArchiveFolder.Trim <> "" Then
                                    If Not System.IO.Directory.Exists(sLabelArchiveFolder) Then
                                        sRtnErrMsg = "The folder name entered as the Label Archive folder on the Agility\Options\Pickpack\Shipping screen does not exist." & vbCrLf & sLabelArchiveFolder.Trim & "  Check your ShipRush settings under APS options."
                                        Return -1
                                    End If
                                End If

                                Using ofrmReport As New Fenbenex.AllPrint.Report()
                                    ofrmReport.NiceLabelVerToUse = sNiceLabelVerToUse

                                    ' Looks up an association with the fixed type 'PKGPLR' and the
                                    ' template name. Without one it falls back to c_sPrinterName
                                    ' with blank paper size, and a blank name marks the job
                                    ' cancelled, so the block below is skipped and the method
                                    ' returns 0.
                                    Dim oDocumentPrinter As DataStructures.DocumentPrinter = Nothing
                                    If colDocumentPrinters.Count > 0 Then
                                        oDocumentPrinter = colDocumentPrinters.FindPrinterObject("PKGPLR", sReprintedTemplateName)
                                    End If
                                    If oDocumentPrinter Is Nothing Then
                                        oDocumentPrinter = New DataStructures.DocumentPrinter("PKGPLR", sReprintedTemplateName, c_sPrinterName, "")
                                        If oDocumentPrinter.PrinterName.Trim = "" Then
                                            oDocumentPrinter.PrintingCancelled = True
                                        End If
                                    End If
                                    Dim sPrinterName As String = ""
                                    If Not oDocumentPrinter.PrintingCancelled And oDocumentPrinter.PrinterName.Trim <> "" Then
                                        ' The printer name 'PRINT TO SCREEN', trimmed and in any
                                        ' case, means screen output with no printer; any other
                                        ' name prints to that printer. The choice is written to
                                        ' c_eDestination, which later calls on this instance also
                                        ' read.
                                        If oDocumentPrinter.PrinterName.Trim.ToUpper = "PRINT TO SCREEN" Then
                                            c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationScreen
                                            sPrinterName = ""
                                        Else
                                            c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationPrinter
                                            sPrinterName = oDocumentPrinter.PrinterName
                                        End If

                                        ' ShowReport opens this file name inside the folder passed
                                        ' to it, the reprint folder.
                                        ofrmReport.ReportProperties.ReportFullName = sTrackingNo.Trim & ".pdf"
                                        ofrmReport.PrinterName = sPrinterName
                                        ofrmReport.Destination = c_eDestination

                                        iRtnVal = ofrmReport.ShowReport(sLabelReprintFolder, sRtnErrMsg)
                                        If iRtnVal <> 0 Then
                                            Return -1
                                        Else
                                            ' After a successful print the PDF moves to the
                                            ' archive only if no file of that name is already
                                            ' there; otherwise it stays in the reprint folder. A
                                            ' failed move returns -1 even though the label has
                                            ' printed.
                                            If sLabelArchiveFolder.Trim <> "" Then
                                                Try
                                                    If Not System.IO.File.Exists(sLabelArchiveFolder & "\" & sTrackingNo.Trim & ".pdf") Then
                                                        System.IO.File.Move(sLabelReprintFolder & "\" & sTrackingNo.Trim & ".pdf", sLabelArchiveFolder.Trim & "\" & sTrackingNo.Trim & ".pdf")
                                                    End If
                                                Catch ex As Exception
                                                    sRtnErrMsg = "Failed to move label (" & sTrackingNo.Trim & ".pdf) to the archive folder(" & sLabelArchiveFolder.Trim & ") :" & ex.Message
                                                    Return -1
                                                End Try
                                            End If
                                        End If
                                    End If
                                End Using

                            End If
                        End If
                    End If
                End If
            End If
        End Using
    End Function
    ''' <summary>
    ''' The PrintDocuments overloads differ only in the arguments they take: missing customer and
    ''' item become empty strings, a missing order quantity 0, a missing carrier the enum default 0,
    ''' and a missing printer collection an empty one, so every document falls back to
    ''' c_sPrinterName. None declares a return type, so under Option Strict Off they return Object
    ''' holding PrintDocumentsInternal's Integer.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal sCustomerNo As String,
                                   ByVal sItemNo As String,
                                   ByVal dOrderQty As Double,
                                   ByVal eCarrierType As CarrierTypeEnum,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim iRtnVal As Integer = 0
        'The colDocumentPrinters is missing in this signature so pass in an empty object so the generic function can be called
        Dim colDocumentPrinters As New DataStructures.DocumentPrinters
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' With no order quantity a CalcCarton document computes 0 copies, which PrintDocumentsInternal
    ''' raises to 1 unless PromptFor makes it use iNoOfCopies.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal sCustomerNo As String,
                                   ByVal sItemNo As String,
                                   ByVal eCarrierType As CarrierTypeEnum,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim iRtnVal As Integer = 0
        Dim dOrderQty As Double = 0
        'The colDocumentPrinters is missing in this signature so pass in an empty object so the generic function can be called
        Dim colDocumentPrinters As New DataStructures.DocumentPrinters
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Customer and item are blank here, so GetProdCategoryCustType skips both lookups and the
    ''' document query runs with all four keys blank.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim sCustomerNo As String = ""
        Dim sItemNo As String = ""
        Dim eCarrierType As CarrierTypeEnum
        Dim dOrderQty As Double = 0
        Dim iRtnVal As Integer = 0
        'The colDocumentPrinters is missing in this signature so pass in an empty object so the generic function can be called
        Dim colDocumentPrinters As New DataStructures.DocumentPrinters
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Customer and item are given, but the order quantity is 0 and the printer collection is a new
    ''' empty one.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal sCustomerNo As String,
                                   ByVal sItemNo As String,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim eCarrierType As CarrierTypeEnum
        Dim dOrderQty As Double = 0
        Dim iRtnVal As Integer = 0
        'The colDocumentPrinters is missing in this signature so pass in an empty object so the generic function can be called
        Dim colDocumentPrinters As New DataStructures.DocumentPrinters
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Full form: the caller's printer collection is passed ByRef and searched with
    ''' FindPrinterObject for each document.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal sCustomerNo As String,
                                   ByVal sItemNo As String,
                                   ByVal dOrderQty As Double,
                                   ByVal eCarrierType As CarrierTypeEnum,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByRef colDocumentPrinters As DataStructures.DocumentPrinters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim iRtnVal As Integer = 0
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Same as the full form with order quantity 0.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal sCustomerNo As String,
                                   ByVal sItemNo As String,
                                   ByVal eCarrierType As CarrierTypeEnum,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByRef colDocumentPrinters As DataStructures.DocumentPrinters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim iRtnVal As Integer = 0
        Dim dOrderQty As Double = 0
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Caller's printer collection with blank customer, item and order quantity.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByRef colDocumentPrinters As DataStructures.DocumentPrinters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim iRtnVal As Integer = 0
        Dim sCustomerNo As String = ""
        Dim sItemNo As String = ""
        Dim dOrderQty As Double = 0
        Dim eCarrierType As CarrierTypeEnum
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Caller's printer collection with order quantity 0 and the default carrier.
    ''' </summary>
    Public Function PrintDocuments(ByVal sApplicationPath As String,
                                   ByVal sDocType As String,
                                   ByVal sCustomerNo As String,
                                   ByVal sItemNo As String,
                                   ByVal colRptParameters As DataStructures.DocumentParameters,
                                   ByRef colDocumentPrinters As DataStructures.DocumentPrinters,
                                   ByVal iNoOfCopies As Short,
                                   ByRef sRtnErrMsg As String)
        Dim iRtnVal As Integer = 0
        Dim eCarrierType As CarrierTypeEnum
        Dim dOrderQty As Double = 0
        iRtnVal = PrintDocumentsInternal(sApplicationPath, sDocType, sCustomerNo, sItemNo, dOrderQty, eCarrierType, colRptParameters, colDocumentPrinters, iNoOfCopies, sRtnErrMsg)
        Return iRtnVal
    End Function

    ''' <summary>
    ''' Writes the stored file of every document whose type is in colDocTypes into sLocalPath, named
    ''' DocumentName plus an extension from the last three letters of fullPath. Row failures do not
    ''' stop the loop; each replaces sRtnErrMsg, so only the last is kept, and the function still
    ''' returns the Integer default 0 once the list query has succeeded.
    ''' </summary>
    Public Function SaveDocumentsToLocal(ByVal sLocalPath As String,
                                         ByVal colDocTypes As Collection,
                                         ByVal bIsSAP As Boolean,
                                         ByRef sRtnErrMsg As String) As Integer

        '******************************************************************************
        'Writes all reports out to their local temp folder (most likely from a copy from remote)
        '******************************************************************************
        Dim sSql As String = ""
        Dim iRtnVal As Integer
        Dim dsDocuments As New DataSet
        Dim bRowsFound As Boolean
        Dim oRow As DataRow

        Try

            Dim sDocType As String = ""
            Dim sDocTypeQueryString As String = ""
            Dim oCmdDocuments As New System.Data.SqlClient.SqlCommand
            Dim iDocTypeIndex As Integer = 0
            ' Builds one parameter per type so no value enters the SQL text: types 'pal' and 'Inv'
            ' add @DocType0 = 'PAL' and @DocType1 = 'INV' and the list '(@DocType0, @DocType1)'.
            For Each sDocType In colDocTypes
                Dim sParamName As String = "@DocType" & iDocTypeIndex.ToString
                oCmdDocuments.Parameters.AddWithValue(sParamName, sDocType.Trim.ToUpper)
                If sDocTypeQueryString.Trim = "" Then
                    sDocTypeQueryString = "(" & sParamName
                Else
                    sDocTypeQueryString = sDocTypeQueryString & ", " & sParamName
                End If
                iDocTypeIndex += 1
            Next

            If sDocTypeQueryString.Trim <> "" Then
                sDocTypeQueryString = sDocTypeQueryString & ")"
            Else
                sDocTypeQueryString = sDocTypeQueryString & "()"
            End If

            sSql = "select DocumentName, ID, fullPath from wsDocuments where doctype in " & sDocTypeQueryString
            oCmdDocuments.CommandText = sSql
            iRtnVal = c_oSqlProcessor.ReturnValues(oCmdDocuments, False, dsDocuments, bRowsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                Return -1
            Else
                ' ReturnValues fills a DataSet here and the loop reads its first table.
                If IsNothing(dsDocuments) Then
                    Exit Try
                Else
                    Dim iDocID As Integer = 0
                    Dim sDocumentName As String = ""
                    Dim bExistsFailed As Boolean = False
                    For Each oRow In dsDocuments.Tables(0).Rows
                        ' Old copies are deleted first so a document whose file type changed
                        ' leaves no stale file of the old type. If any delete fails, bExistsFailed
                        ' skips the row and leaves the existing files alone.
                        Try
                            bExistsFailed = False
                            Try
                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt")
                                End If
                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb")
                                End If
                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl")
                                End If
                            Catch ex As Exception
                                bExistsFailed = True
                            End Try
                            If Not bExistsFailed Then
                                Dim byAttachment() As Byte = Nothing
                                sDocumentName = oRow.Item("fullpath").ToString.Trim
                                iDocID = CInt(oRow.Item("id"))
                                ' The attachment is fetched by the numeric ID from the list query;
                                ' iDocID comes from CInt, so the text holds only digits and an
                                ' optional sign.
                                sSql = "select attachment from wsDocuments where id = " & iDocID
                                iRtnVal = c_oSqlProcessor.GetAttachment(sSql, False, bIsSAP, byAttachment, sRtnErrMsg)
                                If iRtnVal = 0 Then
                                    ' A fullPath ending in 'label.LBL' gives 'LBL' and writes
                                    ' DocumentName.lbl; a fullPath of three characters or fewer,
                                    ' or any other ending, gives .unk. A failed GetAttachment
                                    ' writes nothing and leaves its message in sRtnErrMsg.
                                    If sDocumentName.Length > 3 Then
                                        Select Case sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper
                                            Case "RPT"
                                                CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt", byAttachment)
                                            Case "LBL"
                                                CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl", byAttachment)
                                            Case "PDF"
                                                CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".pdf", byAttachment)
                                            Case "WLB"
                                                CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb", byAttachment)
                                            Case Else
                                                CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".unk", byAttachment)
                                        End Select
                                    Else
                                        CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".unk", byAttachment)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' The message picks its extension from fullPath in the same way as the
                            ' write above, so it names the file that was being written.
                            If sDocumentName.Length > 3 Then
                                Select Case sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper
                                    Case "RPT"
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt :" & ex.Message
                                    Case "WLB"
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb :" & ex.Message
                                    Case "LBL"
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl :" & ex.Message
                                    Case "PDF"
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".pdf :" & ex.Message
                                    Case Else
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".unk :" & ex.Message
                                End Select
                            Else
                                sRtnErrMsg = "SaveDocumentsToLocal:Unknown error:" & ex.Message
                            End If
                        End Try
                    Next

                End If
            End If
        Catch ex As Exception
            sRtnErrMsg = "SaveReportsToLocal A:" & ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Single-type variant used by the SaveDocumentsToLocal overloads that hand the rows back: the
    ''' document rows come out through dtRtnDocumentsToPrint for the caller to print from. Unlike
    ''' the collection variant, any row failure or unknown extension returns -1 at once, leaving
    ''' later documents unwritten.
    ''' </summary>
    Public Function SaveDocumentsToLocalInternal(ByVal sDocType As String,
                                         ByVal sLocalPath As String,
                                         ByVal bIsSAP As Boolean,
                                         ByRef dtRtnDocumentsToPrint As DataTable,
                                         ByRef sRtnErrMsg As String) As Integer

        '******************************************************************************
        'Writes all reports out to their local temp folder (most likely from a copy from remote)
        '******************************************************************************
        Dim sSql As String = ""
        Dim iRtnVal As Integer

        Dim oRow As DataRow
        Dim bRowsFound As Boolean

        Try

            sSql = "select DocumentName, ID,fullPath from wsDocuments where doctype = @Doctype"
            Dim oCmd As New System.Data.SqlClient.SqlCommand(sSql)
            With oCmd.Parameters
                .Clear()
                ' The type goes in as a 30-character Char parameter, the same size the prepared
                ' commands use for @DocType.
                .Add("@Doctype", SqlDbType.Char, 30).Value = sDocType
            End With

            iRtnVal = c_oSqlProcessor.ReturnValues(oCmd, False, dtRtnDocumentsToPrint, bRowsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                Return -1
            Else
                If IsNothing(dtRtnDocumentsToPrint) Then
                    Exit Try
                Else
                    Dim iDocID As Integer = 0
                    Dim sDocumentName As String = ""
                    ' When bRowsFound is False nothing is written and the method returns the
                    ' Integer default 0 with the table as ReturnValues left it.
                    If bRowsFound Then
                        For Each oRow In dtRtnDocumentsToPrint.Rows

                            Try
                                ' Deletes all five possible copies before writing; a failed delete
                                ' falls into this row's Catch and the method returns -1.
                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt")
                                End If

                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb")
                                End If

                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl")
                                End If

                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".pdf") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".pdf")
                                End If

                                If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".jpg") Then
                                    System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".jpg")
                                End If

                                Dim byAttachment() As Byte
                                sDocumentName = oRow.Item("fullpath").ToString.Trim
                                iDocID = CInt(oRow.Item("id"))
                                sSql = "select attachment from wsDocuments where id = " & iDocID
                                iRtnVal = c_oSqlProcessor.GetAttachment(sSql, False, bIsSAP, byAttachment, sRtnErrMsg)
                                If iRtnVal = 0 Then
                                    ' Accepted endings are RPT, WLB, LBL, PDF and JPG. A fullPath
                                    ' of three characters or fewer is written as .rpt, and any
                                    ' other ending returns -1 with an invalid-type message.
                                    If sDocumentName.Length > 3 Then
                                        If sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "RPT" Then
                                            CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt", byAttachment)
                                        ElseIf sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "WLB" Then
                                            CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb", byAttachment)
                                        ElseIf sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "LBL" Then
                                            CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl", byAttachment)
                                        ElseIf sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "PDF" Then
                                            CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".pdf", byAttachment)
                                        ElseIf sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "JPG" Then
                                            CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".jpg", byAttachment)
                                        Else
                                            sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & " Invalid file type"
                                            Return -1
                                        End If
                                    Else
                                        CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt", byAttachment)
                                    End If
                                End If
                            Catch ex As Exception
                                If sDocumentName.Length > 3 Then
                                    If sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "RPT" Then
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt :" & ex.Message
                                        Return -1
                                    ElseIf sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "PDF" Then
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".pdf :" & ex.Message
                                        Return -1
                                    ElseIf sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "WLB" Then
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".wlb :" & ex.Message
                                        Return -1
                                    ElseIf sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "JPG" Then
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & "jpg :" & ex.Message
                                        Return -1
                                    Else
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl :" & ex.Message
                                        Return -1
                                    End If
                                Else
                                    sRtnErrMsg = "SaveDocumentsToLocal:Unknown error:" & ex.Message
                                    Return -1
                                End If
                            End Try
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            sRtnErrMsg = "SaveDocumentsToLocal:" & ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' sWebReportRepositoryPath is a blank local here, so the folder comes from TrxCommon's Docs
    ''' folder lookup and is returned in sRtnDocuemntsPath for the caller to read the files from. If
    ''' the lookup fails its message is prefixed, but the save still runs with whatever path came
    ''' back and its result is what gets returned.
    ''' </summary>
    Public Function SaveDocumentsToLocal(ByVal sDocType As String,
                                         ByVal bIsSAP As Boolean,
                                         ByRef dtRtnDocumentsToPrint As DataTable,
                                         ByRef sRtnDocuemntsPath As String,
                                         ByRef sRtnErrMsg As String) As Integer
        Dim iRtnVal As Integer = 0
        Dim oTrxCommon As New TrxCommon
        Dim sWebReportRepositoryPath As String = ""
        Dim sLocalPath As String = sWebReportRepositoryPath
        If sLocalPath.Trim <> "" Then
            sRtnDocuemntsPath = sLocalPath
        Else
            iRtnVal = oTrxCommon.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.Docs, sRtnDocuemntsPath, sRtnErrMsg)
        End If
        If iRtnVal <> 0 Then
            sRtnErrMsg = "Error retrieving Docs path from your Application Data folder:" & sRtnErrMsg
        End If
        iRtnVal = SaveDocumentsToLocalInternal(sDocType, sRtnDocuemntsPath, bIsSAP, dtRtnDocumentsToPrint, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Same as the previous overload except that a non-blank sWebReportRepositoryPath is used
    ''' directly and returned as sRtnDocuemntsPath, skipping the folder lookup.
    ''' </summary>
    Public Function SaveDocumentsToLocal(ByVal sDocType As String,
                                         ByVal bIsSAP As Boolean,
                                         ByVal sWebReportRepositoryPath As String,
                                         ByRef dtRtnDocumentsToPrint As DataTable,
                                         ByRef sRtnDocuemntsPath As String,
                                         ByRef sRtnErrMsg As String) As Integer
        Dim iRtnVal As Integer = 0
        Dim oTrxCommon As New TrxCommon
        Dim sLocalPath As String = sWebReportRepositoryPath
        If sLocalPath.Trim <> "" Then
            sRtnDocuemntsPath = sLocalPath
        Else
            iRtnVal = oTrxCommon.GetFenbenexAppFolder(TrxCommon.SettingsFolderType.Docs, sRtnDocuemntsPath, sRtnErrMsg)
        End If
        If iRtnVal <> 0 Then
            sRtnErrMsg = "Error retrieving Docs path from your Application Data folder:" & sRtnErrMsg
        End If
        iRtnVal = SaveDocumentsToLocalInternal(sDocType, sRtnDocuemntsPath, bIsSAP, dtRtnDocumentsToPrint, sRtnErrMsg)
        Return iRtnVal
    End Function
    ''' <summary>
    ''' Writes one type's documents into a caller-given folder and discards the returned row table.
    ''' </summary>
    Public Function SaveDocumentsToLocal(ByVal sDocType As String, ByVal sLocalPath As String, ByVal bIsSAP As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim iRtnVal As Integer = 0
        Dim dtRtnDocumentsToPrint As New DataTable
        iRtnVal = SaveDocumentsToLocalInternal(sDocType, sLocalPath, bIsSAP, dtRtnDocumentsToPrint, sRtnErrMsg)
        Return iRtnVal
    End Function

    ''' <summary>
    ''' Writes the documents of a fixed list of twelve types into sLocalPath. A fullPath ending in
    ''' RPT is written as .rpt, any other fullPath longer than three characters as .lbl, and a
    ''' shorter one as .rpt. Row failures are recorded in sRtnErrMsg and the loop continues.
    ''' </summary>
    Public Function SaveDocumentsToLocal(ByVal sLocalPath As String,
                                         ByVal bIsSAP As Boolean,
                                         ByRef sRtnErrMsg As String) As Integer

        '******************************************************************************
        'Writes all report settings out to their local temp folder (most likely from a copy from remote)
        '******************************************************************************
        Dim sSql As String = ""
        Dim iRtnVal As Integer = 0
        Dim dsDocuments As New DataSet
        Dim bRowsFound As Boolean = 0
        Dim oRow As DataRow

        Try

            sSql = "select DocumentName, ID,fullPath from wsDocuments where doctype in ('PAL','CAL','INV','CAC','SHD','LPP','SFC','PCK','PPK', 'LPO', 'STD', 'SHPL')"
            iRtnVal = c_oSqlProcessor.ReturnValues(sSql, False, dsDocuments, bRowsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                Return -1
            Else
                If IsNothing(dsDocuments) Then
                    Exit Try
                Else
                    Dim iDocID As Integer = 0
                    Dim sDocumentName As String = ""
                    ' A DataSet with no table or no rows exits the Try and returns the Integer
                    ' default 0 with nothing written.
                    If dsDocuments.Tables.Count = 0 Then
                        Exit Try
                    ElseIf dsDocuments.Tables(0).Rows.Count = 0 Then
                        Exit Try
                    Else
                        Dim bExistsFailed As Boolean = False
                        For Each oRow In dsDocuments.Tables(0).Rows
                            Try
                                bExistsFailed = False
                                Try
                                    If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt") Then
                                        System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt")
                                    End If
                                    If System.IO.File.Exists(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl") Then
                                        System.IO.File.Delete(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl")
                                    End If
                                Catch ex As Exception
                                    bExistsFailed = True
                                End Try
                                ' Only .rpt and .lbl copies were deleted above, matching the only
                                ' two extensions this variant writes.
                                If Not bExistsFailed Then
                                    Dim byAttachment() As Byte
                                    sDocumentName = oRow.Item("fullpath").ToString.Trim
                                    iDocID = CInt(oRow.Item("id"))
                                    sSql = "select attachment from wsDocuments where id = " & iDocID
                                    iRtnVal = c_oSqlProcessor.GetAttachment(sSql, False, bIsSAP, byAttachment, sRtnErrMsg)
                                    If iRtnVal = 0 Then
                                        If sDocumentName.Length > 3 Then
                                            If sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "RPT" Then
                                                CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt", byAttachment)
                                            Else
                                                CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl", byAttachment)
                                            End If
                                        Else
                                            CreateFile(sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt", byAttachment)
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                If sDocumentName.Length > 3 Then
                                    If sDocumentName.Substring(sDocumentName.Length - 3, 3).ToUpper = "RPT" Then
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".rpt :" & ex.Message
                                    Else
                                        sRtnErrMsg = "Failed saving document to local:" & sLocalPath & "\" & oRow.Item("DocumentName").ToString.Trim & ".lbl :" & ex.Message
                                    End If
                                Else
                                    sRtnErrMsg = "SaveDocumentsToLocal:Unknown error:" & ex.Message
                                End If
                            End Try
                        Next

                    End If
                End If
            End If
        Catch ex As Exception
            sRtnErrMsg = "SaveReportsToLocal B:" & ex.Message
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' sTargetDir receives the full file path, folder plus name and extension. FileMode.Create
    ''' replaces any existing file, and the file is created before writing, so a Nothing array or a
    ''' failed write leaves an empty or partial file; Close runs in Finally and the exception then
    ''' reaches the caller's Catch.
    ''' </summary>
    Public Sub CreateFile(sTargetDir As String, ByVal sAttachment() As Byte)
        Dim FileSize As UInt32
        Dim iRtn As Integer = 0
        Dim objFS As System.IO.FileStream = New System.IO.FileStream(sTargetDir, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        Try
            objFS.Write(sAttachment, 0, sAttachment.Length)
        Finally
            objFS.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the documents to print for a type, customer and item through dtRtnDefaultDocuments.
    ''' If both assignment tables lack the excludeDefaults column, it returns 0 with
    ''' bRtnRecordsFound False and the table as passed in; PrintDocumentsInternal passes Nothing, so
    ''' it then prints nothing. Otherwise it resolves the customer type and product category and
    ''' runs the combined query.
    ''' </summary>
    Public Function GetDefaultDocuments(ByVal sDocType As String,
                                        ByVal sCustomer As String,
                                        ByVal sItemNo As String,
                                        ByRef bRtnRecordsFound As Boolean,
                                        ByRef dtRtnDefaultDocuments As DataTable,
                                        ByRef sRtnErrMsg As String) As Integer
        bRtnRecordsFound = False

        Try
            Dim iRtnVal As Integer = 0

            'Check to see if the DB has the new col in the wsDocumentsCustomer table
            'If not, don't run the code as its not set up to return records if the old report name is in the 
            'customer table and therefore not a default anymore
            Dim dtTempTable As DataTable = Nothing
            iRtnVal = c_oSqlProcessor.ReturnValues(c_oCmdCheckForNewCol, False, dtTempTable, bRtnRecordsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                sRtnErrMsg = "GetDefaultDocuments:" & sRtnErrMsg
                iRtnVal = -1
                Return -1
            Else
                If bRtnRecordsFound Then
                    ' Exactly two rows means both tables have the column; one row means one table
                    ' lacks it, and the query is skipped.
                    If Not dtTempTable.Rows.Count = 2 Then
                        bRtnRecordsFound = False
                        Exit Try
                    End If
                Else
                    bRtnRecordsFound = False
                    Exit Try
                End If
            End If

            Dim sCustType As String = ""
            Dim sProdCat As String = ""
            Dim iNoOfCopiesFromItemTable As Short = 0
            iRtnVal = GetProdCategoryCustType(sCustomer, sItemNo, sCustType, sProdCat, iNoOfCopiesFromItemTable, sRtnErrMsg)
            If iRtnVal <> 0 Then
                sRtnErrMsg = "GetDefaultDocuments:" & sRtnErrMsg
                iRtnVal = -1
                Return -1
            End If
            ' Blank customer or item leave the customer type or product category blank, and those
            ' blanks are sent as the keys.
            With c_oCmdGetDocuments.Parameters
                .Item("@DocType").Value = sDocType
                .Item("@CusNumber").Value = sCustomer
                .Item("@CusType").Value = sCustType
                .Item("@ItemNo").Value = sItemNo
                .Item("@ProdCat").Value = sProdCat
            End With
            ' A failed query sets iRtnVal to -1, but the debug dialog below is still shown before
            ' the value is returned.
            iRtnVal = c_oSqlProcessor.ReturnValues(c_oCmdGetDocuments, False, dtRtnDefaultDocuments, bRtnRecordsFound, sRtnErrMsg)
            If iRtnVal <> 0 Then
                sRtnErrMsg = "GetDefaultDocuments:" & sRtnErrMsg
                iRtnVal = -1
            End If
            ' The debug dialog shows the query text, the four keys and the row count, with 0 when
            ' no rows were found.
            If c_bDebugMode Then
                Using oDebugDialog As New frmDocPrintDebug()
                    oDebugDialog.SqlTextDetail = c_oCmdGetDocuments.CommandText
                    oDebugDialog.lblDocType.Text = sDocType
                    oDebugDialog.lblCustomer.Text = sCustomer
                    oDebugDialog.lblCustType.Text = sCustType
                    oDebugDialog.lblItemNo.Text = sItemNo
                    oDebugDialog.lblProdCat.Text = sProdCat
                    If Not bRtnRecordsFound Then
                        oDebugDialog.lblCount.Text = 0
                    Else
                        oDebugDialog.lblCount.Text = dtRtnDefaultDocuments.Rows.Count.ToString.Trim
                    End If
                    oDebugDialog.ShowDialog()
                End Using
            End If
            Return iRtnVal

        Catch ex As Exception
            sRtnErrMsg = "GetDefaultDocuments:" & ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Reads the DebugPrinting setting into c_bDebugMode; PrintDocumentsInternal calls this first,
    ''' so a run's debug messages follow the setting as it stands when the run starts.
    ''' </summary>
    Private Sub CheckIfDebugTurnedOn()
        Dim oDebug As New Fenbenex.AllPrint.cDebug
        c_bDebugMode = oDebug.DebugPrinting.Value
    End Sub

    ''' <summary>
    ''' Fills the customer type and product category for the document queries and sets
    ''' iNoOfCopiesFromItemTable from cube_qty_per. Each lookup is skipped when its key is blank,
    ''' and when the item row is missing the category and count keep the caller's values. Success
    ''' falls off the end and returns the Integer default 0.
    ''' </summary>
    Private Function GetProdCategoryCustType(ByVal sCustomerNo As String,
                                             ByVal sItemNo As String,
                                             ByRef sRtnCustType As String,
                                             ByRef sRtnProdCat As String,
                                             ByRef iNoOfCopiesFromItemTable As Short,
                                             ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iRtnVal As Integer = 0
            Dim oRtnytItemRow As DataRow
            Dim bTrxFound As Boolean

            ' Blank or padded customer numbers are tested after Trim, so a customer number of
            ' spaces also skips the lookup.
            If sCustomerNo.Trim <> "" Then
                With c_oCmdGetCustType.Parameters
                    .Item("@customer").Value = sCustomerNo
                End With
                iRtnVal = c_oSqlProcessor.ReturnSingleValue(c_oCmdGetCustType, False, sRtnCustType, sRtnErrMsg)
                If iRtnVal <> 0 Then
                    sRtnErrMsg = "ReturnDocuments:CmdGetCustType:" & sRtnErrMsg
                    Return -1
                End If
                sRtnCustType = sRtnCustType.Trim
            End If

            'Get prod cat from item no
            oRtnytItemRow = Nothing
            bTrxFound = False

            If sItemNo.Trim <> "" Then
                With c_oCmdGetProdCat.Parameters
                    .Item("@Item_No").Value = sItemNo
                End With
                iRtnVal = c_oSqlProcessor.ReturnSingleRow(c_oCmdGetProdCat, False, oRtnytItemRow, bTrxFound, sRtnErrMsg)
                If iRtnVal <> 0 Then
                    sRtnErrMsg = "ReturnDocuments:CmdGetProdCat:" & sRtnErrMsg
                    Return -1
                Else
                    If bTrxFound Then
                        sRtnProdCat = oRtnytItemRow.Item("prod_cat").ToString.Trim
                        iNoOfCopiesFromItemTable = CInt(IIf(IsDBNull(oRtnytItemRow.Item("cube_qty_per")), 1, CInt(oRtnytItemRow.Item("cube_qty_per"))))
                        ' A count below 1 becomes 1: 0 or -2 give 1 and 12 stays 12, so the later
                        ' division never divides by zero.
                        If iNoOfCopiesFromItemTable < 1 Then iNoOfCopiesFromItemTable = 1
                    End If
                End If
            End If


        Catch ex As Exception
            sRtnErrMsg = "ReturnDocuments:" & ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Shared worker of every PrintDocuments overload. It validates the path, resolves customer
    ''' type and product category, gets the rows from GetDefaultDocuments, then for each row works
    ''' out printer, destination, copies and paper size and calls DoPrinting. The first DoPrinting
    ''' failure returns its code, so later documents are not printed, and sStep names the last stage
    ''' reached in any unexpected exception's message.
    ''' </summary>
    Private Function PrintDocumentsInternal(ByVal sApplicationPath As String,
                                            ByVal sDocType As String,
                                            ByVal sCustomerNo As String,
                                            ByVal sItemNo As String,
                                            ByVal dOrderQty As Double,
                                            ByVal eCarrierType As CarrierTypeEnum,
                                            ByRef colRptParameters As DataStructures.DocumentParameters,
                                            ByRef colDocumentPrinters As DataStructures.DocumentPrinters,
                                            ByVal iNoCopies As Short,
                                            ByRef sRtnErrMsg As String) As Integer
        Dim sStep As String = "Start"
        Try
            ' The debug flag is read before anything else so every message in this run follows the
            ' current setting.
            CheckIfDebugTurnedOn()

            If c_bDebugMode Then
                XtraMessageBox.Show("Debug mode is turned on.", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' A copy count below 1 becomes 1; this caller count is used only for documents whose
            ' PromptFor flag is set.
            If iNoCopies < 1 Then iNoCopies = 1

            ' sApplicationPath is the folder DoPrinting reads each document file from, so a blank
            ' value stops the run with -1.
            If sApplicationPath.Trim = "" Then
                sRtnErrMsg = "ReturnDocuments:You must provide a value for the sApplicationPath parameter"
                Return -1
            End If
            sStep = "DefaultPrinterName"
            ' Both default-printer blocks run only when c_bUseNewLogic is False: they capture the
            ' default printer and, if neither it nor c_sPrinterName is set, ask the user to choose
            ' one or fail.
            If Not c_bUseNewLogic Then
                c_sDefaultPrinter = DefaultPrinterName()
                If c_sDefaultPrinter Is Nothing Then
                    c_sDefaultPrinter = ""
                End If
            End If

            If c_sPrinterName Is Nothing Then c_sPrinterName = ""
            sStep = "DefaultPrinterName2"
            If Not c_bUseNewLogic Then
                If c_sPrinterName.Trim = "" And c_sDefaultPrinter.Trim = "" Then
                    Dim ofrmPrinterSelect As New frmChoosePrinter()
                    If ofrmPrinterSelect.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        c_sPrinterName = ofrmPrinterSelect.SelectedPrinter
                    End If
                    ofrmPrinterSelect.Dispose()
                    ofrmPrinterSelect = Nothing
                    If c_sPrinterName.Trim = "" Then
                        sRtnErrMsg = "No printer name passed, no default printer defined and no printer selected from printer list"
                        Return -1
                    End If
                End If
            End If
            sStep = "PrintDocumentsInternal 3"
            Dim iRtnVal As Integer = 0
            Dim sCustType As String = ""
            Dim sProdCat As String = ""
            Dim iNoOfCopiesFromItemTable As Integer = 1
            ' A failed lookup returns -1 with its message. iNoOfCopiesFromItemTable starts at 1,
            ' so an item without a row keeps a divisor of 1.
            iRtnVal = GetProdCategoryCustType(sCustomerNo, sItemNo, sCustType, sProdCat, iNoOfCopiesFromItemTable, sRtnErrMsg)
            If iRtnVal <> 0 Then
                Return -1
            End If

            ' Upper-cased once so the document query and FindPrinterObject both receive the same
            ' form.
            sDocType = sDocType.Trim.ToUpper
            sStep = "PrintDocumentsInternal 10"
            Dim bRecordsFound As Boolean = False
            Dim dtRtnRows As DataTable = Nothing
            Dim bRtnRecordsFound As Boolean = False
            ' Errors from GetDefaultDocuments are shown in a message box and also returned as -1.
            If c_bUseNewLogic Then
                sStep = "PrintDocumentsInternal 11"
                iRtnVal = GetDefaultDocuments(sDocType, sCustomerNo, sItemNo, bRtnRecordsFound, dtRtnRows, sRtnErrMsg)
                sStep = "PrintDocumentsInternal 12"
                If iRtnVal <> 0 Then
                    'Errors while trying to determine which documents to print
                    XtraMessageBox.Show("Error while trying to determine which documents to print:" & sRtnErrMsg, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return -1
                End If
            End If

            Dim sRequestedCopies As String = ""
            Dim bRequestedCopies As Boolean = False
            Dim oCarrierList As New Collection
            sStep = "PrintDocumentsInternal 12.1"
            Dim sNiceLabelVerToUse As String = GetNicelLabelVerToUse()
            sStep = "PrintDocumentsInternal 12.2"
            Dim ofrmReport As New Fenbenex.AllPrint.Report()
            sStep = "PrintDocumentsInternal 12.3"
            ofrmReport.NiceLabelVerToUse = sNiceLabelVerToUse
            ofrmReport.Dispose()
            sStep = "PrintDocumentsInternal 12.4"
            Dim iShipmentNo As Integer = 0
            Dim iPkgNo As Integer = 0
            sStep = "PrintDocumentsInternal 13"
            For Each oPrmValue As DataStructures.DocumentParameter In colRptParameters
                If oPrmValue.ParameterName = "Shipment".ToUpper Then
                    If iShipmentNo < 1 Then
                        iShipmentNo = oPrmValue.ParameterValue
                    End If
                End If
                If oPrmValue.ParameterName = "PkgNo".ToUpper Then
                    If iPkgNo < 1 Then
                        iPkgNo = oPrmValue.ParameterValue
                    End If
                End If
            Next
            sStep = "PrintDocumentsInternal 14"

            sStep = "Error point 6"

            sStep = "Error point 8"
            ' A Nothing table, as when GetDefaultDocuments skipped its query, and an empty table
            ' both return 0, so the caller sees success with nothing printed.
            If Not dtRtnRows Is Nothing Then
                If dtRtnRows.Rows.Count = 0 Then
                    'No documents to print
                    Return 0
                End If
            Else
                If c_bDebugMode Then
                    XtraMessageBox.Show("No documents found to print", "Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Return 0
            End If

            Dim sOrientation As String = ""
            Dim sDocToPrint As String = ""
            Dim bCalcCarton As Boolean = False
            Dim bCollated As Boolean = False
            sStep = "Error point 9"
            Dim iNoOfCopies As Integer = 1
            Dim bPromptForQty As Boolean = False
            Dim iDefaultNoOfCopies As Integer = 0
            Dim sPrinterName As String = ""
            Dim sDocFullPath As String = ""
            Dim sFileType As String = ""
            ' Each row is one document to print; the CalcCarton flag is reset for every row so no
            ' value carries over from the previous document.
            For Each oRow As DataRow In dtRtnRows.Rows
                bCalcCarton = False
                sDocToPrint = oRow.Item("DocumentName").ToString.Trim
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                'Attempt to find a defined report
                Dim oDocumentPrinter As DataStructures.DocumentPrinter = Nothing
                ' An association found in colDocumentPrinters for this type and document wins.
                ' Without one, a new DocumentPrinter takes c_sPrinterName and c_sPaperSize, and a
                ' blank name marks it cancelled.
                If colDocumentPrinters.Count > 0 Then
                    oDocumentPrinter = colDocumentPrinters.FindPrinterObject(sDocType, sDocToPrint)

                Else
                    If c_bDebugMode Then
                        XtraMessageBox.Show("No printer defined for this Doc type:" & sDocType.Trim & " / Doc name:" & sDocToPrint.Trim, "Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
                If oDocumentPrinter Is Nothing Then
                    oDocumentPrinter = New DataStructures.DocumentPrinter(sDocType, sDocToPrint, c_sPrinterName, c_sPaperSize)
                    If oDocumentPrinter.PrinterName.Trim = "" Then
                        oDocumentPrinter.PrintingCancelled = True
                    End If
                End If
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                If c_bDebugMode And c_bLegacyApp Then
                    XtraMessageBox.Show("You are in Legacy print mode.")
                End If
                ' And binds tighter than Or, so the document prints when a non-cancelled printer
                ' is named, or in legacy mode, or in browser mode; otherwise it is skipped without
                ' a message and the loop moves on.
                If Not oDocumentPrinter.PrintingCancelled And oDocumentPrinter.PrinterName.Trim <> "" _
                      Or c_bLegacyApp Or c_bFromBrowser Then
                    ' Browser mode sets File first; outside legacy mode the block below then picks
                    ' screen or printer from the printer name, so the File value carries through
                    ' only in legacy mode.
                    If c_bFromBrowser Then
                        c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationFile
                    End If

                    ' Outside legacy mode the destination follows the printer name for each
                    ' document, with the same 'PRINT TO SCREEN' rule as the reprint path.
                    If Not c_bLegacyApp Then
                        If oDocumentPrinter.PrinterName.Trim.ToUpper = "PRINT TO SCREEN" Then
                            c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationScreen
                            sPrinterName = ""
                            If c_bDebugMode Then
                                XtraMessageBox.Show("Printing document " & sDocToPrint.Trim & " to Screen", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        Else
                            c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationPrinter
                            sPrinterName = oDocumentPrinter.PrinterName
                            If c_bDebugMode Then
                                XtraMessageBox.Show("Printing document " & sDocToPrint.Trim & " to " & vbCrLf & sPrinterName.Trim, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        End If
                    Else
                        ' In legacy mode the caller's destination stands: no printer name for
                        ' screen output, c_sPrinterName for every other destination.
                        If c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationScreen Then
                            sPrinterName = ""
                        Else
                            sPrinterName = c_sPrinterName
                        End If
                        If c_bDebugMode Then
                            Dim sVerbose As String = "Printer"
                            Select Case c_eDestination
                                Case Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationDocument
                                    sVerbose = "Email Attachment"
                                Case Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationFile
                                    sVerbose = "PDF File"
                                Case Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationScreen
                                    sVerbose = "Screen"
                            End Select
                            XtraMessageBox.Show("Legacy mode:" & vbCrLf &
                                                "Printer name=" & sPrinterName.Trim & vbCrLf &
                                                "Destination=" & sVerbose)
                        End If
                    End If
                    ' Null Collated and CalcCarton count as False; these columns must be present
                    ' in the rows the document query returns.
                    bCollated = If(IsDBNull(oRow.Item("Collated")), False, oRow.Item("Collated"))
                    sOrientation = oRow.Item("Orientation").ToString.Trim
                    bCalcCarton = If(IsDBNull(oRow.Item("CalcCarton")), False, oRow.Item("CalcCarton"))
                    sDocFullPath = If(IsDBNull(oRow.Item("fullPath")), "", oRow.Item("fullPath").ToString.Trim.ToUpper)
                    sFileType = ""
                    ' The file type is the last three characters of the upper-cased fullPath,
                    ' appended to the document name: DocumentName 'Pallet' with a fullPath ending
                    ' in 'pallet.lbl' is printed as 'Pallet.LBL'.
                    If sDocFullPath.Length > 3 Then
                        sFileType = sDocFullPath.Substring(sDocFullPath.Length - 3, 3)
                    End If
                    If sFileType.Trim = "" Then
                        sRtnErrMsg = "ReturnDocuments:No file extension found for :" & sDocToPrint.Trim
                        iRtnVal = -1
                    Else
                        sDocToPrint = sDocToPrint & "." & sFileType
                    End If

                    ' A null PromptFor counts as False and a null DocNumber as one copy.
                    bPromptForQty = IIf(IsDBNull(oRow.Item("PromptFor")), False, oRow.Item("PromptFor"))

                    iDefaultNoOfCopies = IIf(IsDBNull(oRow.Item("DocNumber")), 1, oRow.Item("DocNumber"))
                    ' With CalcCarton set, copies are the order quantity divided by the per-item
                    ' count, rounded up. For 10 and 4 the quotient is 2.5, CInt's banker's
                    ' rounding gives 2, and 2.5 is larger, so 3; for 11 and 4, 2.75 rounds to 3
                    ' and stays. A PromptFor document then uses the caller's count instead.
                    If bCalcCarton Then
                        If iNoOfCopiesFromItemTable <= 0 Then
                            iNoOfCopiesFromItemTable = 1
                        End If

                        iNoOfCopies = CInt(dOrderQty / iNoOfCopiesFromItemTable)
                        If (dOrderQty / iNoOfCopiesFromItemTable) > iNoOfCopies Then iNoOfCopies = iNoOfCopies + 1

                        If bPromptForQty Then
                            iNoOfCopies = iNoCopies
                        Else
                            iNoOfCopies = iNoOfCopies
                        End If

                        If c_bDebugMode Then
                            XtraMessageBox.Show("Number of copies request:iNoCopies=" & iNoCopies.ToString & vbCrLf &
                                                "Prompt flag is set to:" & bPromptForQty.ToString & vbCrLf &
                                                "CALCULATED number of copies=" & iNoOfCopies.ToString, "Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        ' Without CalcCarton the count is the document's DocNumber, again replaced
                        ' by the caller's count when PromptFor is set.
                        iNoOfCopies = iDefaultNoOfCopies
                        If bPromptForQty Then
                            iNoOfCopies = iNoCopies
                        Else
                            iNoOfCopies = iNoOfCopies
                        End If
                        If c_bDebugMode Then
                            If c_bLegacyApp Then
                                XtraMessageBox.Show("Number of copies request:iNoCopies=" & iNoCopies.ToString & vbCrLf &
                                                    "Adjusted number of copies=" & iNoOfCopies.ToString, "Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Else
                                XtraMessageBox.Show("Number of copies request:iNoCopies=" & iNoCopies.ToString & vbCrLf &
                                                    "Prompt flag is set to:" & bPromptForQty.ToString & vbCrLf &
                                                    "Adjusted number of copies=" & iNoOfCopies.ToString, "Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                        End If
                    End If
                    ' A zero or negative count prints one copy; for example order quantity 0 with
                    ' CalcCarton computes 0 and ends up as 1.
                    If iNoOfCopies <= 0 Then
                        iNoOfCopies = 1
                    End If
                    ' A non-blank paper size from the caller beats the association's own size.
                    Dim iFrmPaperSize As String
                    iFrmPaperSize = oDocumentPrinter.PaperSize.Trim
                    If c_sPaperSize.Trim <> "" Then
                        iFrmPaperSize = c_sPaperSize
                    End If
                    ' The Integer copy count is narrowed to Short for DoPrinting, which Option
                    ' Strict Off allows without a cast; a non-zero result stops the loop and is
                    ' returned.
                    iRtnVal = DoPrinting(sApplicationPath, sDocToPrint.Trim, sOrientation.Trim, colRptParameters, sPrinterName, iNoOfCopies, iFrmPaperSize, bCollated, sRtnErrMsg)
                    If iRtnVal <> 0 Then
                        Return iRtnVal
                    End If
                End If
            Next

        Catch ex As Exception
            sRtnErrMsg = "PrintDocuments:" & ex.Message & " : " & sStep
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Tells a caller whether any document that would print for these keys needs the copy-count
    ''' prompt. It walks customer, customer type, item and product category and stops at the first
    ''' lookup that returns rows, using the separate lookup commands rather than the combined query.
    ''' bRequiresPrompt is only ever set to True, so a caller must pass False in to read a no.
    ''' </summary>
    Public Function CheckForPromptRequirement(ByVal sDocType As String,
                                              ByVal sItemNo As String,
                                              ByVal sCustomerNo As String,
                                              ByVal dOrderQty As Double,
                                              ByVal eCarrierType As CarrierTypeEnum,
                                              ByRef bRequiresPrompt As Boolean,
                                              ByRef sRtnErrMsg As String) As Integer

        '11/20/2014 -------------------------------
        'This function will be called from exe. For most reports call.
        '   We need to know if we have to display the param value form before printing is handled
        '   We Return false if there is no Request required False
        '
        '
        '
        'We will need to review all files (rpt or wlb) to check if this is a valid doc or needs to be excluded.
        '   1. get the label record from the cmd string and check which one it is for (customer, item etc)
        '   2. if the label entry has an excludedefaults set then get the reportname in question
        '   3. look up in the table to see if the doc is specified there
        '       a. yes if it is specified then do not include as a process doc
        '       b. no if it is not specified then do include as a process doc
        'Check all label hits, default hits and none hits
        'Return the new database doc, store in collection

        Try
            Dim sCustType As String = ""
            Dim sProdCat As String = ""
            Dim iNoOfCopies As Integer = 0
            Dim iRtnVal As Integer = 0

            ' Repeats the lookups of GetProdCategoryCustType with its own messages; here
            ' iNoOfCopies is the per-item count, defaulting to 1.
            sDocType = sDocType.Trim.ToUpper

            'Get custommers type from customer no
            If sCustomerNo.Trim <> "" Then
                With c_oCmdGetCustType.Parameters
                    .Item("@customer").Value = sCustomerNo
                End With
                iRtnVal = c_oSqlProcessor.ReturnSingleValue(c_oCmdGetCustType, False, sCustType, sRtnErrMsg)
                If iRtnVal <> 0 Then
                    sRtnErrMsg = "CheckForPromptRequirement:CmdGetCustType:" & sRtnErrMsg
                    Return -1
                End If
                sCustType = sCustType.Trim
            End If

            'Get prod cat from item no
            Dim bItemFound As Boolean = False
            Dim oItemRow As DataRow = Nothing
            iNoOfCopies = 1
            If sItemNo.Trim <> "" Then
                With c_oCmdGetProdCat.Parameters
                    .Item("@Item_No").Value = sItemNo
                End With
                iRtnVal = c_oSqlProcessor.ReturnSingleRow(c_oCmdGetProdCat, False, oItemRow, bItemFound, sRtnErrMsg)
                If iRtnVal <> 0 Then
                    sRtnErrMsg = "CheckForPromptRequirement:CmdGetProdCat:" & sRtnErrMsg
                    Return -1
                Else
                    If bItemFound Then
                        sProdCat = oItemRow.Item("prod_cat").ToString.Trim
                        iNoOfCopies = IIf(IsDBNull(oItemRow.Item("cube_qty_per")), 1, oItemRow.Item("cube_qty_per"))
                        If iNoOfCopies < 1 Then iNoOfCopies = 1
                    End If
                End If
            End If

            Dim bRecordFound As Boolean = False

            'By customer
            Dim dsLabels As DataSet = Nothing
            Dim dtLabelCustomer, dtLabelCustomerType As DataTable
            Dim dtlabelItem, dtLabelItemCat As DataTable
            Dim dtLabelFinal As DataTable = Nothing
            ' The customer lookup runs first; each later level below runs only while no earlier
            ' level has found rows.
            If sCustomerNo.Trim <> "" Then
                With c_oCmdLabelCustomerRead.Parameters
                    .Item("@customer").Value = sCustomerNo
                    .Item("@DocType").Value = sDocType.Trim.ToUpper
                End With
                iRtnVal = c_oSqlProcessor.ReturnValues(c_oCmdLabelCustomerRead, False, dsLabels, bRecordFound, sRtnErrMsg)
                If iRtnVal <> 0 Then
                    sRtnErrMsg = "CheckForPromptRequirement:CmdLabelCustomerRead:" & sRtnErrMsg
                    Return -1
                Else
                    If bRecordFound Then
                        dtLabelCustomer = dsLabels.Tables(0)
                    End If
                End If
            End If

            'By customer type
            If Not bRecordFound Then
                ' dsLabels is reused by each level, so each table variable keeps the table
                ' returned by the level that found it.
                If sCustType.Trim <> "" Then
                    With c_oCmdLabelCustomerTypeRead.Parameters
                        .Item("@Cus_type_cd").Value = sCustType
                        .Item("@DocType").Value = sDocType.Trim.ToUpper
                    End With
                    iRtnVal = c_oSqlProcessor.ReturnValues(c_oCmdLabelCustomerTypeRead, False, dsLabels, bRecordFound, sRtnErrMsg)
                    If iRtnVal <> 0 Then
                        sRtnErrMsg = "CheckForPromptRequirement:CmdLabelCustomerTypeRead:" & sRtnErrMsg
                        Return -1
                    Else
                        If bRecordFound Then
                            dtLabelCustomerType = dsLabels.Tables(0)
                        End If
                    End If
                End If
            End If

            'By item
            If Not bRecordFound Then
                If sItemNo.Trim <> "" Then
                    With c_oCmdLabelItemRead.Parameters
                        .Item("@Item_No").Value = sItemNo.Trim
                        .Item("@DocType").Value = sDocType.Trim.ToUpper
                    End With
                    iRtnVal = c_oSqlProcessor.ReturnValues(c_oCmdLabelItemRead, False, dsLabels, bRecordFound, sRtnErrMsg)
                    If iRtnVal <> 0 Then
                        sRtnErrMsg = "CheckForPromptRequirement:CmdLabelItemRead:" & sRtnErrMsg
                        Return -1
                    Else
                        If bRecordFound Then
                            dtlabelItem = dsLabels.Tables(0)
                        End If
                    End If
                End If
            End If

            'By product category
            If Not bRecordFound Then
                If sProdCat.Trim <> "" Then
                    With c_oCmdLabelItemCatRead.Parameters
                        .Item("@prod_cat").Value = sProdCat
                        .Item("@DocType").Value = sDocType.Trim.ToUpper
                    End With
                    iRtnVal = c_oSqlProcessor.ReturnValues(c_oCmdLabelItemCatRead, False, dsLabels, bRecordFound, sRtnErrMsg)
                    If iRtnVal <> 0 Then
                        sRtnErrMsg = "CheckForPromptRequirement:CmdLabelItemCatRead:" & sRtnErrMsg
                        Return -1
                    Else
                        If bRecordFound Then
                            dtLabelItemCat = dsLabels.Tables(0)
                        End If
                    End If
                End If
            End If

            Dim dtLabelDefault As DataTable
            ' The type-wide query runs only when every key is blank, so a customer with no
            ' matching assignments ends with no rows and the function returns 0 without a prompt.
            If sProdCat.Trim = "" And sCustomerNo.Trim = "" And sItemNo.Trim = "" And sCustType.Trim = "" Then
                With c_oCmdLabelRead.Parameters
                    .Item("@DocType").Value = sDocType.Trim.ToUpper
                End With
                iRtnVal = c_oSqlProcessor.ReturnValues(c_oCmdLabelRead, False, dsLabels, bRecordFound, sRtnErrMsg)
                If iRtnVal <> 0 Then
                    sRtnErrMsg = "CheckForPromptRequirement:oCmdLabelRead:" & sRtnErrMsg
                    Return -1
                Else
                    If bRecordFound Then
                        dtLabelDefault = dsLabels.Tables(0)
                    End If
                End If
            End If

            ' Picks the first non-empty table in the same priority order: customer, customer type,
            ' item, product category, then the type-wide list.
            Dim bRtnDataFound As Boolean = False
            If Not dtLabelCustomer Is Nothing Then
                If dtLabelCustomer.Rows.Count > 0 Then
                    bRtnDataFound = True
                    dtLabelFinal = dtLabelCustomer
                End If
            End If
            If Not dtLabelCustomerType Is Nothing And Not bRtnDataFound Then
                If dtLabelCustomerType.Rows.Count > 0 Then
                    bRtnDataFound = True
                    dtLabelFinal = dtLabelCustomerType
                End If
            End If
            If Not dtlabelItem Is Nothing And Not bRtnDataFound Then
                If dtlabelItem.Rows.Count > 0 Then
                    bRtnDataFound = True
                    dtLabelFinal = dtlabelItem
                End If
            End If
            If Not dtlabelItem Is Nothing And Not bRtnDataFound Then
                If dtlabelItem.Rows.Count > 0 Then
                    bRtnDataFound = True
                    dtLabelFinal = dtlabelItem
                End If
            End If
            If Not dtLabelItemCat Is Nothing And Not bRtnDataFound Then
                If dtLabelItemCat.Rows.Count > 0 Then
                    bRtnDataFound = True
                    dtLabelFinal = dtLabelItemCat
                End If
            End If
            If Not dtLabelDefault Is Nothing And Not bRtnDataFound Then
                If dtLabelDefault.Rows.Count > 0 Then
                    bRtnDataFound = True
                    dtLabelFinal = dtLabelDefault
                End If
            End If

            If Not bRtnDataFound Then
                Return 0
            End If

            Dim sRequestedCopies As String = ""
            Dim bRequestedCopies As Boolean = False
            Dim oCarrierList As New Collection

            If dtLabelFinal.Rows.Count = 0 Then
                Return 0
            End If
            Dim sOrientation As String = ""
            Dim sDocToPrint As String = ""
            Dim bCalcCarton As Boolean = False
            Dim iCalcNoOfCopies As Integer = 1
            Dim bPromptForQty As Boolean = False
            Dim iDefaultNoOfCopies As Integer = 0
            Dim sPrinterName As String = ""
            Dim sDocFullPath As String = ""
            Dim sFileType As String = ""
            ' The first row with PromptFor set makes the function return 0 with bRequiresPrompt
            ' True; rows without it are passed over whether or not CalcCarton is set.
            For Each oRow As DataRow In dtLabelFinal.Rows
                bCalcCarton = False
                sDocToPrint = oRow.Item("DocumentName").ToString.Trim
                sOrientation = oRow.Item("Orientation").ToString.Trim
                bCalcCarton = IIf(IsDBNull(oRow.Item("CalcCarton")), False, oRow.Item("CalcCarton"))
                sDocFullPath = IIf(IsDBNull(oRow.Item("fullPath")), "", oRow.Item("fullPath").ToString.Trim.ToUpper)

                bPromptForQty = IIf(IsDBNull(oRow.Item("PromptFor")), False, oRow.Item("PromptFor"))
                iDefaultNoOfCopies = IIf(IsDBNull(oRow.Item("DocNumber")), 1, oRow.Item("DocNumber"))
                If bCalcCarton Then
                    If iNoOfCopies <= 0 Then
                        iNoOfCopies = 1
                    End If
                    iCalcNoOfCopies = CInt(dOrderQty / iNoOfCopies)
                    If (dOrderQty / iNoOfCopies) > iCalcNoOfCopies Then iCalcNoOfCopies = iCalcNoOfCopies + 1
                    If bPromptForQty Then
                        bRequiresPrompt = True
                        Return 0
                    End If
                Else
                    iCalcNoOfCopies = iDefaultNoOfCopies
                    If bPromptForQty Then
                        bRequiresPrompt = True
                        Return 0
                    End If
                End If
            Next

        Catch ex As Exception
            sRtnErrMsg = "CheckForPromptRequirement:" & ex.Message
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Points one PrinterSettings object at each installed printer in turn and returns the first
    ''' whose IsDefaultPrinter is True; no default gives an empty string. An exception shows a
    ''' message box and also gives an empty string. Shared, so it needs no instance.
    ''' </summary>
    Public Shared Function DefaultPrinterName() As String
        Dim oPrntSett As New System.Drawing.Printing.PrinterSettings()
        Dim sRtnPrinterName As String = ""
        Dim sPrinterName As String = ""
        Dim bFound As Boolean = False
        Try
            For Each sPrinterName In PrinterSettings.InstalledPrinters
                oPrntSett.PrinterName = sPrinterName
                If oPrntSett.IsDefaultPrinter Then
                    bFound = True
                    sRtnPrinterName = oPrntSett.PrinterName & ""
                    DefaultPrinterName = sRtnPrinterName
                    Exit Function
                End If
            Next
            If Not bFound Then
                DefaultPrinterName = ""
                Exit Function
            End If

        Catch ex As Exception
            XtraMessageBox.Show("Error trying to determine the default printer:" & ex.Message, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
            DefaultPrinterName = ""
            Exit Function
        Finally
            oPrntSett = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the association DataSet as DocPrinters.xml into an existing folder; WriteXml with a
    ''' path writes data without an inline schema, so a later ReadXml infers every column as a
    ''' string. Success returns the Integer default 0.
    ''' </summary>
    Public Function SaveDocPrinterDataSet(ByVal dsDocPrinter As DataSet, sPath As String, ByRef sRtnErrMsg As String) As Integer

        Dim iRtnVal As Integer = 0
        Try

            If System.IO.Directory.Exists(sPath) Then
                dsDocPrinter.WriteXml(sPath & "\DocPrinters.xml")
            Else
                sRtnErrMsg = "Save to path could not be found:" & sPath
                Return -1
            End If

        Catch ex As Exception
            sRtnErrMsg = "Error saving printer document association file:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the association table has a parent row for each package type and for INV and SHD,
    ''' skipping a type already present by trimmed, upper-cased DocType. Package type '01' becomes
    ''' DocType 'PKG01' and ID 'PKG01_PARENT', with ParentID 'NONE' marking it as a parent. Success
    ''' returns the Integer default 0.
    ''' </summary>
    Private Function GetDocumentTypeDataTableV4(ByRef bRtnRecFound As Boolean,
                                             ByRef dtRtnDocumentTypesAndDocs As DataTable,
                                             ByRef sRtnErrMsg As String) As Integer
        Dim iRtnVal As Integer = 0
        ' Concatenating in SQL keeps any trailing spaces of a fixed-width pkg_type, which the Trim
        ' calls below remove before comparing or storing.
        Dim sSql As String = "select 'PKG' + pkg_type as [pkg_type], description, displayDesc, ID from wspkgtype order by pkg_type"
        Dim dtPackageTypes As New DataTable
        Dim bPKgTypesFound As Boolean = False
        Dim sPkgErrMsg As String = ""
        Dim oRow As DataRow, oPkgTypeRow As DataRow
        Dim bFoundAlready As Boolean = False
        iRtnVal = c_oSqlProcessor.ReturnValues(sSql, False, dtPackageTypes, bPKgTypesFound, sPkgErrMsg)
        If iRtnVal <> 0 Then
            sRtnErrMsg = "Error reading wspkgtype table:" & sPkgErrMsg

            Return -1
        Else
            If bPKgTypesFound Then

                For Each oPkgTypeRow In dtPackageTypes.Rows
                    bFoundAlready = False
                    For Each oRow In dtRtnDocumentTypesAndDocs.Rows
                        If oRow.Item("Doctype").ToString.Trim.ToUpper = oPkgTypeRow.Item("pkg_type").ToString.Trim.ToUpper Then
                            bFoundAlready = True
                            Exit For
                        Else
                        End If
                    Next
                    If Not bFoundAlready Then
                        oRow = dtRtnDocumentTypesAndDocs.NewRow
                        oRow.Item("Doctype") = oPkgTypeRow.Item("pkg_type").ToString.Trim.ToUpper
                        oRow("DocName") = oPkgTypeRow.Item("description").ToString
                        oRow("ParentID") = "NONE"
                        oRow("ID") = oPkgTypeRow.Item("pkg_type").ToString.Trim.ToUpper & "_PARENT"
                        dtRtnDocumentTypesAndDocs.Rows.Add(oRow)
                    Else
                        'Don't add this one, its already in the list
                    End If
                Next
            End If

            ' INV and SHD get parent rows even when no package type produced them.
            bFoundAlready = False
            For Each oRow In dtRtnDocumentTypesAndDocs.Rows
                If oRow.Item("Doctype").ToString.Trim.ToUpper = "INV" Then
                    bFoundAlready = True
                    Exit For
                Else

                End If
            Next

            If Not bFoundAlready Then
                oRow = dtRtnDocumentTypesAndDocs.NewRow
                oRow.Item("Doctype") = "INV"
                oRow("DocName") = "Invoices"
                oRow("ParentID") = "NONE"
                oRow("ID") = "INV_PARENT"
                dtRtnDocumentTypesAndDocs.Rows.Add(oRow)
            Else
                'Don't add this one, its already in the list
            End If

            bFoundAlready = False
            For Each oRow In dtRtnDocumentTypesAndDocs.Rows
                If oRow.Item("Doctype").ToString.Trim.ToUpper = "SHD" Then
                    bFoundAlready = True
                    Exit For
                Else

                End If
            Next
            If Not bFoundAlready Then
                oRow = dtRtnDocumentTypesAndDocs.NewRow
                oRow.Item("Doctype") = "SHD"
                oRow("DocName") = "Bill of lading"
                oRow("ParentID") = "NONE"
                oRow("ID") = "ISHD_PARENT"
                dtRtnDocumentTypesAndDocs.Rows.Add(oRow)
            Else
                'Don't add this one, its already in the list

            End If
        End If
    End Function

    ''' <summary>
    ''' Lists every version-4 doc type: one per package type plus the fixed PKGINV, PKGMBOL and
    ''' PKGBOL entries, sorted by code. UNION removes rows whose code and description both match. A
    ''' failed query shows a message and returns the table as it stands; an exception returns
    ''' Nothing.
    ''' </summary>
    Public Function GetListOfAllValidPP4DocTypes() As DataTable
        'Gets all valid doctypes for pickpack version 4:ie PKGMBOL, PKGBOL, PKG01, PKG02, etc
        Dim sSql As String = ""
        Try
            sSql = ""
            sSql = "select RTRIM('PKG' + pkg_type) as [PkgType], Description from wspkgtype "
            sSql = sSql & "Union "
            sSql = sSql & "select 'PKGINV' as [PkgType], 'Invoices' as [Description] "
            sSql = sSql & "Union "
            sSql = sSql & "select 'PKGMBOL' as [PkgType], 'Master BOL' as [Description] "
            sSql = sSql & "Union "
            sSql = sSql & "select 'PKGBOL' as [PkgType], 'BOL' as [Description] "
            sSql = sSql & "order by [PkgType]"

            Dim dtDocuments As New DataTable
            Dim iReportCount As Integer = 0
            Dim iRtnVal As Integer = 0
            Dim sErrorString As String = ""
            Dim bRowsFound As Boolean = False

            iRtnVal = c_oSqlProcessor.ReturnValues(sSql, False, dtDocuments, bRowsFound, sErrorString)

            If iRtnVal <> 0 Then
                XtraMessageBox.Show("Error building Doc Type data table:" & sErrorString, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return dtDocuments
            Else
                Return dtDocuments
            End If

        Catch ex As Exception
            XtraMessageBox.Show("Error building Doc Type data table:" & ex.Message, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' bRtnIsValid is the found flag from ReturnSingleRow, so it is True when a wsDocuments row has
    ''' this type and name; the row itself is discarded. Both values are trimmed, and Char
    ''' parameters given without a size take their length from the value.
    ''' </summary>
    Public Function IsValidDoc(sDocType As String,
                               sDocName As String,
                               ByRef bRtnIsValid As Boolean,
                           ByRef sRtnErrMsg As String) As Integer
        Dim iRtnVal As Integer = 0
        Try

            Dim sSql As String
            Dim bRecFound As Boolean, oRtnValidRow As DataRow
            sSql = "select * from wsDocuments where DocType = @DocType and DocumentName = @DocumentName"
            Dim oCmdIsValidDoc As New System.Data.SqlClient.SqlCommand(sSql)
            With oCmdIsValidDoc.Parameters
                .Clear()
                .Add("@DocType", SqlDbType.Char).Value = sDocType.Trim
                .Add("@DocumentName", SqlDbType.Char).Value = sDocName.Trim
            End With
            iRtnVal = c_oSqlProcessor.ReturnSingleRow(oCmdIsValidDoc, False, oRtnValidRow, bRtnIsValid, sRtnErrMsg)
            If iRtnVal <> 0 Then
                sRtnErrMsg = "IsValidDoc:" & sRtnErrMsg
                Return -1
            End If


        Catch ex As Exception
            sRtnErrMsg = "IsValidDoc:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Lists stored documents of the three fixed PKG types and of every 'PKG' plus package type,
    ''' with blank Printer and PrimaryOutput 'S', ordered by type. A failure shows a message and
    ''' returns -1; success returns the Integer default 0.
    ''' </summary>
    Public Function GetDocumentsDataTable(ByRef p_bRtnRecFound As Boolean, ByRef dtRtnDocuments As DataTable) As Integer
        Dim iRtnVal As Integer = 0
        Dim sSql As String = ""
        Dim sRtnErrMsg As String = ""

        'Here we get the standard printer list of APS docs
        sSql = "select RTRIM(DocType) as [DocType], DocumentName, '' as Printer,'S' as PrimaryOutput, ID from wsDocuments "
        sSql = sSql & "where doctype in ('PKGINV','PKGMBOL', 'PKGBOL') "
        sSql = sSql & "union "
        sSql = sSql & "select RTRIM(DocType) as [DocType], DocumentName,'' as Printer,'S' as PrimaryOutput, ID from wsDocuments "
        sSql = sSql & "where doctype in (select 'PKG' + pkg_type from wspkgtype) "
        sSql = sSql & "ORDER BY DOCTYPE "

        iRtnVal = c_oSqlProcessor.ReturnValues(sSql, False, dtRtnDocuments, p_bRtnRecFound, sRtnErrMsg)
        If iRtnVal <> 0 Then
            XtraMessageBox.Show("Error building defined document data table:" & sRtnErrMsg, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        Else
            'Everything is ok
        End If
    End Function
    ''' <summary>
    ''' Returns a new DataSet, empty when the file is missing, and returns 0 in every case since no
    ''' Return statement exists; read errors are shown in a message box. bRtnFound is set before
    ''' ReadXml, so it is True whenever the file exists.
    ''' </summary>
    Public Function ReadExistingDocumentPrinterDataSetV4(ByVal sPath As String, ByRef bRtnFound As Boolean,
                                                   ByRef dsRtnDocPrinters As DataSet) As Integer
        Try
            dsRtnDocPrinters = New DataSet
            If System.IO.File.Exists(sPath & "\DocPrintersV4.xml") Then
                bRtnFound = True
                dsRtnDocPrinters.ReadXml(sPath & "\DocPrintersV4.xml")
            Else
                'no saved doc printer exists
            End If
        Catch ex As Exception
            XtraMessageBox.Show("Error reading the Document printer association file." & vbCrLf & sPath & "\DocPrintersV4.xml" & vbCrLf & ex.Message,
                                "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Function


    ''' <summary>
    ''' Builds the version-4 printer association DataSet in three layers: saved file or empty
    ''' schema, then parent rows per doc type, then one row per stored document. Failures show a
    ''' message and return -1; success returns the Integer default 0.
    ''' </summary>
    Public Function GetDocumentPrinterDataSetV4(ByVal sPath As String,
                                            ByRef dsRtnDocPrinters As DataSet) As Integer
        Dim iRtnVal As Integer = 0
        Dim bFound As Boolean = False
        Dim sRtnErrMsg As String = ""
        Dim dtDocuments As DataTable = Nothing

        ' The saved file is the starting point, as in GetDocPrinterDataSet.
        ReadExistingDocumentPrinterDataSetV4(sPath, bFound, dsRtnDocPrinters)
        If Not bFound Then
            dsRtnDocPrinters = CreateEmptyDocumentPrinterDataSet(True)
        End If

        ' A saved file may lack a table, for example DocumentsPrinter when it held no rows.
        If dsRtnDocPrinters.Tables.Count <= 1 Then
            AddEmptyDataTableToDataSet(True, dsRtnDocPrinters)
        End If
        ' Additions go into this table, which belongs to dsRtnDocPrinters, so the caller sees them
        ' through the DataSet.
        Dim dtDocPrinters As DataTable = dsRtnDocPrinters.Tables("DocumentsPrinter")
        iRtnVal = GetDocumentTypeDataTableV4(bFound, dtDocPrinters, sRtnErrMsg)
        If iRtnVal <> 0 Then
            XtraMessageBox.Show(sRtnErrMsg, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If
        ' GetDocumentsDataTable shows its own message.
        iRtnVal = GetDocumentsDataTable(bFound, dtDocuments)
        If iRtnVal <> 0 Then
            Return -1
        End If

        ' A document goes under the parent row of its doc type; without one (PKGINV, PKGMBOL and
        ' PKGBOL) its ParentID stays "". Documents already present are matched on the trimmed,
        ' upper-cased doc type and name.
        For Each oDocRow As DataRow In dtDocuments.Rows
            Dim bDoesExist As Boolean = False
            Dim sParentID As String = ""
            For Each oPrinterDocRow As DataRow In dtDocPrinters.Rows
                If oPrinterDocRow.Item("DocType").ToString.Trim.ToUpper = oDocRow.Item("DocType").ToString.Trim.ToUpper Then
                    ' A row with ParentID 'NONE' supplies the parent ID for the type. Any other
                    ' row of that type with the same name marks the document as present, so a
                    ' saved PKG01 row named 'Carton' keeps 'Carton' from being added again.
                    If oPrinterDocRow.Item("ParentID").ToString = "NONE" Then
                        sParentID = oPrinterDocRow.Item("ID").ToString
                    ElseIf oPrinterDocRow.Item("DocName").ToString.Trim.ToUpper = oDocRow.Item("DocumentName").ToString.Trim.ToUpper Then
                        bDoesExist = True
                    End If
                End If
            Next
            If Not bDoesExist Then
                Dim oRow As DataRow = dtDocPrinters.NewRow
                oRow.Item("DocType") = oDocRow.Item("DocType").ToString
                oRow.Item("DocName") = oDocRow.Item("DocumentName").ToString
                oRow.Item("ID") = oDocRow.Item("ID").ToString
                oRow.Item("ParentID") = sParentID
                ' The query supplies Printer '' and PrimaryOutput 'S', so new rows start with no
                ' printer and OutputToScreen 'S'.
                oRow.Item("Printer") = oDocRow.Item("Printer")
                oRow.Item("OutputToScreen") = oDocRow.Item("PrimaryOutput")
                dtDocPrinters.Rows.Add(oRow)
            End If
        Next
    End Function

    ''' <summary>
    ''' Reads DocPrinters.xml, or an empty schema without the version-4 parts, adds a row for each
    ''' PAL, CAL, INV, SHD or SHPL document not yet listed, then renumbers IDs. A failed query is
    ''' ignored and the file's rows are returned as read.
    ''' </summary>
    Public Function GetDocPrinterDataSet(ByVal sPath As String) As DataSet

        '*******************************************************************************
        'WARNING:  THIS FUNCTION IS OBSOLETE AND SHOULD NO LONGER BE USED
        '*******************************************************************************
        'Retrieve the data result of all the printer/doc combinations to set the printer on the label
        'iContraId=customer id if cType=0 else customer type id
        'Note: If the value is nothing then it will be represented as -1, or if not found then take the default value of -1
        'Obsoleted, use function GetDocumentPrinterDataSetV4 above
        '******************************************************************************
        Dim iRtnVal As Integer = 0
        Dim colDocumentPrinters As New DataStructures.DocumentPrinters
        Dim dsDocPrinter As New DataSet
        If System.IO.File.Exists(sPath & "\DocPrinters.xml") Then
            dsDocPrinter.ReadXml(sPath & "\DocPrinters.xml")
        Else
            dsDocPrinter = CreateEmptyDocumentPrinterDataSet(False)
        End If
        Dim sSql As String = ""
        sSql = "select DOCTYPE, DocumentName, ID from wsDocuments "
        sSql = sSql & "where doctype in ('PAL','CAL','INV','SHD', 'SHPL') ORDER BY DOCTYPE"
        Dim dtDocuments As New DataTable
        Dim iDefaultDocCount As Integer = 0
        Dim bRowsFound As Boolean = False
        Dim sReturnErrMsg As String = ""
        iRtnVal = c_oSqlProcessor.ReturnValues(sSql, False, dtDocuments, bRowsFound, sReturnErrMsg)
        If iRtnVal <> 0 Then
        Else
            Dim oRow, oPrinterdocRow As DataRow
            Dim bDoesExist As Boolean = False
            Dim sDocType, sDocName, sID As String
            sDocType = ""
            sDocName = ""
            sID = ""
            ' Missing rows are collected first and added after the scan, so the scan does not meet
            ' rows added during this call.
            Dim dtNonExistingDoc As New Collection
            For Each oRow In dtDocuments.Rows
                sDocType = oRow.Item("DocType").ToString.Trim.ToUpper
                sDocName = oRow.Item("DocumentName").ToString.Trim.ToUpper
                sID = oRow.Item("ID").ToString.Trim.ToUpper
                bDoesExist = False
                If dsDocPrinter.Tables.Count > 0 Then
                    For Each oPrinterdocRow In dsDocPrinter.Tables("DocumentsPrinter").Rows
                        If oPrinterdocRow.Item("doctype").ToString.Trim.ToUpper = sDocType Then
                            If oPrinterdocRow.Item("DocName").ToString.Trim.ToUpper = sDocName Then
                                bDoesExist = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not bDoesExist Then
                    'Document does not exist, add it
                    dtNonExistingDoc.Add(oRow, , , )
                End If
            Next
            If dsDocPrinter.Tables.Count > 0 Then
                For Each oPrinterdocRow In dtNonExistingDoc
                    oRow = dsDocPrinter.Tables("DocumentsPrinter").NewRow
                    oRow.Item("Doctype") = oPrinterdocRow.Item("DocType").ToString
                    oRow.Item("DocName") = oPrinterdocRow.Item("DocumentName").ToString
                    dsDocPrinter.Tables("DocumentsPrinter").Rows.Add(oRow)
                Next
            End If
        End If

        ' IDs are rewritten as 1, 2, 3 and so on in row order every call, so a saved ID does not
        ' survive; AcceptChanges marks the rows unchanged.
        Dim iCount As Short = 0
        If dsDocPrinter.Tables.Count > 0 Then
            For Each oRow As DataRow In dsDocPrinter.Tables("DocumentsPrinter").Rows
                iCount += 1
                oRow.Item("ID") = iCount
                oRow.Table.AcceptChanges()
            Next
        End If
        Return dsDocPrinter
    End Function
    ''' <summary>
    ''' Prints one document file from sLocalPath through the report component: picks the document
    ''' kind from the extension, fixes the destination, copies printer, paper, collation,
    ''' connection, orientation and parameters onto the report, then calls ShowReport. Email
    ''' recipients are cleared and the report disposed in Finally on every path.
    ''' </summary>
    Private Function DoPrinting(ByVal sLocalPath As String,
                                ByVal sDocumentToPrint As String,
                                ByVal sOrientation As String,
                                ByVal colRptParameters As DataStructures.DocumentParameters,
                                ByVal sLinkedPrinter As String,
                                ByVal iNoOfCopies As Short,
                                ByVal sPaperSize As String,
                                ByVal bCollated As Boolean,
                                ByRef sRtnErrMsg As String) As Integer
        Dim sNiceLabelVerToUse As String = GetNicelLabelVerToUse()
        Dim oReport As New Fenbenex.AllPrint.Report
        oReport.NiceLabelVerToUse = sNiceLabelVerToUse
        Try
            Dim dsNothing As New DataSet
            Dim eDocType As Fenbenex.AllPrint.Report.DocumentTypeEnum = Fenbenex.AllPrint.Report.DocumentTypeEnum.ReportTypeStandard
            Dim sExtract As String
            ' LBL and WLB files each select a label kind; everything else, names of three
            ' characters or fewer included, prints as a standard report.
            Try
                If sDocumentToPrint.Length > 3 Then
                    If sDocumentToPrint.Substring(sDocumentToPrint.Length - 3, 3).ToUpper = "LBL" Then
                        eDocType = Fenbenex.AllPrint.Report.DocumentTypeEnum.ReportTypeNiceLabel
                    ElseIf sDocumentToPrint.Substring(sDocumentToPrint.Length - 3, 3).ToUpper = "WLB" Then
                        eDocType = Fenbenex.AllPrint.Report.DocumentTypeEnum.FenbenexLabel
                    End If
                End If
            Catch ex As Exception
                eDocType = Fenbenex.AllPrint.Report.DocumentTypeEnum.ReportTypeStandard
            End Try
            ' The printer destination forced for LBL files is written into c_eDestination, so in
            ' legacy mode it stays for later documents and later calls; non-legacy runs reset it
            ' for each document.
            If eDocType = Fenbenex.AllPrint.Report.DocumentTypeEnum.ReportTypeNiceLabel Then
                'We don't suport printing of LBL files to email or screen
                c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationPrinter
            End If

            If Not sLinkedPrinter.Trim = "" Then
                oReport.PrinterName = sLinkedPrinter
            End If
            oReport.ScreenTitle = c_sScreenTitle
            ' Any value other than the four known destinations falls back to screen.
            Select Case c_eDestination
                Case Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationPrinter
                Case Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationFile
                Case Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationScreen
                Case Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationDocument
                Case Else
                    c_eDestination = Fenbenex.AllPrint.Report.DestinationEnum.ReportDestinationScreen
            End Select
            oReport.Destination = c_eDestination

            oReport.PaperSizeDefinedValue = sPaperSize

            If c_sPrinterName.Trim = "" Then c_sPrinterName = c_sDefaultPrinter
            oReport.Collated = bCollated
            With oReport.ReportProperties.ConnectionValues
                .Database = c_sCurrentDataBase
                .Password = c_sCurrentPassword
                .Server = c_sCurrentServer
                .UserName = c_sCurrentUser
            End With
            sExtract = ""
            Dim iRtn As Integer = 0

            ' The file must already exist in sLocalPath, where the SaveDocumentsToLocal methods
            ' write them; if not, the method returns -1 with the missing path.
            If Not System.IO.File.Exists(sLocalPath & "\" & sDocumentToPrint) Then
                sRtnErrMsg = sLocalPath & "\" & sDocumentToPrint & "  does not exist."
                Return -1
            Else
                ' The orientation text from the document row is compared upper-cased; blank or any
                ' other text means not applicable.
                Select Case sOrientation.ToUpper
                    Case "PORTRAIT"
                        oReport.ReportProperties.PaperOrientation = Fenbenex.AllPrint.ReportProperties.PaperOrientationEnum.PortraitOrientation
                    Case "LANDSCAPE"
                        oReport.ReportProperties.PaperOrientation = Fenbenex.AllPrint.ReportProperties.PaperOrientationEnum.LandScapeOrientation
                    Case Else
                        oReport.ReportProperties.PaperOrientation = Fenbenex.AllPrint.ReportProperties.PaperOrientationEnum.NotApplicableOrientation
                End Select

                ' Each parameter is assigned by name; sExtract is passed to AssignParameter and is
                ' appended to the error message if ShowReport fails.
                For Each oParameter As DataStructures.DocumentParameter In colRptParameters
                    oReport.AssignParameter(oParameter.ParameterName.ToString, oParameter.ParameterValue, sExtract)
                Next
                oReport.ReportProperties.ReportFullName = sDocumentToPrint
                oReport.NumberOfCopies = iNoOfCopies
                oReport.FromBrowser = c_bFromBrowser
                oReport.PrintJobID = c_sPrintJobID

                ' On failure the message from ShowReport is replaced by one naming the document
                ' and sExtract.
                iRtn = oReport.ShowReport(sLocalPath, sRtnErrMsg)
                If iRtn <> 0 Then
                    sRtnErrMsg = "Error Printing Document:" & sDocumentToPrint & ":" & sExtract
                    Return -1
                Else
                    ' Saved after each successful print, so a caller reading
                    ' PrintToScreenOutputPath gets the value from the last document shown.
                    PrintToScreenOutputPath = oReport.PrintToScreenOutputPath
                End If
            End If

        Catch ex As Exception
            sRtnErrMsg = "Error Printing Documents:" & ex.Message
            Return -1
        Finally
            oReport.EmailParameters.ClearAllRecipients()
            oReport.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Adds the DocumentsPrinter table, and for version 4 the LabelPrinters table, only when
    ''' missing, so an existing table keeps its rows and columns. Columns are untyped strings;
    ''' DocType and DocName have no default, the others default to '', and OutputToScreen defaults
    ''' to 'S'. Returns the same DataSet it was given.
    ''' </summary>
    Private Function AddEmptyDataTableToDataSet(ByVal bVersion4 As Boolean,
                                                ByVal dsDocPrinter As DataSet) As DataSet
        'This function adds an empty printer table if none exists
        Dim oCol As DataColumn, oRow As DataRow
        Dim dt As DataTable
        Dim dt2 As DataTable = Nothing
        If Not dsDocPrinter.Tables.Contains("DocumentsPrinter") Then
            dsDocPrinter.Tables.Add("DocumentsPrinter")
            dt = dsDocPrinter.Tables("DocumentsPrinter")
            oCol = dt.Columns.Add("DocType")
            oCol = dt.Columns.Add("DocName")
            oCol = dt.Columns.Add("Printer")
            oCol.DefaultValue = ""
            oCol = dt.Columns.Add("ID")
            oCol.DefaultValue = ""
            oCol = dt.Columns.Add("ParentID")
            oCol.DefaultValue = ""
            If bVersion4 Then
                oCol = dt.Columns.Add("OutputToScreen")
                oCol.DefaultValue = "S"
            End If
        End If

        If bVersion4 Then
            If Not dsDocPrinter.Tables.Contains("LabelPrinters") Then
                dsDocPrinter.Tables.Add("LabelPrinters")
                dt2 = dsDocPrinter.Tables("LabelPrinters")
                oCol = dt2.Columns.Add("Carrier")
                oCol = dt2.Columns.Add("LabelType")
                oCol.DefaultValue = ""
                oCol = dt2.Columns.Add("Manifest")
                oCol.DefaultValue = ""
                oCol = dt2.Columns.Add("LabelPrinter")
                oCol.DefaultValue = ""

                ' Pre-fills one row per carrier with blank label type, manifest and label printer.
                oRow = dt2.NewRow
                oRow.Item("Carrier") = "UPS"
                dt2.Rows.Add(oRow)
                oRow = dt2.NewRow
                oRow.Item("Carrier") = "FEDEX"
                dt2.Rows.Add(oRow)
                oRow = dt2.NewRow
                oRow.Item("Carrier") = "USPS"
                dt2.Rows.Add(oRow)
            End If
        End If

        Return dsDocPrinter

    End Function

    ''' <summary>
    ''' Empty association DataSet used when no saved file exists.
    ''' </summary>
    Private Function CreateEmptyDocumentPrinterDataSet(ByVal bVersion4 As Boolean) As DataSet
        Dim dsRpRrinter As New DataSet
        AddEmptyDataTableToDataSet(bVersion4, dsRpRrinter)
        Return dsRpRrinter

    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch holds no cleanup, so the method only records that Dispose has run.
        If Not Me.disposedValue Then
            If disposing Then
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Public IDisposable entry point; SuppressFinalize tells the runtime not to run a
        ' finalizer for this instance.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class
