Imports System.Drawing.Printing

' J38: a user's printer per document of a doc type (wsDeviceSettings), asked with frmChoosePrinter
' where one is missing.
Public Class PrinterTests

    ''' <summary>
    ''' The first build finds no saved printer for either enabled document, so the choice window
    ''' opens once for each of them. cmdOK accepts the preselected printer, which matches
    ''' DefaultPrinter. That choice is saved and is read back by a second build, which opens no
    ''' window.
    ''' </summary>
    <Fact>
    Public Sub MissingChoiceIsAskedSavedAndFoundOnTheNextCall()
        Dim sDb As String = TestDatabase.MacolaCompany("MacPrinters")
        ' The document name is shown upper-cased in lblDocumentName, so the answers read "INVOICE"
        ' and "PACKING".
        AddDocument(sDb, "INV", "Invoice", "C:\Docs\Invoice.rpt")
        AddDocument(sDb, "INV", "Packing", "C:\Docs\Packing.lbl")
        ' The disabled document gets no window, and FindPrinter answers "" for it, not the default
        ' printer.
        AddDocument(sDb, "INV", "Old", "C:\Docs\Old.rpt", bEnabled:=False)
        Dim oConnection As ConnectionInfo = Connect(sDb)
        Dim oAsked As New List(Of String)
        Dim colPrinters As New DataStructures.DocumentPrinters
        Dim sErr As String = ""
        ' Screen output is offered for the report only.
        Using Drive(Sub(f)
                        ' Each entry is the label text followed by the item count of the icbOutput
                        ' combo, for example "INVOICE 2" against "PACKING 1".
                        oAsked.Add(Find(f, "lblDocumentName").Text & " " & CObj(Find(f, "icbOutput")).Properties.Items.Count)
                        Click(f, "cmdOK")
                    End Sub)
            ' The doc type is passed padded and lower-case, yet every lookup below uses "INV", so
            ' the build has to trim and upper-case it before using it.
            Assert.Equal(0, New Printers().BuildDocumentPrinterCollection(oConnection, " inv ", colPrinters, sErr))
        End Using
        Assert.Equal({"INVOICE 2", "PACKING 1"}, oAsked)
        Assert.Equal(DefaultPrinter(), colPrinters.FindPrinter("INV", "Invoice"))
        Assert.Equal(DefaultPrinter(), colPrinters.FindPrinter("INV", "Packing"))
        Assert.Equal("", colPrinters.FindPrinter("INV", "Old"))
        ' Three rows are expected in wsDeviceSettings for the session's user and this type,
        ' although only two windows were answered.
        Assert.Equal(3, CInt(TestDatabase.Scalar(sDb, "select count(*) from wsDeviceSettings where FenbeNexUser = 'ann' and DocType = 'INV'")))

        oAsked.Clear()
        ' A new collection makes the second build read the saved choices from the database instead
        ' of reusing the ones already collected.
        colPrinters = New DataStructures.DocumentPrinters
        Using Drive(Sub(f)
                        oAsked.Add(Find(f, "lblDocumentName").Text)
                        Click(f, "cmdCancel")
                    End Sub)
            Assert.Equal(0, New Printers().BuildDocumentPrinterCollection(oConnection, "INV", colPrinters, sErr))
        End Using
        ' The handler here would cancel, so an empty list shows that the saved rows were enough
        ' and no window opened.
        Assert.Empty(oAsked)
        Assert.Equal(DefaultPrinter(), colPrinters.FindPrinter("INV", "Packing"))
    End Sub

    ''' <summary>
    ''' A saved printer that is not installed counts as missing and is asked for again. Cancel
    ''' leaves that document with PrintingCancelled set and an empty PrinterName, while a saved
    ''' "PRINT TO SCREEN" is kept as it is.
    ''' </summary>
    <Fact>
    Public Sub VanishedPrinterIsAskedAgainAndCancelSkipsTheDocument()
        Dim sDb As String = TestDatabase.MacolaCompany("MacPrinterRules")
        AddDocument(sDb, "INV", "Invoice", "C:\Docs\Invoice.rpt")
        AddDocument(sDb, "INV", "Packing", "C:\Docs\Packing.lbl")
        Dim oConnection As ConnectionInfo = Connect(sDb)
        Dim oPrinters As New Printers
        Dim sErr As String = ""
        Assert.Equal(0, oPrinters.Insert(oConnection, "ann", "INVOICE", "No Such Printer", "INV", "", False, sErr))
        Assert.Equal(0, oPrinters.Insert(oConnection, "ann", "PACKING", "PRINT TO SCREEN", "INV", "", False, sErr))
        Dim oAsked As New List(Of String)
        Dim colPrinters As New DataStructures.DocumentPrinters
        Using Drive(Sub(f)
                        oAsked.Add(Find(f, "lblDocumentName").Text)
                        Click(f, "cmdCancel")
                    End Sub)
            Assert.Equal(0, oPrinters.BuildDocumentPrinterCollection(oConnection, "INV", colPrinters, sErr))
            Dim oInvoice As DataStructures.DocumentPrinter = colPrinters.FindPrinterObject("INV", "INVOICE")
            Assert.Equal({"INVOICE"}, oAsked)
            Assert.True(oInvoice.PrintingCancelled)
            Assert.Equal("", oInvoice.PrinterName)
            Assert.Equal("PRINT TO SCREEN", colPrinters.FindPrinter("INV", "Packing"))

            ' Writing the chosen printer back through UpdateDocTypeDocumentPrinterDefinition means
            ' the next build finds it without opening a window, so oAsked still holds one entry at
            ' the end.
            oInvoice.PrinterName = DefaultPrinter()
            Assert.Equal(0, oPrinters.UpdateDocTypeDocumentPrinterDefinition(oConnection, oInvoice, sErr))
            colPrinters = New DataStructures.DocumentPrinters
            Assert.Equal(0, oPrinters.BuildDocumentPrinterCollection(oConnection, "INV", colPrinters, sErr))
            Assert.Equal(DefaultPrinter(), colPrinters.FindPrinter("INV", "Invoice"))

            colPrinters = New DataStructures.DocumentPrinters
            ' A type with no documents still returns 0 and gives an empty collection.
            Assert.Equal(0, oPrinters.BuildDocumentPrinterCollection(oConnection, "NODOCS", colPrinters, sErr))
            Assert.Equal(0, colPrinters.Count)
        End Using
        Assert.Equal({"INVOICE"}, oAsked)
    End Sub

    <Fact>
    Public Sub InstalledPrintersAndTheUnfilledXmlTablesAnswer()
        Dim oPrinters As New Printers
        Dim sDefault As String = "", bValid As Boolean, sErr As String = ""
        Assert.Equal(0, oPrinters.GetDefaultPrinter(sDefault, sErr))
        Assert.Equal(DefaultPrinter(), sDefault)
        ' The check is expected to ignore letter case and surrounding spaces when it compares
        ' against the installed printers.
        Assert.Equal(0, oPrinters.IsPrinterValid(" " & sDefault.ToLower & " ", bValid, sErr))
        Assert.True(bValid)
        Assert.Equal(0, oPrinters.IsPrinterValid("No Such Printer", bValid, sErr))
        Assert.False(bValid)

        ' bFound starts True so the assertion can show that the call clears it.
        Dim bFound As Boolean = True
        Dim colPrinters As DataStructures.DocumentPrinters = Nothing
        Assert.Equal(0, oPrinters.ReturnPrinterDocTypeAssociationCollection("INV", bFound, colPrinters, sErr))
        Assert.False(bFound)
        Assert.Equal(0, colPrinters.Count)
        ' With no association found, the destination falls back to ToScreen and bFound is cleared.
        Assert.Equal(Fenbenex.AllPrint.Report.DestinationEnum.ToScreen, oPrinters.DefaultOutputDestination("INV", bFound))
        Assert.False(bFound)
    End Sub

End Class
