Imports System.IO

' J41 reprint of a stored carrier label, J42 the document lists and the DocPrinters XML files.
Public Class DocumentListTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own uniquely named temp folder, which Dispose deletes together
    ''' with everything in it.
    ''' </summary>
    Private ReadOnly c_sFolder As String = Path.Combine(Path.GetTempPath, "doclists-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(c_sFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(c_sFolder, True)
    End Sub

    <Fact>
    Public Sub ReprintShippingLabelPrintsTheCarrierPdfAndArchivesIt()
        Dim sDb As String = TestDatabase.MacolaCompany("MacReprint")
        Dim sReprint As String = Directory.CreateDirectory(Path.Combine(c_sFolder, "reprint")).FullName
        Dim sArchive As String = Directory.CreateDirectory(Path.Combine(c_sFolder, "archive")).FullName
        File.WriteAllText(Path.Combine(sReprint, "ShipRush UPS Label for 1Z111.pdf"), "ups")
        ' Each PDF name ends with the tracking number of a wsPKG row below; this is how a package
        ' number finds its label file.
        File.WriteAllText(Path.Combine(sReprint, "ShipRush USPS Label for 9400222.pdf"), "usps")
        TestDatabase.Exec(sDb, "insert into wssettings_sql (settinggroup, settingname, StringValue) values ('ws setup', 'PPLabelReprintFolder', @p0)", sReprint)
        ' Package 1 is a UPS shipment with a PDF. Package 2's shipment has carrier code P. Package
        ' 3 is UPS but has no PDF file.
        TestDatabase.Exec(sDb, "insert into wsPKG values (1, 10, '1Z111'); insert into wsPKG values (2, 20, '9400222'); insert into wsPKG values (3, 30, '1Z333')")
        TestDatabase.Exec(sDb, "insert into wspkgshipment values (10, 'UPS'); insert into wspkgshipment values (20, 'P'); insert into wspkgshipment values (30, 'UPS')")
        Dim oDocuments As cDocuments = Connect(sDb).Documents
        Dim colPrinters As New DataStructures.DocumentPrinters
        colPrinters.add("PKGPLR", "UPSReprint", DefaultPrinter())
        ' Reprint printers are looked up by type PKGPLR and a carrier name with "Reprint" after
        ' it. The USPS entry sends to the screen instead of a printer.
        colPrinters.add("PKGPLR", "USPSReprint", "PRINT TO SCREEN")
        Dim sErr As String = ""

        Assert.Equal(0, oDocuments.ReprintShippingLabel(2, colPrinters, sErr))
        ' Printing leaves a ".print.txt" record beside the PDF. For the screen destination it
        ' names no printer.
        Dim sUsps As String = File.ReadAllText(Path.Combine(sReprint, "ShipRush USPS Label for 9400222.pdf.print.txt"))
        Assert.Contains("Printer: " & Environment.NewLine, sUsps)
        Assert.Contains("Destination: ReportDestinationScreen", sUsps)
        ' Package 3 exists but no file carries its tracking number, so the call returns -1.
        Assert.Equal(-1, oDocuments.ReprintShippingLabel(3, colPrinters, sErr))
        Assert.Contains("No reprint PDF file exists", sErr)
        ' Package 4 has no wsPKG row.
        Assert.Equal(-1, oDocuments.ReprintShippingLabel(4, colPrinters, sErr))
        Assert.Equal("Package record not found for package number:4", sErr)

        TestDatabase.Exec(sDb, "insert into wssettings_sql (settinggroup, settingname, IntValue) values ('PikPak', 'PPLabelMoveToArchive', 1)")
        ' With PPLabelMoveToArchive set to 1 and an archive folder configured, the PDF is moved
        ' after it prints.
        TestDatabase.Exec(sDb, "insert into wssettings_sql (settinggroup, settingname, StringValue) values ('ws setup', 'PPLabelArchiveFolder', @p0)", sArchive)
        Assert.Equal(0, oDocuments.ReprintShippingLabel(1, colPrinters, sErr))
        Dim sUps As String = File.ReadAllText(Path.Combine(sReprint, "ShipRush UPS Label for 1Z111.pdf.print.txt"))
        Assert.Contains("Printer: " & DefaultPrinter(), sUps)
        Assert.Contains("Destination: ReportDestinationPrinter", sUps)
        Assert.True(File.Exists(Path.Combine(sArchive, "ShipRush UPS Label for 1Z111.pdf")))
        ' The file was moved, not copied: it is gone from the reprint folder.
        Assert.False(File.Exists(Path.Combine(sReprint, "ShipRush UPS Label for 1Z111.pdf")))
    End Sub

    <Fact>
    Public Sub DocumentListsAndPrinterFiles()
        Dim sDb As String = TestDatabase.MacolaCompany("MacDocLists")
        TestDatabase.Exec(sDb, "insert into wspkgtype (ID, pkg_type, description) values (1, '01', 'Box'); insert into wspkgtype (ID, pkg_type, description) values (2, '02', 'Pallet')")
        For Each sDoc As String In {"PKG01|Box label", "PKGBOL|Bol", "PKG09|No type", "INV|Invoice", "SHD|Bill"}
            ' PKG09 has no matching wspkgtype row; INV and SHD are documents of other kinds.
            AddDocument(sDb, sDoc.Split("|"c)(0), sDoc.Split("|"c)(1), "C:\Docs\x.rpt")
        Next
        Dim oDocuments As cDocuments = Connect(sDb).Documents
        ' There is one entry for each wspkgtype row, plus PKGBOL, PKGINV and PKGMBOL, whether or
        ' not documents exist for them; PKG09 is not listed.
        Assert.Equal({"PKG01", "PKG02", "PKGBOL", "PKGINV", "PKGMBOL"},
                     oDocuments.GetListOfAllValidPP4DocTypes().Rows.Cast(Of DataRow).Select(Function(r) r("PkgType").ToString))
        Dim dtDocuments As DataTable = Nothing, bFound As Boolean
        Assert.Equal(0, oDocuments.GetDocumentsDataTable(bFound, dtDocuments))
        ' Only documents whose type is on that list come back, so PKG09, INV and SHD are left out.
        Assert.Equal({"PKG01 Box label", "PKGBOL Bol"}, dtDocuments.Rows.Cast(Of DataRow).Select(Function(r) r("DocType").ToString & " " & r("DocumentName").ToString))
        Dim bValid As Boolean, sErr As String = ""
        ' The type and name are trimmed and compared without case. A document that does not exist
        ' still returns 0, with bValid False.
        Assert.Equal(0, oDocuments.IsValidDoc("inv ", " Invoice", bValid, sErr))
        Assert.True(bValid)
        Assert.Equal(0, oDocuments.IsValidDoc("INV", "Nothing like it", bValid, sErr))
        Assert.False(bValid)

        Dim dsPrinters As DataSet = oDocuments.GetDocPrinterDataSet(c_sFolder)
        ' The printer set lists the INV and SHD documents with IDs 1 and 2. DocType is trimmed
        ' here because the stored value can carry padding.
        Assert.Equal({"INV/Invoice/1", "SHD/Bill/2"}, dsPrinters.Tables("DocumentsPrinter").Rows.Cast(Of DataRow).Select(Function(r) r("DocType").ToString.Trim & "/" & r("DocName").ToString & "/" & r("ID").ToString))
        dsPrinters.Tables("DocumentsPrinter").Rows(1)("Printer") = DefaultPrinter()
        Assert.Equal(0, oDocuments.SaveDocPrinterDataSet(dsPrinters, c_sFolder, sErr))
        ' Saving into a folder that does not exist returns -1.
        Assert.Equal(-1, oDocuments.SaveDocPrinterDataSet(dsPrinters, Path.Combine(c_sFolder, "none"), sErr))
        ' Reading again returns the printer that was just saved, so the set is read from the saved
        ' file.
        dsPrinters = oDocuments.GetDocPrinterDataSet(c_sFolder)
        Assert.Equal(2, dsPrinters.Tables("DocumentsPrinter").Rows.Count)
        Assert.Equal(DefaultPrinter(), dsPrinters.Tables("DocumentsPrinter").Rows(1)("Printer"))

        Dim dsV4 As DataSet = Nothing
        Dim fTree = Function(ds As DataSet) ds.Tables("DocumentsPrinter").Rows.Cast(Of DataRow).Select(Function(r) r("DocType").ToString & "/" & r("DocName").ToString & "/" & r("ParentID").ToString)
        Assert.Equal(0, oDocuments.GetDocumentPrinterDataSetV4(c_sFolder, dsV4))
        ' Package-type nodes and document-type nodes come first, with ParentID NONE. A PKG01
        ' document hangs under PKG01_PARENT; PKGBOL, which has no wspkgtype row, has an empty
        ' ParentID.
        Assert.Equal({"PKG01/Box/NONE", "PKG02/Pallet/NONE", "INV/Invoices/NONE", "SHD/Bill of lading/NONE", "PKG01/Box label/PKG01_PARENT", "PKGBOL/Bol/"}, fTree(dsV4))
        ' One label-printer row is built for each of the three carriers.
        Assert.Equal({"UPS", "FEDEX", "USPS"}, dsV4.Tables("LabelPrinters").Rows.Cast(Of DataRow).Select(Function(r) r("Carrier").ToString))
        bFound = False
        Dim dsRead As DataSet = Nothing
        Assert.Equal(0, oDocuments.ReadExistingDocumentPrinterDataSetV4(c_sFolder, bFound, dsRead))
        ' Before DocPrintersV4.xml exists the read still returns 0, with bFound False.
        Assert.False(bFound)
        dsV4.Tables("LabelPrinters").Rows(0)("LabelPrinter") = DefaultPrinter()
        dsV4.WriteXml(Path.Combine(c_sFolder, "DocPrintersV4.xml"))
        Assert.Equal(0, oDocuments.ReadExistingDocumentPrinterDataSetV4(c_sFolder, bFound, dsRead))
        Assert.True(bFound)
        Assert.Equal(DefaultPrinter(), dsRead.Tables("LabelPrinters").Rows(0)("LabelPrinter"))
        AddDocument(sDb, "PKG02", "Pallet label", "C:\Docs\x.rpt")
        Assert.Equal(0, oDocuments.GetDocumentPrinterDataSetV4(c_sFolder, dsV4))
        ' Rebuilding after a new document keeps the label printer saved in the file.
        Assert.Equal(DefaultPrinter(), dsV4.Tables("LabelPrinters").Rows(0)("LabelPrinter"))
        Assert.Equal("PKG02/Pallet label/PKG02_PARENT", fTree(dsV4).Last)
        ' The new PKG02 document makes 6 + 1 = 7 rows.
        Assert.Equal(7, dsV4.Tables("DocumentsPrinter").Rows.Count)
        dsV4.Tables("DocumentsPrinter").Clear()
        dsV4.WriteXml(Path.Combine(c_sFolder, "DocPrintersV4.xml")) ' a saved file without documents
        ' The saved file has no documents, yet the rebuild still produces all 7 rows from the
        ' database.
        Assert.Equal(0, oDocuments.GetDocumentPrinterDataSetV4(c_sFolder, dsV4))
        Assert.Equal(7, dsV4.Tables("DocumentsPrinter").Rows.Count)
    End Sub

End Class
