Imports System.IO

' J39 templates saved locally, J40 printing through the report engine (Fenbenex.AllPrint stand-in) and
' the rules that choose the documents and their copies.
Public Class DocumentTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named temp folder, which Dispose deletes together
    ''' with everything in it.
    ''' </summary>
    Private ReadOnly c_sFolder As String = Path.Combine(Path.GetTempPath, "docs-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(c_sFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(c_sFolder, True)
    End Sub

    ''' <summary>What the report stand-in recorded for one template of the folder.</summary>
    Private Function Printed(ByVal sTemplate As String) As String
        ' Printing records each template as "<template>.print.txt" in this folder. The empty
        ' string means that template was not printed.
        Dim sFile As String = Path.Combine(c_sFolder, sTemplate & ".print.txt")
        Return If(File.Exists(sFile), File.ReadAllText(sFile), "")
    End Function

    ''' <summary>
    ''' DoPrinting asks for the template with its extension in capitals ("Invoice.RPT"); Windows
    ''' finds the saved "Invoice.rpt" so, Mono here does not, so the test renames it.
    ''' </summary>
    Private Sub AsWindowsFindsThem()
        For Each sFile As String In Directory.GetFiles(c_sFolder)
            ' Only the extension is upper-cased: Invoice.rpt becomes Invoice.RPT.
            File.Move(sFile, Path.ChangeExtension(sFile, Path.GetExtension(sFile).ToUpper))
        Next
    End Sub

    <Fact>
    Public Sub SaveDocumentsToLocalWritesEachTemplate()
        Dim sDb As String = TestDatabase.MacolaCompany("MacDocsSave")
        AddDocument(sDb, "INV", "Invoice", "C:\Docs\Invoice.rpt", sTemplate:="invoice layout")
        AddDocument(sDb, "INV", "Packing", "C:\Docs\Packing.lbl", sTemplate:="label layout")
        ' Missing is given no template text.
        AddDocument(sDb, "INV", "Missing", "C:\Docs\Missing.rpt")
        AddDocument(sDb, "SHD", "Bill", "C:\Docs\Bill.rpt", sTemplate:="bill layout")
        Dim oConnection As ConnectionInfo = Connect(sDb)
        Dim dtDocuments As DataTable = Nothing, sPath As String = "", sErr As String = ""
        ' Only INV documents are saved. The folder is returned in sPath, and dtDocuments holds all
        ' three INV rows.
        Assert.Equal(0, oConnection.Documents.SaveDocumentsToLocal("INV", False, c_sFolder, dtDocuments, sPath, sErr))
        Assert.Equal(c_sFolder, sPath)
        Assert.Equal(3, dtDocuments.Rows.Count)
        Assert.Equal("invoice layout", File.ReadAllText(Path.Combine(c_sFolder, "Invoice.rpt")))
        Assert.Equal("label layout", File.ReadAllText(Path.Combine(c_sFolder, "Packing.lbl")))
        ' Two files, not three: Missing had no template so no file was written, and SHD's Bill is
        ' of another type.
        Assert.Equal(2, Directory.GetFiles(c_sFolder).Length)
    End Sub

    <Fact>
    Public Sub PrintDocumentsHandsEachDocumentToTheReportWithItsPrinter()
        Dim sDb As String = TestDatabase.MacolaCompany("MacDocsPrint")
        AddDocument(sDb, "INV", "Invoice", "C:\Docs\Invoice.rpt", sTemplate:="invoice layout")
        AddDocument(sDb, "INV", "Packing", "C:\Docs\Packing.lbl", iCopies:=2, sTemplate:="label layout")
        TestDatabase.Exec(sDb, "update wsDocuments set Orientation = 'Landscape' where DocumentName = 'Invoice'")
        Dim oConnection As ConnectionInfo = Connect(sDb)
        Dim dtDocuments As DataTable = Nothing, sPath As String = "", sErr As String = ""
        Assert.Equal(0, oConnection.Documents.SaveDocumentsToLocal("INV", False, c_sFolder, dtDocuments, sPath, sErr))
        AsWindowsFindsThem()
        Dim colPrinters As New DataStructures.DocumentPrinters
        colPrinters.add("INV", "Invoice", DefaultPrinter())
        ' Upper-case PACKING still finds the Packing document, since printer lookup ignores case.
        colPrinters.add("INV", "PACKING", DefaultPrinter())
        Dim colParameters As New DataStructures.DocumentParameters
        colParameters.add("ORDERNO", "1001")

        ' The lower-case "inv" still selects the INV documents. The 1 is the number of copies for
        ' documents that do not set their own.
        Assert.Equal(0, oConnection.Documents.PrintDocuments(sPath, "inv", colParameters, colPrinters, 1, sErr))
        Dim sInvoice As String = Printed("Invoice.RPT")
        Assert.Contains("Destination: ReportDestinationPrinter", sInvoice)
        Assert.Contains("Printer: " & DefaultPrinter(), sInvoice)
        ' Invoice prints the single copy passed in; Packing, checked below, prints the 2 copies
        ' set on its own document.
        Assert.Contains("Copies: 1", sInvoice)
        Assert.Contains("Orientation: LandScapeOrientation", sInvoice)
        Assert.Contains("Parameter ORDERNO = 1001", sInvoice)
        ' The print record carries the connection details, including the company database name.
        Assert.Contains(" / MacDocsPrint as ", sInvoice)
        Assert.Contains("Copies: 2", Printed("Packing.LBL"))

        File.Delete(Path.Combine(sPath, "Packing.LBL"))
        Assert.Equal(-1, oConnection.Documents.PrintDocuments(sPath, "INV", colParameters, colPrinters, 1, sErr))
        ' A template missing from the folder stops printing with -1 and an error that names the
        ' file.
        Assert.Contains("Packing.LBL  does not exist", sErr)
    End Sub

    <Fact>
    Public Sub DocumentsAreChosenByCustomerTypeItemAndCategory()
        Dim sDb As String = TestDatabase.MacolaCompany("MacDocsRules")
        TestDatabase.MacolaCustomersAndItems(sDb)
        ' C1 has customer type RETAIL and C2 has WHOLE.
        TestDatabase.Exec(sDb, "insert into arcusfil_sql values ('C1', 'RETAIL'); insert into arcusfil_sql values ('C2', 'WHOLE')")
        TestDatabase.Exec(sDb, "insert into imitmidx_sql values ('ITEM1', 'CAT', 12)")
        AddDocument(sDb, "PCK", "Std", "C:\Docs\Std.rpt")
        AddDocument(sDb, "PCK", "Off", "C:\Docs\Off.rpt", bEnabled:=False)
        AddDocument(sDb, "PCK", "Vip", "C:\Docs\Vip.rpt", sAccessType:="V")
        ' Off is disabled. Vip and Carton have access type V, so they come back only through the
        ' rules below.
        AddDocument(sDb, "PCK", "Carton", "C:\Docs\Carton.rpt", sAccessType:="V")
        TestDatabase.Exec(sDb, "insert into wsDocumentCustomer (DocType, DocumentName, Customer, TableType, seqNo) values ('PCK', 'Vip', 'C1', 0, 1)")
        TestDatabase.Exec(sDb, "insert into wsDocumentCustomer (DocType, DocumentName, Customer, TableType, seqNo) values ('PCK', 'Std', 'C1', 0, 2)")
        ' TableType 0 ties a document to the customer code C1, and TableType 1 ties one to the
        ' customer type WHOLE.
        TestDatabase.Exec(sDb, "insert into wsDocumentCustomer (DocType, DocumentName, Customer, TableType, seqNo) values ('PCK', 'Vip', 'WHOLE', 1, 1)")
        ' This item rule uses TableType 1 for the category CAT, which ITEM1 has.
        TestDatabase.Exec(sDb, "insert into wsDocumentItem (DocType, DocumentName, ItemNo, TableType, seqNo) values ('PCK', 'Carton', 'CAT', 1, 1)")
        ' A customer-type row of another doc type does not touch PCK's documents.
        TestDatabase.Exec(sDb, "insert into wsDocumentCustomer (DocType, DocumentName, Customer, TableType, seqNo) values ('INV', 'Std', 'WHOLE', 1, 1)")
        Dim oDocuments As cDocuments = Connect(sDb).Documents
        ' fChosen returns the chosen document names sorted, so the checks below do not depend on
        ' row order.
        Dim fChosen = Function(sCustomer As String, sItem As String) As String
                          Dim dtDocuments As DataTable = Nothing, bFound As Boolean, sErr As String = ""
                          Assert.Equal(0, oDocuments.GetDefaultDocuments("PCK", sCustomer, sItem, bFound, dtDocuments, sErr))
                          Return String.Join(",", dtDocuments.Rows.Cast(Of DataRow).Select(Function(r) r("DocumentName").ToString).OrderBy(Function(s) s))
                      End Function
        ' With no customer and no item, only Std comes back: it is enabled and has no access type.
        Assert.Equal("Std", fChosen("", ""))
        ' C1's own rows give Vip alone, even though Std also has a C1 row.
        Assert.Equal("Vip", fChosen("C1", ""))
        ' C2 has no own rows, but its WHOLE type adds Vip to Std.
        Assert.Equal("Std,Vip", fChosen("C2", ""))
        ' C9 has no rows of any kind and gets the plain Std.
        Assert.Equal("Std", fChosen("C9", ""))
        ' ITEM1's CAT category adds Carton to Std.
        Assert.Equal("Carton,Std", fChosen("", "ITEM1"))
    End Sub

    <Fact>
    Public Sub CopiesFollowThePromptAndCartonRules()
        Dim sDb As String = TestDatabase.MacolaCompany("MacDocsCopies")
        TestDatabase.MacolaCustomersAndItems(sDb)
        TestDatabase.Exec(sDb, "insert into imitmidx_sql values ('ITEM1', 'CAT', 12)")
        ' Slip has 2 copies of its own and asks for a prompt; Carton has its copies calculated;
        ' Unassigned gets no entry in colPrinters.
        AddDocument(sDb, "PCK", "Slip", "C:\Docs\Slip.rpt", iCopies:=2, bPromptFor:=True, sTemplate:="slip")
        AddDocument(sDb, "PCK", "Carton", "C:\Docs\Carton.rpt", bCalcCarton:=True, sTemplate:="carton")
        AddDocument(sDb, "PCK", "Unassigned", "C:\Docs\Unassigned.rpt", sTemplate:="unassigned")
        Dim oDocuments As cDocuments = Connect(sDb).Documents
        Dim dtDocuments As DataTable = Nothing, sPath As String = "", sErr As String = ""
        Assert.Equal(0, oDocuments.SaveDocumentsToLocal("PCK", False, c_sFolder, dtDocuments, sPath, sErr))
        AsWindowsFindsThem()
        Dim colPrinters As New DataStructures.DocumentPrinters
        colPrinters.add("PCK", "Slip", DefaultPrinter())
        colPrinters.add("PCK", "Carton", DefaultPrinter())

        ' The call passes item ITEM1, a quantity of 25 and 5 copies.
        Assert.Equal(0, oDocuments.PrintDocuments(sPath, "PCK", "", "ITEM1", 25, 0, New DataStructures.DocumentParameters, colPrinters, 5, sErr))
        ' Slip is a prompt document, so it prints the 5 copies passed in instead of its own 2.
        Assert.Contains("Copies: 5", Printed("Slip.RPT"))
        ' Carton's count of 3 comes from the carton rule, using the quantity 25 and ITEM1's item
        ' row.
        Assert.Contains("Copies: 3", Printed("Carton.RPT"))
        ' Unassigned, which has no printer entry, leaves no print record.
        Assert.Equal("", Printed("Unassigned.RPT"))
        Dim bPrompt As Boolean
        Assert.Equal(0, oDocuments.CheckForPromptRequirement("PCK", "", "", 0, 0, bPrompt, sErr))
        ' Slip's prompt flag makes the prompt required.
        Assert.True(bPrompt)
    End Sub

    <Fact>
    Public Sub FailedDocumentQueryIsAnError()
        Dim sDb As String = TestDatabase.MacolaCompany("MacDocsOldSchema")
        If CInt(TestDatabase.Scalar(sDb, "select count(*) from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = 'wsDocuments' and COLUMN_NAME = 'UseDefault'")) > 0 Then
            ' The UseDefault column is dropped when present, so the document query cannot run.
            TestDatabase.Exec(sDb, "alter table wsDocuments drop column UseDefault")
        End If
        AddDocument(sDb, "INV", "Invoice", "C:\Docs\Invoice.rpt")
        Dim oDocuments As cDocuments = Connect(sDb).Documents
        Dim dtDocuments As DataTable = Nothing, bFound As Boolean, sErr As String = ""
        Assert.Equal(-1, oDocuments.GetDefaultDocuments("INV", "", "", bFound, dtDocuments, sErr))
        ' The failure returns -1, and the error text names the missing column.
        Assert.Contains("UseDefault", sErr)
        Dim oShown As New List(Of String)
        ' Drive handles each form as it is shown: here it records the caption and closes the form,
        ' so the PrintDocuments call cannot block on a dialog.
        Using Drive(Sub(f)
                        oShown.Add(f.Text)
                        f.Close()
                    End Sub)
            Assert.Equal(-1, oDocuments.PrintDocuments(c_sFolder, "INV", New DataStructures.DocumentParameters, 1, sErr))
        End Using
        ' The failed query shows exactly one form, whose caption is checked here.
        Assert.Equal({"Fenbenex"}, oShown)
    End Sub

    <Fact>
    Public Sub PrintingDebugShowsTheDocumentQuery()
        Dim sDb As String = TestDatabase.MacolaCompany("MacDocsDebug")
        AddDocument(sDb, "INV", "Invoice", "C:\Docs\Invoice.rpt")
        AddDocument(sDb, "INV", "Packing", "C:\Docs\Packing.lbl")
        Dim oDocuments As cDocuments = Connect(sDb).Documents
        Dim sConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        ' The settings location is redirected to the temp folder, so SaveSettings writes there and
        ' not into the user's own configuration; Finally puts the old value back.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", c_sFolder)
        Try
            Directory.CreateDirectory(Path.Combine(c_sFolder, "Fenbenex"))
            Dim oFlags As New DebugFlags With {.DebugPrinting = True}
            Dim sErr As String = ""
            ' Debug printing is turned on before the print call.
            Assert.Equal(0, oFlags.SaveSettings(sErr))
            Dim sDialog As String = "", iBoxes As Integer = 0
            Using Drive(Sub(f)
                            ' The debug dialog shows the document type, the document count and the
                            ' query. Every other form shown is counted and closed.
                            If TypeOf f Is frmDocPrintDebug Then
                                sDialog = Find(f, "lblDocType").Text & " " & Find(f, "lblCount").Text & " " & Find(f, "txtSql").Text.Length
                                Click(f, "cmdClose")
                            Else
                                iBoxes += 1
                                f.Close()
                            End If
                        End Sub)
                Assert.Equal(0, oDocuments.PrintDocuments(c_sFolder, "INV", New DataStructures.DocumentParameters, 1, sErr))
            End Using
            ' Two INV documents were found, and the query text is not empty.
            Assert.StartsWith("INV 2 ", sDialog)
            Assert.NotEqual("INV 2 0", sDialog)
            Assert.True(iBoxes > 0)
        Finally
            ' The variable is set back even when an assertion above fails.
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", sConfig)
            ' The debug switch is one global flag (it also turns on the connection's message
            ' boxes); a new Printers reads it again from the user's own settings.
            Dim oReadAgain As New Printers
        End Try
    End Sub

End Class
