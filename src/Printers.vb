' Works out which printer each document of a document type goes to for the current user, using the
' document list in wsDocuments and the saved assignments in wsDeviceSettings.
' BuildDocumentPrinterCollection drives the flow: RefreshPrinterListFromDeviceSettings fills a
' DocumentPrinters collection and blanks printers not installed here, AllowUserPrinterChoice shows
' frmChoosePrinter for enabled documents still lacking a printer, and
' InsertNewPrinterInfoIntoWsDeviceSettings writes remembered choices and missing rows back. The
' Integer methods signal success with 0 and most failures with -1, passing the reason back in a
' ByRef message that each layer prefixes with its own name. The constructor reads the debug flag
' into ModGlbVars.c_bDebugMode, which gates the diagnostic message boxes, and builds the two
' in-memory tables read by ReturnPrinterDocTypeAssociationCollection and DefaultOutputDestination.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports Fenbenex.AllPrint

Public Class Printers
    ''' <summary>
    ''' Document/printer rows with the columns DocType, DocumentName, Printer and PaperSize, set up
    ''' by the constructor through CreateMissingDataTables and searched by
    ''' ReturnPrinterDocTypeAssociationCollection.
    ''' </summary>
    Dim c_dtDocumentPrinters As DataTable
    ''' <summary>
    ''' Rows of DocType and Output, set up by the constructor and scanned by
    ''' DefaultOutputDestination to choose screen or printer for a document type.
    ''' </summary>
    Dim c_dtDocTypeOutput As DataTable
    ''' <summary>
    ''' Private read-only view of c_dtDocumentPrinters; the methods below use the field directly.
    ''' </summary>
    Private ReadOnly Property DocumentPrinters() As System.Data.DataTable
        Get
            Return c_dtDocumentPrinters
        End Get
    End Property
    ''' <summary>
    ''' Private read-only view of c_dtDocTypeOutput; DefaultOutputDestination uses the field
    ''' directly.
    ''' </summary>
    Private ReadOnly Property OutputDestination() As System.Data.DataTable
        Get
            Return c_dtDocTypeOutput
        End Get
    End Property
    ''' <summary>
    ''' When True, BuildDocumentPrinterCollection neither shows the printer choice form nor writes
    ''' to wsDeviceSettings, so documents without a valid printer are returned with a blank printer
    ''' name.
    ''' </summary>
    Public Property IsBrowserApp As Boolean = False
    ''' <summary>
    ''' Sets bRtnIsValid when sPrinterName matches an installed printer after trimming both and
    ''' ignoring case, e.g. " laser1 " matches "LASER1". Returns 0 whether or not a match is found;
    ''' -1 only when an exception occurs (including a Nothing name), with bRtnIsValid left False.
    ''' </summary>
    Public Function IsPrinterValid(sPrinterName As String, ByRef bRtnIsValid As Boolean, ByRef sRtnErrMsg As String) As Integer
        Dim sPrinter As String = ""

        ' Cleared first so an error or no match both leave the caller with False.
        bRtnIsValid = False
        Try
            ' The loop does not stop at a match; later printers cannot clear the flag, so the
            ' result is the same.
            For Each sPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                If sPrinterName.Trim.ToUpper = sPrinter.Trim.ToUpper Then
                    bRtnIsValid = True
                End If
            Next

            Return 0
        Catch ex As Exception
            sRtnErrMsg = "Error trying to determine is printer " & sPrinterName & " is valid:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Scans c_dtDocTypeOutput for rows whose DocType equals sDocType (trimmed, case-insensitive)
    ''' and returns ToPrinter for the first such row whose Output is anything other than SCREEN.
    ''' Example: rows (INV, SCREEN) and (INV, LASER) give ToPrinter with bDestinationFound True; a
    ''' lone (INV, SCREEN) row, no row, or an empty table give ToScreen with bDestinationFound
    ''' False, so the flag reports only a printer destination.
    ''' </summary>
    Public Function DefaultOutputDestination(ByVal sDocType As String, ByRef bDestinationFound As Boolean) As Report.DestinationEnum
        'Default if no entry is found for the doc type.
        Dim oDestination As Report.DestinationEnum = Report.DestinationEnum.ToScreen
        bDestinationFound = False
        If c_dtDocTypeOutput IsNot Nothing Then
            If c_dtDocTypeOutput.Rows.Count > 0 Then
                Dim drow As DataRow = Nothing
                For Each drow In c_dtDocTypeOutput.Rows
                    If drow("DocType").ToString.Trim.ToUpper() = sDocType.Trim.ToUpper Then
                        ' A matching SCREEN row neither ends the loop nor sets the flag, so a
                        ' later matching row for the same type can still select the printer.
                        If drow("Output").ToString.Trim.ToUpper() <> "SCREEN" Then
                            oDestination = Report.DestinationEnum.ToPrinter
                            bDestinationFound = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        Return oDestination
    End Function
    ''' <summary>
    ''' Looks the document up in wsDocuments by type and name and sets oDocumentPrinter.Enabled from
    ''' the enabled column: True when the row exists and the value is True or NULL, False when the
    ''' row is missing or the value is False. On a query error or exception it returns -1 and
    ''' Enabled keeps the True set on entry. AllowUserPrinterChoice calls this before deciding
    ''' whether to offer a printer choice.
    ''' </summary>
    Private Function ValidateDocumentPrinter(ByRef oDocumentPrinter As DataStructures.DocumentPrinter, oDataConnection As ConnectionInfo, ByRef sRtnErrMsg As String) As Integer
        ' Enabled starts True so that an early error return leaves the document usable.
        oDocumentPrinter.Enabled = True
        Try
            Dim sCmd As String = "select enabled from wsDocuments where DocType = @DocType and DocumentName = @DocumentName"
            Using oCmd As New SqlClient.SqlCommand(sCmd)
                With oCmd.Parameters
                    .Clear()
                    ' Type and name are trimmed before being bound so stored padded values compare
                    ' on their text.
                    .Add("@DocType", SqlDbType.Char).Value = oDocumentPrinter.DocumentType.Trim
                    .Add("@DocumentName", SqlDbType.Char).Value = oDocumentPrinter.DocumentName.Trim
                End With
                ' Shows the values being looked up only when debug printing is on, so operators
                ' can check why a document is or is not offered.
                If ModGlbVars.c_bDebugMode Then
                    Dim sMsg As String = "Checking if document is enabled." & vbCrLf & vbCrLf
                    sMsg = sMsg & "DocumentType =" & oDocumentPrinter.DocumentType.Trim.ToString & vbCrLf
                    sMsg = sMsg & "DocumentName =" & oDocumentPrinter.DocumentName.Trim.ToString
                    XtraMessageBox.Show(sMsg, "Fenbenex Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

                Dim drow As DataRow = Nothing
                Dim bFound As Boolean = False
                Dim iReturn As Integer = 0
                ' ReturnSingleRow fills drow and bFound; drow is read below only when bFound is
                ' True.
                iReturn = oDataConnection.SqlProcessor.ReturnSingleRow(oCmd, False, drow, bFound, sRtnErrMsg)
                If iReturn <> 0 Then
                    sRtnErrMsg = "ValidateDocumentPrinter:" & sRtnErrMsg
                    Return -1
                End If

                If bFound Then
                    oDocumentPrinter.Enabled = True
                    ' A NULL enabled value is treated as enabled, so only an explicit False
                    ' disables the document.
                    If Not IsDBNull(drow("enabled")) Then
                        If CBool(drow("enabled")) Then
                            oDocumentPrinter.Enabled = True
                        Else
                            oDocumentPrinter.Enabled = False
                        End If
                    Else
                        oDocumentPrinter.Enabled = True
                    End If
                Else
                    ' A document missing from wsDocuments is disabled, so no printer choice is
                    ' offered for it.
                    oDocumentPrinter.Enabled = False
                End If
                If ModGlbVars.c_bDebugMode Then
                    Dim sResultMsg As String = "Result of enabled check: Document enabled = " & oDocumentPrinter.Enabled.ToString
                    XtraMessageBox.Show(sResultMsg, "Fenbenex Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End Using
        Catch ex As Exception
            sRtnErrMsg = "ValidateDocumentPrinter:" & ex.Message
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Shows frmChoosePrinter once per document in colNewDocumentPrinters that is listed by
    ''' GetDefaultDocuments for this type, customer and item, is enabled in wsDocuments, and has a
    ''' blank or "PRINT TO CHOICE" printer. The chosen printer is written into the collection entry;
    ''' cancelling marks it PrintingCancelled. Returns -1 if the document lookup, or the enabled
    ''' check for any document, fails; a failed save of a remembered choice only shows a message box
    ''' and the loop carries on.
    ''' </summary>
    Private Function AllowUserPrinterChoice(sDocType As String, sCustomer As String, sItemNo As String, ByVal oDataConnection As ConnectionInfo, ByRef colNewDocumentPrinters As DataStructures.DocumentPrinters, ByRef sRtnErr As String) As Integer
        Try
            Dim iReturn As Integer = 0
            Dim sRtnErrMsg As String = ""
            Dim bNoOutputRecord As Boolean = False
            Dim dtDocs As DataTable = Nothing
            ' dtDocs is the list of documents that may be printed for this customer and item;
            ' entries of the collection not named in it are skipped below and keep their printer
            ' untouched.
            iReturn = oDataConnection.Documents.GetDefaultDocuments(sDocType, sCustomer, sItemNo, bNoOutputRecord, dtDocs, sRtnErrMsg)
            If iReturn <> 0 Then
                sRtnErr = "AllowUserPrinterChoice:" & sRtnErrMsg
                Return -1
            End If
            Dim oDocumentPrinter As DataStructures.DocumentPrinter

            ' A single form instance serves every document in the loop, so its inputs are reset
            ' before each ShowDialog; the Using block disposes it even on the early -1 returns.
            Using frm As New frmChoosePrinter

                Dim myResult As DialogResult
                Dim sNewPrinter As String = ""
                Dim drow As DataRow = Nothing
                Dim bNew As Boolean = False
                For Each oDocumentPrinter In colNewDocumentPrinters
                    'make sure document validates to document in wsDocuments
                    bNew = False
                    For Each drow In dtDocs.Rows
                        If drow("DocumentName").ToString.Trim.ToUpper = oDocumentPrinter.DocumentName.Trim.ToUpper Then
                            bNew = True
                            Exit For
                        End If
                    Next
                    If bNew Then
                        ' Both flags are reset per document so values from an earlier run cannot
                        ' carry into this one; SaveOutputChangeToXML later tells
                        ' InsertNewPrinterInfoIntoWsDeviceSettings which entries to update.
                        oDocumentPrinter.SaveOutputChangeToXML = False
                        oDocumentPrinter.PrintingCancelled = False
                        iReturn = ValidateDocumentPrinter(oDocumentPrinter, oDataConnection, sRtnErrMsg)
                        If iReturn <> 0 Then
                            sRtnErr = "AllowUserPrinterChoice:" & sRtnErrMsg
                            Return -1
                        End If

                        If ModGlbVars.c_bDebugMode Then
                            Dim smsg As String = "Checking if eligible for Printer Selection:" & vbCrLf
                            smsg &= "Is Document Enabled = " & oDocumentPrinter.Enabled.ToString & vbCrLf
                            smsg &= "Printer Name from DocPrintersV4.xml = " & oDocumentPrinter.PrinterName & vbCrLf & vbCrLf

                            Dim bPrinterSelectionNeeded As Boolean = False
                            ' Repeats the decision made below only for the debug message; the two
                            ' conditions must stay in step.
                            If oDocumentPrinter.Enabled And (oDocumentPrinter.PrinterName.Trim = "" Or oDocumentPrinter.PrinterName.Trim = "PRINT TO CHOICE") Then
                                bPrinterSelectionNeeded = True
                            End If
                            smsg &= "Printer selection will be shown = " & bPrinterSelectionNeeded.ToString


                            XtraMessageBox.Show(smsg, "Fenbenex Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If

                        ' The printer name is trimmed but not upper-cased here, so only the exact
                        ' text "PRINT TO CHOICE" or a blank triggers the dialog.
                        If oDocumentPrinter.Enabled And (oDocumentPrinter.PrinterName.Trim = "" Or oDocumentPrinter.PrinterName.Trim = "PRINT TO CHOICE") Then

                            ' Screen output is offered only for entries
                            ' RefreshPrinterListFromDeviceSettings marked as Crystal reports from
                            ' their .RPT path.
                            frm.AllowPrintToScreen = oDocumentPrinter.IsCrystalReport
                            frm.lblDocumentName.Text = oDocumentPrinter.DocumentName.Trim
                            frm.lblDocumentType.Text = oDocumentPrinter.DocumentType.Trim
                            frm.DocumentPrintingMode = True
                            sNewPrinter = ""
                            frm.chkRemember.Checked = False

                            myResult = frm.ShowDialog()
                            ' Any result other than Cancel is taken as a choice, e.g. OK with
                            ' output "PRINT TO PRINTER" and printer LASER1 stores LASER1, while
                            ' any other output choice stores "PRINT TO SCREEN".
                            If myResult <> DialogResult.Cancel Then
                                sNewPrinter = frm.SelectedPrinter
                                If frm.SelectedOutputChoice.Trim.ToUpper() <> "PRINT TO PRINTER" Then
                                    'The document is forced to preview because the output choice is not a printer.
                                    sNewPrinter = "PRINT TO SCREEN"
                                End If
                                oDocumentPrinter.PrinterName = sNewPrinter
                                ' With "remember" ticked the choice is flagged and written
                                ' straight away; InsertNewPrinterInfoIntoWsDeviceSettings later
                                ' runs the same update again for every flagged entry.
                                If frm.SelectedChoiceToBeSaved Then
                                    oDocumentPrinter.SaveOutputChangeToXML = frm.SelectedChoiceToBeSaved
                                    iReturn = UpdateDocTypeDocumentPrinterDefinition(oDataConnection, oDocumentPrinter, sRtnErrMsg)
                                    If iReturn <> 0 Then
                                        'This should never happen.
                                        XtraMessageBox.Show("Fenbenex Print:" & sRtnErrMsg, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    End If
                                End If
                            Else
                                ' On cancel PrinterName is left as it was, so callers must check
                                ' PrintingCancelled rather than the printer name.
                                oDocumentPrinter.PrintingCancelled = True
                            End If
                        End If
                    End If
                Next
            End Using
        Catch ex As Exception
            sRtnErr = "AllowUserPrinterChoice:" & ex.Message
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Makes sure dsPrinterXML holds a Printers table (DocType, DocumentName, Printer, PaperSize)
    ''' and a DocTypeOutput table (DocType, Output), creating the DataSet itself when Nothing is
    ''' passed. Existing tables are left as they are, so calling it twice adds nothing. All columns
    ''' are added without a type and so hold strings.
    ''' </summary>
    Private Sub CreateMissingDataTables(ByRef dsPrinterXML As DataSet)
        If dsPrinterXML Is Nothing Then
            dsPrinterXML = New DataSet
        End If
        If dsPrinterXML.Tables.Contains("Printers") = False Then
            'Printers
            '---------
            Dim dtPrinters As New DataTable("Printers")
            dtPrinters.Columns.Add("DocType")
            dtPrinters.Columns.Add("DocumentName")
            dtPrinters.Columns.Add("Printer")
            dtPrinters.Columns.Add("PaperSize")
            dsPrinterXML.Tables.Add(dtPrinters)
        End If
        If dsPrinterXML.Tables.Contains("DocTypeOutput") = False Then
            'DocTypeOutput
            '--------------
            'The "default" output destination for the document.
            Dim dtDocTypeOutput As New DataTable("DocTypeOutput")
            dtDocTypeOutput.Columns.Add("DocType")
            dtDocTypeOutput.Columns.Add("Output")
            dsPrinterXML.Tables.Add(dtDocTypeOutput)
        End If
    End Sub
    ''' <summary>
    ''' Updates the stored printer (stringValue) for the current user's row matching the document's
    ''' type and name in wsDeviceSettings. An UPDATE only changes a row that already exists, which
    ''' is why InsertNewPrinterInfoIntoWsDeviceSettings inserts any missing rows afterwards. Runs
    ''' outside a transaction and returns -1 with a prefixed message on failure.
    ''' </summary>
    Public Function UpdateDocTypeDocumentPrinterDefinition(DataConnection As ConnectionInfo, oDocumentPrinter As DataStructures.DocumentPrinter, ByRef sRtnErrMsg As String) As Integer
        Dim iReturn As Integer = 0
        Try
            Dim sSql As String = "Update wsDeviceSettings set stringValue = @NewPrinter where FenbenexUser = @FenbenexUser and Doctype = @DocType and Name = @DocName"

            Using Cmd As New SqlClient.SqlCommand(sSql)
                With Cmd.Parameters
                    .Clear()
                    ' Parameter lengths follow the column sizes also used by Insert: printer 150,
                    ' user 30, type 30, name 50.
                    .Add("@NewPrinter", SqlDbType.Char, 150).Value = oDocumentPrinter.PrinterName
                    .Add("@FenbenexUser", SqlDbType.Char, 30).Value = DataConnection.UserName
                    .Add("@DocType", SqlDbType.Char, 30).Value = oDocumentPrinter.DocumentType
                    .Add("@DocName", SqlDbType.Char, 50).Value = oDocumentPrinter.DocumentName
                End With
                iReturn = DataConnection.SqlProcessor.ProcessSQL(Cmd, False, sRtnErrMsg)
                If iReturn <> 0 Then
                    sRtnErrMsg = "UpdateDocTypeDocumentPrinterDefinition:" & sRtnErrMsg
                    Return -1
                End If
            End Using
        Catch ex As Exception
            sRtnErrMsg = "UpdateDocTypeDocumentPrinterDefinition:" & ex.Message
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Persists the printer choices in colDocumentPrinters in two passes: first every entry flagged
    ''' SaveOutputChangeToXML is updated in wsDeviceSettings, then each entry not yet on file for
    ''' the current user is inserted with its current printer and paper size. Doing the update first
    ''' means a flagged entry with no row is skipped by the update and then written by the insert.
    ''' Stops at the first failure with -1, leaving earlier writes in place since no transaction is
    ''' used.
    ''' </summary>
    Public Function InsertNewPrinterInfoIntoWsDeviceSettings(DataConnection As ConnectionInfo, sDocType As String, ByRef colDocumentPrinters As DataStructures.DocumentPrinters, ByRef sRtnErrMsg As String) As Integer
        Dim iReturn As Integer = 0
        Try
            Dim oDocumentPrinter As DataStructures.DocumentPrinter
            'Document printers allowed to be changed within the program. Update appropriate printer changes into wsDeviceSettings
            For Each oDocumentPrinter In colDocumentPrinters
                If oDocumentPrinter.SaveOutputChangeToXML Then
                    iReturn = UpdateDocTypeDocumentPrinterDefinition(DataConnection, oDocumentPrinter, sRtnErrMsg)
                    If iReturn <> 0 Then
                        sRtnErrMsg = "InsertNewPrinterInfoIntoWsDeviceSettins:" & sRtnErrMsg
                        Return -1
                    End If
                End If
            Next
            'New printers to be added - check if already exists and if not, insert into [wsDeviceSetting]
            Dim bExists As Boolean = False
            ' The existence check covers every entry, not only changed ones, so documents added
            ' with a blank printer by RefreshPrinterListFromDeviceSettings are also recorded.
            For Each oDocumentPrinter In colDocumentPrinters
                bExists = False
                iReturn = Validate(DataConnection, DataConnection.UserName, oDocumentPrinter.DocumentName, oDocumentPrinter.DocumentType, False, bExists, sRtnErrMsg)
                If iReturn <> 0 Then
                    sRtnErrMsg = "InsertNewPrinterInfoIntoWsDeviceSettins:" & sRtnErrMsg
                    Return -1
                End If
                If bExists = False Then
                    iReturn = Insert(DataConnection, DataConnection.UserName, oDocumentPrinter.DocumentName, oDocumentPrinter.PrinterName, oDocumentPrinter.DocumentType, oDocumentPrinter.PaperSize, False, sRtnErrMsg)
                    If iReturn <> 0 Then
                        sRtnErrMsg = "InsertNewPrinterInfoIntoWsDeviceSettins:" & sRtnErrMsg
                        Return -1
                    End If
                End If
            Next
        Catch ex As Exception
            sRtnErrMsg = "InsertNewPrinterInfoIntoWsDeviceSettins:" & ex.Message
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Inserts one wsDeviceSettings row for a user, document and printer. Company is taken from the
    ''' connection's database name, Device is an empty string and ProcessID is NULL. bInTransaction
    ''' is handed to ProcessSQL so the caller can run the insert inside its own transaction.
    ''' </summary>
    Public Function Insert(DataConnection As ConnectionInfo, sFenbeNexUser As String, sDocName As String, sPrinterName As String, sDocType As String, sPaperSize As String, bInTransaction As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim sSQL As String = ""

            sSQL = "INSERT INTO [dbo].[wsDeviceSettings]"
            sSQL += "([Company]"
            sSQL += ",[Device]"
            sSQL += ",[FenbeNexUser]"
            sSQL += ",[Name]"
            sSQL += ",[StringValue]"
            sSQL += ",[ProcessID]"
            sSQL += ",[DocType]"
            sSQL += ",[PaperSize])"

            sSQL += "VALUES"
            sSQL += "(@Company"
            sSQL += ",@Device"
            sSQL += ",@FenbeNexUser"
            sSQL += ",@Name"
            sSQL += ",@StringValue"
            sSQL += ",@ProcessID"
            sSQL += ",@DocType"
            sSQL += ",@PaperSize)"

            Using Cmd As New SqlClient.SqlCommand(sSQL)
                With Cmd.Parameters
                    .Clear()
                    ' Company is the database name of the connection, not a value passed in by the
                    ' caller.
                    .Add("@Company", SqlDbType.Char, 20).Value = DataConnection.Database.ToString
                    .Add("@Device", SqlDbType.Char, 10).Value = ""
                    .Add("@FenbeNexUser", SqlDbType.Char, 30).Value = sFenbeNexUser
                    .Add("@Name", SqlDbType.Char, 50).Value = sDocName
                    .Add("@StringValue", SqlDbType.Char, 150).Value = sPrinterName
                    .Add("@ProcessID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                    .Add("@DocType", SqlDbType.Char, 30).Value = sDocType
                    .Add("@PaperSize", SqlDbType.VarChar, 100).Value = sPaperSize
                End With
                Dim iReturn As Integer = 0
                iReturn = DataConnection.SqlProcessor.ProcessSQL(Cmd, bInTransaction, sRtnErrMsg)
                If iReturn <> 0 Then
                    sRtnErrMsg = "wsDeviceSettings:Insert:" & sRtnErrMsg
                    Return -1
                End If
            End Using
        Catch ex As Exception
            sRtnErrMsg = "wsDeviceSettings:" & ex.Message
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Loads every wsDeviceSettings row for the user and document type into dtRtnPrinterDefs;
    ''' RefreshPrinterListFromDeviceSettings reads the Name, StringValue and PaperSize columns from
    ''' it.
    ''' </summary>
    Private Function Read(DataConnection As ConnectionInfo, sFenbeNexUser As String, ByVal sDocType As String, bInTransaction As Boolean, ByRef dtRtnPrinterDefs As DataTable, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim sSQL As String = ""

            sSQL = "select * from [dbo].[wsDeviceSettings] where FenbeNexUser = @FenbeNexUser and DocType = @DocType "

            Using Cmd As New SqlClient.SqlCommand(sSQL)
                With Cmd.Parameters
                    .Clear()
                    .Add("@FenbeNexUser", SqlDbType.Char, 30).Value = sFenbeNexUser
                    .Add("@DocType", SqlDbType.Char, 30).Value = sDocType
                End With
                Dim iReturn As Integer = 0
                Dim drow As DataRow = Nothing
                Dim bFound As Boolean = False
                ' ReturnValues fills the table; the found flag is not used here, the caller checks
                ' the row count instead.
                iReturn = DataConnection.SqlProcessor.ReturnValues(Cmd, bInTransaction, dtRtnPrinterDefs, bFound, sRtnErrMsg)
                If iReturn <> 0 Then
                    sRtnErrMsg = "wsDeviceSettings:Read:" & sRtnErrMsg
                    Return -1
                End If
            End Using
        Catch ex As Exception
            sRtnErrMsg = "wsDeviceSettings:Read:" & ex.Message
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Sets bRtnOnFile when a wsDeviceSettings row exists for the user, document name and type;
    ''' InsertNewPrinterInfoIntoWsDeviceSettings uses it to avoid inserting a second row for the
    ''' same document.
    ''' </summary>
    Private Function Validate(DataConnection As ConnectionInfo, sFenbeNexUser As String, ByVal sDocName As String, ByVal sDocType As String, bInTransaction As Boolean, ByRef bRtnOnFile As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            bRtnOnFile = False
            Dim sSQL As String = ""

            sSQL = "select * from [dbo].[wsDeviceSettings] where FenbeNexUser = @FenbeNexUser and Name = @Name and DocType = @DocType "

            Using Cmd As New SqlClient.SqlCommand(sSQL)
                With Cmd.Parameters
                    .Clear()
                    .Add("@FenbeNexUser", SqlDbType.Char, 30).Value = sFenbeNexUser
                    .Add("@Name", SqlDbType.Char, 50).Value = sDocName
                    .Add("@DocType", SqlDbType.Char, 30).Value = sDocType
                End With
                Dim iReturn As Integer = 0
                Dim drow As DataRow = Nothing
                ' The found flag from ReturnSingleRow is passed straight through as bRtnOnFile;
                ' the row itself is not used.
                iReturn = DataConnection.SqlProcessor.ReturnSingleRow(Cmd, bInTransaction, drow, bRtnOnFile, sRtnErrMsg)
                If iReturn <> 0 Then
                    sRtnErrMsg = "wsDeviceSettings:Validate:" & sRtnErrMsg
                    Return -1
                End If
            End Using
        Catch ex As Exception
            sRtnErrMsg = "wsDeviceSettings:Validate:" & ex.Message
        End Try
        Return 0
    End Function
    Public Function ReturnPrinterDocTypeAssociationCollection(sPassedInDocType As String,
                                                              ByRef bRtnPrinterFound As Boolean, '                          Returns: Whether or not any printer was found
                                                           ByRef colDocumentPrinters As DataStructures.DocumentPrinters,
                                                           ByRef sRtnErrMsg As String) As Integer
        ' A new collection always replaces the caller's, so entries from an earlier call are
        ' discarded even when nothing matches.
        colDocumentPrinters = New DataStructures.DocumentPrinters
        bRtnPrinterFound = False
        ' The result is always 0, and bRtnPrinterFound tells whether any row matched.
        If c_dtDocumentPrinters.Rows.Count > 0 Then
            Dim drow As DataRow = Nothing
            Dim sDocType As String = ""
            Dim sDocName As String = ""
            Dim sPrinter As String = ""
            Dim sPaperSize As String = ""
            Dim bHasPaperSizeColumn As Boolean = False
            ' PaperSize is looked up once before the loop, so a table without that column gives
            ' every entry an empty paper size.
            bHasPaperSizeColumn = c_dtDocumentPrinters.Columns.Contains("PaperSize")
            For Each drow In c_dtDocumentPrinters.Rows
                ' DocType and DocumentName are upper-cased and trimmed, while the printer keeps
                ' its case, e.g. row ("inv ", "packing", "Laser1") adds (INV, PACKING, Laser1) for
                ' a passed type of " Inv".
                sDocType = drow("DocType").ToString.ToUpper.Trim
                'If doc type specified then check for it
                If sPassedInDocType.Trim.ToUpper = sDocType Then
                    bRtnPrinterFound = True
                    sDocName = drow("DocumentName").ToString.ToUpper.Trim
                    sPrinter = drow("Printer").ToString.Trim
                    If bHasPaperSizeColumn Then
                        sPaperSize = drow("PaperSize").ToString.Trim
                    Else
                        sPaperSize = ""
                    End If
                    colDocumentPrinters.add(sDocType, sDocName, sPrinter, sPaperSize)
                End If
            Next
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the name of the first installed printer whose settings report IsDefaultPrinter, by
    ''' assigning each installed name to one PrinterSettings object in turn. Returns 0 with an empty
    ''' name when none is the default, and -1 with an empty name and a message if an exception
    ''' occurs.
    ''' </summary>
    Public Function GetDefaultPrinter(ByRef sRtnDefaultPrinterName As String, ByRef sRtnErrMsg As String) As Integer
        Dim oPrinterSettings As New System.Drawing.Printing.PrinterSettings
        Dim sPrinter As String = ""
        Dim sPrinterName As String = ""
        Dim bDefaultFound As Boolean = False
        Try

            For Each sPrinterName In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                oPrinterSettings.PrinterName = sPrinterName
                If oPrinterSettings.IsDefaultPrinter Then
                    bDefaultFound = True
                    ' Guards against a Nothing name so the caller always receives a string.
                    sPrinter = If(oPrinterSettings.PrinterName, "")
                    sRtnDefaultPrinterName = sPrinter
                    Return 0
                End If
            Next
            If bDefaultFound = False Then
                sRtnDefaultPrinterName = ""
                Return 0
            End If
        Catch ex As Exception
            sRtnErrMsg = "Error trying to determine the default printer:" & ex.Message
            sRtnDefaultPrinterName = ""
            Return -1
        Finally
            oPrinterSettings = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies the DebugPrinting setting from cDebug into ModGlbVars.c_bDebugMode, the shared flag
    ''' that turns on the diagnostic message boxes in ValidateDocumentPrinter,
    ''' AllowUserPrinterChoice and RefreshPrinterListFromDeviceSettings.
    ''' </summary>
    Private Sub CheckIfDebugTurnedOn()
        Dim oDebug As New Fenbenex.AllPrint.cDebug
        ModGlbVars.c_bDebugMode = oDebug.DebugPrinting.Value
    End Sub
    ''' <summary>
    ''' Shorthand for the full overload with an empty customer and item number.
    ''' </summary>
    Public Function BuildDocumentPrinterCollection(ByVal oDataConnection As ConnectionInfo, sPassedInDocType As String, ByRef colDocumentPrinters As DataStructures.DocumentPrinters, ByRef sRtnErrMsg As String) As Integer
        Return BuildDocumentPrinterCollection(oDataConnection, sPassedInDocType, "", "", colDocumentPrinters, sRtnErrMsg)
    End Function
    ''' <summary>
    ''' Fills colDocumentPrinters for the document type from wsDocuments and wsDeviceSettings, then,
    ''' when any document still needs a printer and this is not a browser app, lets the user pick
    ''' printers and saves the results. The order matters: the refresh must run first so the dialog
    ''' sees which printers are blank, and the save runs last so it writes the user's choices. Any
    ''' step failing returns -1 with the message from that step.
    ''' </summary>
    Public Function BuildDocumentPrinterCollection(ByVal oDataConnection As ConnectionInfo, sPassedInDocType As String, sPassedInCustomerNo As String, sPassedInItemNo As String, ByRef colDocumentPrinters As DataStructures.DocumentPrinters, ByRef sRtnErrMsg As String) As Integer

        Dim iReturn As Integer = 0
        Dim bNeedsToPickPrinter As Boolean = False
        Dim bPrinterFound As Boolean = False

        ' The type is normalised once here so the SQL lookups and the collection entries all use
        ' the same upper-case value.
        sPassedInDocType = sPassedInDocType.Trim.ToUpper
        ' The collection must already exist when called, because when the user has no saved
        ' assignments the refresh appends to it instead of creating a new one.
        iReturn = RefreshPrinterListFromDeviceSettings(oDataConnection, sPassedInDocType, colDocumentPrinters, bNeedsToPickPrinter, bPrinterFound, sRtnErrMsg)
        If iReturn <> 0 Then
            Return -1
        End If

        Dim sDestination As String = ""
        If bNeedsToPickPrinter Then
            If Not IsBrowserApp Then
                'May want to add a check here to make sure that the user is allowed to choose a printer.
                iReturn = AllowUserPrinterChoice(sPassedInDocType, sPassedInCustomerNo, sPassedInItemNo, oDataConnection, colDocumentPrinters, sRtnErrMsg)
                If iReturn <> 0 Then
                    Return -1
                End If
                iReturn = InsertNewPrinterInfoIntoWsDeviceSettings(oDataConnection, sPassedInDocType, colDocumentPrinters, sRtnErrMsg)
                If iReturn <> 0 Then
                    Return -1
                End If
            Else
                'BrowserApp. No need to show the printer choice form
                ' PrinterChoice is not available for BrowserApps
            End If
        End If

        Return 0
    End Function
    ''' <summary>
    ''' Builds the document/printer collection for a type in steps: reads the documents defined in
    ''' wsDocuments, reads the user's saved assignments from wsDeviceSettings, adds any defined
    ''' document that has no assignment with a blank printer, marks .RPT documents as Crystal
    ''' reports, blanks printers that are not installed, and sets bRtnNeedsToPickPrinter. When the
    ''' type has no documents it returns 0 at once with bRtnPrinterFound False and the collection
    ''' untouched.
    ''' </summary>
    Private Function RefreshPrinterListFromDeviceSettings(DataConnection As ConnectionInfo, ByVal sPassedInDocType As String, ByRef colDocumentPrinters As DataStructures.DocumentPrinters, ByRef bRtnNeedsToPickPrinter As Boolean, ByRef bRtnPrinterFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            bRtnNeedsToPickPrinter = False
            Dim iReturn As Integer = 0
            Dim sDocName As String = ""
            Dim oTrxCmn As New TrxCommon
            Dim dtDocumentsDef As New DataTable

            'Confirm printers for this doc type are set up
            Dim sCmdTxt As String = "select AccessType, DocumentName,fullpath from wsdocuments where doctype = @DocType"

            Using CmdPrinters As New SqlClient.SqlCommand(sCmdTxt)
                CmdPrinters.Parameters.Add("@Doctype", SqlDbType.Char).Value = sPassedInDocType
                Dim bFound As Boolean = False
                ' AccessType, DocumentName and FullPath are fetched; DocumentName and FullPath are
                ' used below.
                iReturn = DataConnection.SqlProcessor.ReturnValues(CmdPrinters, False, dtDocumentsDef, bFound, sRtnErrMsg)
                If iReturn <> 0 Then
                    sRtnErrMsg = "RefreshPrinterListFromXml:" & sRtnErrMsg
                    Return -1
                End If
                If bFound = False Then
                    bRtnPrinterFound = False
                    Return 0
                Else
                    bRtnNeedsToPickPrinter = True
                End If
            End Using

            Dim dtPrinters As DataTable = Nothing
            iReturn = Read(DataConnection, DataConnection.UserName, sPassedInDocType, False, dtPrinters, sRtnErrMsg)
            If iReturn <> 0 Then
                sRtnErrMsg = "RefreshPrinterListFromXml:" & sRtnErrMsg
                Return -1
            End If

            Dim drow As DataRow = Nothing
            Dim sDocumentName As String = ""
            Dim oDocumentPrinter As DataStructures.DocumentPrinter
            ' When assignments exist the collection is rebuilt from scratch, so anything the
            ' caller put in it is replaced.
            If dtPrinters.Rows.Count > 0 Then
                Dim sPrinter As String = ""
                Dim sPaperSize As String = ""
                colDocumentPrinters = New DataStructures.DocumentPrinters
                'For each document printer recorded in wsDeviceSettings add it to the collection
                For Each drow In dtPrinters.Rows
                    bRtnPrinterFound = True
                    ' Names are upper-cased and trimmed so the case-insensitive match against
                    ' wsDocuments below lines up.
                    sDocumentName = drow("Name").ToString.ToUpper.Trim
                    sPrinter = drow("StringValue").ToString.Trim
                    sPaperSize = drow("PaperSize").ToString.Trim
                    colDocumentPrinters.add(sPassedInDocType, sDocumentName, sPrinter, sPaperSize)
                Next

                Dim sDocPath As String = ""
                Dim bFound As Boolean = False
                'Check the documents just read from wsDeviceSettings (the printer assignments for the docs) against the list
                'from wsDocuments to see if any documents in wsDocuments are not assigned in wsDeviceSettings
                For Each drow In dtDocumentsDef.Rows
                    sDocumentName = drow("DocumentName").ToString.ToUpper.Trim
                    sDocPath = drow("FullPath").ToString.ToUpper.Trim
                    bFound = False
                    'Check if document found in the Document/Printer collection read in from the wsDeviceSettings table.
                    For Each oDocumentPrinter In colDocumentPrinters
                        If oDocumentPrinter.DocumentName.ToString.Trim.ToUpper = sDocumentName Then
                            bFound = True
                            oDocumentPrinter.ThisDocFoundInXML = True
                            ' A path counts as a Crystal report only when it is longer than three
                            ' characters and ends in RPT, e.g. "C:\REPORTS\INV.RPT" gives True,
                            ' while "RPT" alone or "INV.PDF" give False.
                            If sDocPath.Length > 3 Then
                                If sDocPath.Substring(sDocPath.Length - 3, 3).ToUpper = "RPT" Then
                                    oDocumentPrinter.IsCrystalReport = True
                                Else
                                    oDocumentPrinter.IsCrystalReport = False
                                End If
                            Else
                                oDocumentPrinter.IsCrystalReport = False
                            End If
                        End If
                    Next
                    'Add document that was not found in wsDeviceSettings - we will need to add it later
                    If bFound = False Then
                        ' The entry returned by add is kept so its flags can be set; these new
                        ' entries have empty printer and paper size.
                        oDocumentPrinter = colDocumentPrinters.add(sPassedInDocType.Trim.ToUpper, sDocumentName, "", "")
                        oDocumentPrinter.ThisDocFoundInXML = False
                        If sDocPath.Length > 3 Then
                            If sDocPath.Substring(sDocPath.Length - 3, 3).ToUpper = "RPT" Then
                                oDocumentPrinter.IsCrystalReport = True
                            Else
                                oDocumentPrinter.IsCrystalReport = False
                            End If
                        Else
                            oDocumentPrinter.IsCrystalReport = False
                        End If
                    End If
                Next

            Else
                ' With no assignments on file, every document is appended with a blank printer
                ' to the collection passed in. That collection is not replaced here and must
                ' already exist. IsCrystalReport is set from the path as in the branch above.
                For Each drow In dtDocumentsDef.Rows
                    sDocumentName = drow("DocumentName").ToString.ToUpper.Trim
                    oDocumentPrinter = colDocumentPrinters.add(sPassedInDocType.Trim.ToUpper, sDocumentName, "", "")
                    oDocumentPrinter.IsCrystalReport = drow("FullPath").ToString.ToUpper.Trim.Length > 3 AndAlso drow("FullPath").ToString.ToUpper.Trim.EndsWith("RPT")
                Next

            End If
            Dim sPrinterName As String = ""
            Dim bPrinterFound As Boolean = False

            ' Every non-blank printer other than "PRINT TO SCREEN" must match an installed
            ' printer, trimmed and ignoring case, or it is cleared. Example: a saved "Laser2" that
            ' is not installed becomes blank and so triggers the choice; a saved "PRINT TO CHOICE"
            ' is also cleared unless a printer with that name exists.
            For Each oDocumentPrinter In colDocumentPrinters
                bPrinterFound = False
                'PrinterName can only be set if Printer exists
                If oDocumentPrinter.PrinterName.Trim <> "" Then
                    If oDocumentPrinter.PrinterName.Trim.ToUpper = "PRINT TO SCREEN" Then
                        bPrinterFound = True
                    Else
                        For Each sPrinterName In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                            If oDocumentPrinter.PrinterName.Trim.ToUpper = sPrinterName.Trim.ToUpper Then
                                bPrinterFound = True
                            End If
                        Next
                        If bPrinterFound = False Then
                            oDocumentPrinter.PrinterName = ""
                        End If
                    End If
                End If
            Next

            ' One blank or "PRINT TO CHOICE" entry is enough to require the choice, so the loop
            ' stops at the first one.
            For Each oDocumentPrinter In colDocumentPrinters
                If oDocumentPrinter.PrinterName.Trim = "" Or oDocumentPrinter.PrinterName.Trim.ToUpper = "PRINT TO CHOICE" Then
                    bRtnNeedsToPickPrinter = True
                    Exit For
                End If
            Next

            If ModGlbVars.c_bDebugMode Then
                XtraMessageBox.Show("Printer Selection screen needs to be displayed = " & bRtnNeedsToPickPrinter.ToString, "Print Debug", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            sRtnErrMsg = "RefreshDocPrinterTable:" & ex.Message
            Return -1
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Sets the debug flag before anything else so every later method sees it, then creates both
    ''' in-memory tables with their columns and no rows, and keeps references to them in the two
    ''' fields.
    ''' </summary>
    Public Sub New()
        Call CheckIfDebugTurnedOn()
        Dim dsPrinterXML As DataSet = Nothing
        CreateMissingDataTables(dsPrinterXML)
        c_dtDocumentPrinters = dsPrinterXML.Tables("Printers")
        c_dtDocTypeOutput = dsPrinterXML.Tables("DocTypeOutput")
    End Sub
End Class
