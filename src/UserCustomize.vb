' Saves and restores user customizations of DevExpress controls (layout controls, grid and layout
' views, tree lists, vertical and pivot grids, plus linked views and dock managers) as text
' columns of wsLayout rows keyed by layout name, process GUID and language code. Each SaveChanges
' overload serializes its controls into seven MemoryStreams and passes them to the private
' SaveLayout, which reads, deletes and re-inserts the row inside one transaction. Each
' RestoreChanges overload calls the private RestoreLayout to turn a row back into streams, then
' feeds them to its controls. Every database method first calls CreateQueries, so parameter values
' are assigned only after that call.
Imports System
Imports System.Data
Imports Fenbenex.AllSystem.ModGlbVars
Imports System.Data.SqlClient
Imports System.Xml
Imports DevExpress.XtraLayout
Imports DevExpress.XtraLayout.Customization
Imports DevExpress.XtraGrid
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraEditors
Imports System.Windows.Forms
Imports System.IO
''' <summary>
''' All methods share one cSqlProcessor and one set of SqlCommand fields, so an instance is not
''' meant for concurrent calls; Dispose releases the commands. Results follow one convention: an
''' Integer where 0 is success and -1 failure with the reason in sRtnErrMsg, except that a Function
''' which ends without a Return yields 0, the default Integer value in Visual Basic.
''' </summary>
Public Class UserCustomize
    Implements IDisposable
    ''' <summary>
    ''' These numbers are never written to the database; SaveLayout maps each to a three-letter Type
    ''' code, and members it has no case for, such as Dashboard (9) and TreeList (10), are stored as
    ''' UNK.
    ''' </summary>
    Public Enum LayoutTypes
        Grid = 1
        VertGrid = 2
        Search = 3
        Dialog = 4
        PivotGrid = 5
        Graph = 6
        Panel = 7
        Calendar = 8
        Dashboard = 9
        TreeList = 10
        FormBuilder = 99
        AgilityTrxScreen = 1000
    End Enum
#Region "Class Variables"
    ''' <summary>
    ''' Every command in this class is executed through this processor, and SaveLayout's transaction
    ''' lives in it, so whether a save joins an existing transaction depends on this object's state.
    ''' It starts bound to the company-data database and can be replaced through SqlProcessor.
    ''' </summary>
    Private c_oSqlProcessor As New cSqlProcessor(TrxEnums.DatabaseType.CompanyData)
    ''' <summary>
    ''' The commands are created empty; CreateQueries fills in their CommandText and parameter lists
    ''' on every public call, and no connection is assigned in this class, so running them is left
    ''' entirely to c_oSqlProcessor.
    ''' </summary>
    Private c_cmdReadMisc As New SqlCommand
    Private c_cmdHeaderUpdate As New SqlCommand
    Private c_cmdDeleteAll As New SqlCommand
    Private c_cmdDeleteDetailOnlyAll As New SqlCommand
    Private c_cmdHeaderInsert As New SqlCommand
    Private c_cmdHeaderMiscInsert As New SqlCommand
    Private c_cmdHeaderFullUpdate As New SqlCommand
    Private c_cmdHeaderDelete As New SqlCommand
    Private c_cmdHeaderRead As New SqlCommand
    Private c_cmdRead As New SqlCommand
    Private c_cmdReadWithRoleLogic As New SqlCommand
    Private c_cmdReadByProIdLayoutName As New SqlCommand
    Private c_sLocalConnStr As String = ""
    ''' <summary>
    ''' Read by CreateQueries each time it runs: Macola gives the GUID parameters the
    ''' UniqueIdentifier type, any other system makes them NVarChar(36). A change through SystemType
    ''' therefore takes effect at the next database call, not retroactively.
    ''' </summary>
    Private c_oSystemType As TrxEnums.SystemType = TrxEnums.SystemType.Macola
    ''' <summary>
    ''' A byte count, compared against MemoryStream.Length of the serialized layouts in SaveLayout
    ''' and the debug-flag RestoreChanges overload.
    ''' </summary>
    Private Const c_iLAYOUT_SIZE_LIMIT = 30000000
#End Region
    ''' <summary>
    ''' Friend, so only code in the same assembly can create an instance; the field initializers
    ''' supply a default processor and empty commands.
    ''' </summary>
    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Replacing the processor lets a caller share its connection and transaction state. If that
    ''' processor already has a transaction open, SaveLayout works inside it and still commits or
    ''' rolls it back at the end, so the caller's transaction ends with the save.
    ''' </summary>
    Friend WriteOnly Property SqlProcessor() As cSqlProcessor
        Set(value As cSqlProcessor)
            c_oSqlProcessor = value
        End Set
    End Property
    ''' <summary>
    ''' Decides the SQL types of GUID parameters; see c_oSystemType. Set it before the first
    ''' database call on an instance.
    ''' </summary>
    Public WriteOnly Property SystemType() As TrxEnums.SystemType
        Set(value As TrxEnums.SystemType)
            c_oSystemType = value
        End Set
    End Property
    ''' <summary>
    ''' Reads one wsLayout row by name, process and language and converts its columns into the ByRef
    ''' outputs: Stream5 becomes rows of dtMiscData, and every other non-empty text column becomes a
    ''' MemoryStream positioned at 0 that replaces the caller's stream. Columns that are null or
    ''' empty leave the caller's stream as it was, which is why every caller passes fresh empty
    ''' MemoryStreams and can test Length. It returns -1 when the name is blank, the process ID is
    ''' not a GUID, the query fails or no row matches, and otherwise ends without a Return, giving
    ''' 0.
    ''' </summary>
    Private Function RestoreLayout(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sLangCode As String, ByRef oRtnLayoutStream As MemoryStream, ByRef oRtnLayoutStream2 As MemoryStream, ByRef oRtnLayoutStream3 As MemoryStream, ByRef oRtnLayoutStream4 As MemoryStream, ByRef oRtnAppearenceStream As MemoryStream, ByRef oRtnAppearenceStream2 As MemoryStream, ByRef oRtnDockPanelStream As MemoryStream, ByVal dtMiscData As DataTable, ByRef bRtnRecordFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            ' Cleared first so that any early return leaves the caller with False rather than a
            ' stale value from an earlier call.
            bRtnRecordFound = False
            ' Must run before the parameter values below are assigned, because CreateQueries
            ' clears and re-adds every parameter and would discard values set earlier.
            CreateQueries()
            If sLayoutName.Trim = "" Then
                sRtnErrMsg = "UserCustomize:RestoreChanges:Must enter LayoutName"
                Return -1
            End If
            With c_cmdHeaderRead.Parameters
                ' Upper-cased and trimmed because SaveLayout stores names that way; for example a
                ' request for " main" looks up "MAIN".
                .Item("@Name").Value = sLayoutName.ToUpper.Trim
                .Item("@LanguageCode").Value = sLangCode.ToUpper.Trim
                ' A blank process ID sends NULL, and since ProcessID = NULL is never true in SQL,
                ' only rows whose ProcessID is null can match. With a GUID, either that process's
                ' row or a process-neutral row of the same name can match.
                If sProcessID.Trim = "" Then
                    .Item("@ProcessID").Value = System.DBNull.Value
                Else
                    ' A string that is not a valid GUID makes the Guid constructor throw a
                    ' FormatException, which the outer Catch turns into -1 with
                    ' "UserCustomize:RestoreLayout:" before the message.
                    Dim guID As New Guid(sProcessID)
                    .Item("@ProcessID").Value = guID
                End If
            End With
            Dim iReturnCode As Integer = 0
            Dim dr As datarow = Nothing
            ' Reads outside a transaction, so the second argument is False here, while the reads
            ' and writes inside SaveLayout's transaction pass True. On a non-zero code the
            ' processor's message is kept and prefixed with the command name.
            iReturnCode = c_oSqlProcessor.ReturnSingleRow(c_cmdHeaderRead, False, dr, bRtnRecordFound, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "RestoreLayout:cmdHeaderRead:" & sRtnErrMsg
                Return -1
            End If

            If bRtnRecordFound Then
                ' DBNull.ToString yields an empty string, so a row without misc data skips the XML
                ' read. Stream5 holds a DataTable written with its schema by SaveMiscData.
                Dim sData As String = dr.Item("Stream5").ToString
                Dim oStream As StringReader = New StringReader(sData)
                If sData.Trim <> "" Then 'Misc Data (currently Statusbar settings)
                    Dim oReader As XmlTextReader = New XmlTextReader(oStream)
                    ' Without a resolver the reader does not fetch external resources such as DTDs
                    ' referenced by the stored XML.
                    oReader.XmlResolver = Nothing
                    oReader.Read()
                    ' The schema carried in the XML lets ReadXml create the columns, so the table
                    ' may arrive empty. dtMiscData must be a DataTable whenever the row holds
                    ' Stream5 text; with Nothing this call throws and RestoreLayout returns -1.
                    dtMiscData.ReadXml(oReader)
                End If

                ' oData is an Object from the row, so the String test also filters out DBNull, and
                ' Length is resolved at run time. Stream feeds the main control in every
                ' RestoreChanges overload.
                Dim oData = dr.Item("Stream")
                If TypeOf (oData) Is String Then
                    If oData Is Nothing OrElse oData.Length = 0 Then
                    Else
                        Dim oStream1 As New MemoryStream
                        ' StreamWriter keeps text in its own buffer; the writer is never flushed
                        ' or closed here, so without AutoFlush the MemoryStream could hold none or
                        ' only part of the text when the control reads it. The text is encoded as
                        ' UTF-8, StreamWriter's default.
                        Dim oWriter As New StreamWriter(oStream1)
                        oWriter.AutoFlush = True  'This is VERY important to set!!!
                        oWriter.Write((oData))
                        ' Writing leaves the position at the end; rewinding lets
                        ' RestoreLayoutFromStream read the layout from its first byte.
                        oStream1.Seek(0, SeekOrigin.Begin)
                        ' Because the parameter is ByRef, this replaces the stream the caller
                        ' passed in, which stays empty only when the column had no text.
                        oRtnLayoutStream = oStream1
                    End If
                End If

                ' Stream2 holds the linked view's layout. The extra True assignments in these
                ' blocks change nothing, since the flag is already True when a row is found.
                oData = dr.Item("Stream2")
                If TypeOf (oData) Is String Then
                    If oData Is Nothing OrElse oData.Length = 0 Then
                    Else
                        bRtnRecordFound = True
                        Dim oStream1 As New MemoryStream
                        Dim oWriter As New StreamWriter(oStream1)
                        oWriter.AutoFlush = True  'This is VERY important to set!!!
                        oWriter.Write(oData)
                        oStream1.Position = 0
                        oRtnLayoutStream2 = oStream1
                    End If
                End If

                ' Stream3 holds the embedded parent grid's layout written by the SaveChanges
                ' overloads that take one; RestoreChangesNewVersion is the overload shown here
                ' that reads it back.
                oData = dr.Item("Stream3")
                If TypeOf (oData) Is String Then
                    If oData Is Nothing OrElse oData.Length = 0 Then
                    Else
                        bRtnRecordFound = True
                        Dim oStream1 As New MemoryStream
                        Dim oWriter As New StreamWriter(oStream1)
                        oWriter.AutoFlush = True  'This is VERY important to set!!!
                        oWriter.Write(oData)
                        oStream1.Position = 0
                        oRtnLayoutStream3 = oStream1
                    End If
                End If

                ' Every SaveChanges overload here passes an empty stream for Stream4, so this
                ' column comes back as an empty string from rows they wrote.
                oData = dr.Item("Stream4")
                If TypeOf (oData) Is String Then
                    If oData Is Nothing OrElse oData.Length = 0 Then
                    Else
                        bRtnRecordFound = True
                        Dim oStream1 As New MemoryStream
                        Dim oWriter As New StreamWriter(oStream1)
                        oWriter.AutoFlush = True  'This is VERY important to set!!!
                        oWriter.Write(oData)
                        oStream1.Position = 0
                        oRtnLayoutStream4 = oStream1
                    End If
                End If

                ' AprStream is the main control's appearance, saved by the LayoutControl and
                ' LayoutView overloads and written back to the caller the same way as the layout
                ' streams.
                oData = dr.Item("AprStream")
                If TypeOf (oData) Is String Then
                    If oData Is Nothing OrElse oData.Length = 0 Then
                    Else
                        bRtnRecordFound = True
                        Dim oStream1 As New MemoryStream
                        Dim oWriter As New StreamWriter(oStream1)
                        oWriter.AutoFlush = True
                        oWriter.Write(oData)
                        oStream1.Position = 0
                        oRtnAppearenceStream = oStream1
                    End If
                End If

                ' AprStream2 is the linked view's appearance, saved only by the SaveChanges
                ' overloads that call Appearance.SaveLayoutToStream on the linked control.
                oData = dr.Item("AprStream2")
                If TypeOf (oData) Is String Then
                    If oData Is Nothing OrElse oData.Length = 0 Then
                    Else
                        bRtnRecordFound = True
                        Dim oStream1 As New MemoryStream
                        Dim oWriter As New StreamWriter(oStream1)
                        oWriter.AutoFlush = True
                        oWriter.Write(oData)
                        oStream1.Position = 0
                        oRtnAppearenceStream2 = oStream1
                    End If
                End If

                ' The dock manager's layout is not applied here; RestoreChanges overloads hand
                ' this stream back to their caller.
                oData = dr.Item("DockPanelStream")
                If TypeOf (oData) Is String Then
                    If oData Is Nothing OrElse oData.Length = 0 Then
                    Else
                        bRtnRecordFound = True
                        Dim oStream1 As New MemoryStream
                        Dim oWriter As New StreamWriter(oStream1)
                        oWriter.AutoFlush = True
                        oWriter.Write(oData)
                        oStream1.Position = 0
                        oRtnDockPanelStream = oStream1
                    End If
                End If

            Else
                ' No matching row is reported as an error; in debug mode the message is also shown
                ' in a message box before returning -1.
                sRtnErrMsg = "UserCustomize:RestoreLayout:Requested Layout Name/ProcessID not found.  Process ID =" & sProcessID & " / Layout Name=" & sLayoutName.ToUpper.Trim
                If ModGlbVars.c_bDebugMode Then MsgBox(sRtnErrMsg)
                Return -1
            End If

        Catch ex As Exception
            ' Any exception, including a bad GUID or XML that ReadXml rejects, ends up here; any
            ' streams already assigned to the ByRef outputs stay assigned.
            sRtnErrMsg = "UserCustomize:RestoreLayout:" & ex.Message
            If ModGlbVars.c_bDebugMode Then MsgBox(sRtnErrMsg)
            Return -1
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Restores a LayoutControl from Stream and AprStream and a linked view from Stream2 and
    ''' AprStream2, and passes the dock stream out unapplied. Only a failure of the main layout
    ''' aborts with -1; the linked control is late-bound through Object, so a Nothing or unsuitable
    ''' control just makes its empty Catch blocks swallow the error. When RestoreLayout fails or
    ''' finds nothing, the block is skipped and 0 is returned, with only sRtnErrMsg telling the
    ''' caller why.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oDataLayout As LayoutControl, ByVal oLinkedViewControl As Object, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByRef dtMiscSettings As DataTable, ByRef sRtnErrMsg As String) As Integer
        Try
            ' Fresh empty streams, so any column that RestoreLayout leaves unassigned reads as
            ' Length 0 below.
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            Dim bRecordFound As Boolean = False
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRecordFound) Then
                Try
                    ' A row whose main layout column is null or empty returns -100, a code
                    ' distinct from -1, and no control is touched.
                    If oLayoutStream.Length = 0 Then
                        bRecordFound = False
                        Return -100
                    End If
                    oDataLayout.RestoreLayoutFromStream(oLayoutStream)
                Catch ex As Exception
                    ' Re-thrown so the outer Catch returns -1; the message becomes
                    ' "UserCustomize:RestoreChanges:Wrong data format:" followed by the control's
                    ' own error text.
                    Throw New Exception("Wrong data format:" & ex.Message, ex)
                End Try

                Try
                    ' An empty appearance stream or one the control rejects is ignored, leaving
                    ' the control's current appearance.
                    oDataLayout.Appearance.RestoreLayoutFromStream(oAppearenceStream)
                Catch ex1 As Exception
                End Try
                Try
                    ' Late-bound call on an Object, which needs Option Strict Off; a linked
                    ' control that is Nothing, or has no RestoreLayoutFromStream, throws here and
                    ' is ignored.
                    oLinkedViewControl.RestoreLayoutFromStream(oLayoutStream2)
                Catch ex As Exception
                End Try
                Try
                    oLinkedViewControl.Appearance.RestoreLayoutFromStream(oAppearenceStream2)
                    ' For a GridView the stored appearance is applied and then these seven
                    ' appearances are reset to their defaults, so saved header, row and focus
                    ' styling does not survive a restore. BeginUpdate and EndUpdate group the
                    ' resets into a single repaint.
                    If TypeOf oLinkedViewControl Is DevExpress.XtraGrid.Views.Grid.GridView Then
                        oLinkedViewControl.Appearance.BeginUpdate()
                        oLinkedViewControl.Appearance.HeaderPanel.Options.Reset()
                        oLinkedViewControl.Appearance.OddRow.Reset()
                        oLinkedViewControl.Appearance.EvenRow.Reset()
                        oLinkedViewControl.Appearance.FocusedCell.Reset()
                        oLinkedViewControl.Appearance.FocusedRow.Reset()
                        oLinkedViewControl.Appearance.Empty.Reset()
                        oLinkedViewControl.Appearance.Row.Reset()
                        oLinkedViewControl.Appearance.EndUpdate()
                    End If
                Catch ex1 As Exception
                End Try
                Try
                    ' The dock stream is passed out still serialized, positioned at 0 when
                    ' RestoreLayout filled it and empty otherwise; applying it to a dock manager
                    ' is the caller's job.
                    oDockPanelLayoutStream = oDockPanelStream

                Catch ex1 As Exception
                End Try

            End If

        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same flow as the LayoutControl overload for a grid LayoutView, without the empty-stream
    ''' check or the GridView appearance reset; any failure to restore the main view returns -1,
    ''' while linked-view and appearance failures are ignored.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oLayoutView As DevExpress.XtraGrid.Views.Layout.LayoutView, ByVal oLinkedViewControl As Object, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByRef dtMiscSettings As DataTable, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            Dim bRecordFound As Boolean = False
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRecordFound) Then
                Try
                    ' An empty Stream column reaches this call as a zero-length stream; whatever
                    ' the control throws for it is reported as "Wrong data format".
                    oLayoutView.RestoreLayoutFromStream(oLayoutStream)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try

                Try
                    oLayoutView.Appearance.RestoreLayoutFromStream(oAppearenceStream)
                Catch ex1 As Exception
                End Try
                Try
                    oLinkedViewControl.RestoreLayoutFromStream(oLayoutStream2)
                Catch ex1 As Exception
                End Try
                Try
                    oLinkedViewControl.Appearance.RestoreLayoutFromStream(oAppearenceStream2)
                Catch ex1 As Exception
                End Try
                Try
                    oDockPanelLayoutStream = oDockPanelStream

                Catch ex1 As Exception
                End Try

            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' TreeList overload: restores the tree from Stream and a linked control from Stream2. It takes
    ''' no misc-settings table, so the local DataTable below only receives Stream5 rows and is
    ''' dropped when the method ends.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oTreeList As DevExpress.XtraTreeList.TreeList, ByVal oLinkedViewControl As Object, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByRef sRtnErrMsg As String) As Integer

        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            Dim bRecordFound As Boolean = False
            Dim dtMiscSettings As New DataTable
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRecordFound) Then
                Try
                    oTreeList.RestoreLayoutFromStream(oLayoutStream)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try

                Try
                    oLinkedViewControl.RestoreLayoutFromStream(oLayoutStream2)
                Catch ex1 As Exception
                End Try
                Try
                    oDockPanelLayoutStream = oDockPanelStream
                Catch ex1 As Exception
                End Try

            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Vertical grid overload: the VGridControl gets Stream, the linked control Stream2, and the
    ''' dock stream is passed out; misc settings go into the caller's table.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oVertGrid As DevExpress.XtraVerticalGrid.VGridControl, ByVal oLinkedViewControl As Object, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByRef dtMiscSettings As DataTable, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            Dim bRecordFound As Boolean = False
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRecordFound) Then
                Try
                    oVertGrid.RestoreLayoutFromStream(oLayoutStream)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try

                Try
                    oLinkedViewControl.RestoreLayoutFromStream(oLayoutStream2)
                Catch ex1 As Exception
                End Try
                Try
                    oDockPanelLayoutStream = oDockPanelStream
                Catch ex1 As Exception
                End Try

            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Restores only a form-builder grid from Stream and then rewrites its column captions and
    ''' filter conditions; no misc table, linked view or dock stream is involved.
    ''' </summary>
    Public Function RestoreChangesFormBuilder(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oGridView As DevExpress.XtraGrid.Views.Grid.GridView, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            Dim bRecordFound As Boolean = False
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, Nothing, bRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRecordFound) Then
                Try
                    oGridView.RestoreLayoutFromStream(oLayoutStream)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try


                Try
                Catch ex As Exception

                End Try
                ' The loop runs after the restore, so its captions and filter setting replace
                ' whatever the stored layout held. Example: FieldName "CustNo" with Caption
                ' "Customer" gives CustomizationCaption "CustNo (Customer)", while Caption "custno
                ' " matches after trim and upper-casing and gives just "CustNo".
                Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                ' rev 44863
                'set the default customization caption, allways the FieldName
                For Each oColumn In oGridView.Columns
                    oColumn.CustomizationCaption = oColumn.FieldName

                    ' rev 44863 for A4WA0328 changed for field : Sign
                    ' if the Caption is different of the Fieldname, then show it too
                    If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"

                    '#45103
                    oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains

                Next
            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function

    '#43900 Remote control not utilized in popup pages pop pages do not reopen due to grid layout changes
    ' New restore grid changes sub to include remote controls using grid as detail of main dialogs so that remote control is also restored.
    Public Function RestoreChangesNewVersion(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oLayoutView As DevExpress.XtraGrid.Views.Layout.LayoutView, ByVal oGridView As DevExpress.XtraGrid.Views.Grid.GridView, ByVal oGridViewDetailLink As DevExpress.XtraGrid.Views.Grid.GridView, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByRef dtMiscSettings As DataTable, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            Dim bRecordFound As Boolean = False
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRecordFound) Then
                Try
                    oLayoutView.RestoreLayoutFromStream(oLayoutStream)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try

                Try
                    oLayoutView.Appearance.RestoreLayoutFromStream(oAppearenceStream)
                Catch ex1 As Exception
                End Try
                Try
                    ' Stream2 is where the save overloads put the linked control's layout, so this
                    ' grid takes the place of the linked view restored by the other overloads.
                    oGridView.RestoreLayoutFromStream(oLayoutStream2)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try

                Try
                    ' Stream3 is written by the SaveChanges overloads that take
                    ' oGridViewParentEmbedded.
                    oGridViewDetailLink.RestoreLayoutFromStream(oLayoutStream3)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try

                Try
                    oDockPanelLayoutStream = oDockPanelStream

                Catch ex As Exception


                End Try

            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Restores a single GridView from Stream and sets its column captions and filters.
    ''' dtMiscSettings is ByVal, but as a reference type RestoreLayout still fills the caller's
    ''' DataTable with the Stream5 rows.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oGridView As DevExpress.XtraGrid.Views.Grid.GridView, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByVal dtMiscSettings As DataTable, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            Dim bRecordFound As Boolean = False
            ' When the row is missing or the read fails, the If below is skipped and the function
            ' returns 0 with the reason left in sRtnErrMsg.
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRecordFound) Then
                Try
                    oGridView.RestoreLayoutFromStream(oLayoutStream)
                Catch ex As Exception
                    Throw New Exception("Wrong data format", ex)
                End Try

                Try
                Catch
                End Try
                Try
                    ' Passed out whether or not the column had data, so the caller may receive an
                    ' empty stream.
                    oDockPanelLayoutStream = oDockPanelStream

                Catch ex1 As Exception
                End Try
                '#45103 - Modified for Agility to include Autofilter option 3 - 6/2/2017
                Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                ' rev 44863
                'set the default customization caption, allways the FieldName
                For Each oColumn In oGridView.Columns
                    ' Same caption rule as in RestoreChangesFormBuilder; the filter condition is
                    ' forced to Contains for every column regardless of the restored layout.
                    oColumn.CustomizationCaption = oColumn.FieldName
                    ' rev 44863 for A4WA0328 changed for field : Sign
                    ' if the Caption is different of the Fieldname, then show it too
                    If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"

                    '#45103
                    oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains

                Next
            End If

        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Pivot grid overload. bRtnRecordFound is passed straight through from RestoreLayout so the
    ''' caller learns whether a row matched. With bLinkedOnly True the pivot grid and the dock
    ''' stream are left alone; in this overload that leaves nothing to restore.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oPivotGrid As DevExpress.XtraPivotGrid.PivotGridControl, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByRef bRtnRecordFound As Boolean, ByRef dtMiscSettings As DataTable, ByVal bLinkedOnly As Boolean, ByRef sRtnErrMsg As String) As Integer

        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRtnRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRtnRecordFound) Then
                If bLinkedOnly = False Then
                    Try
                        ' FullLayout asks the pivot grid to restore every layout option group
                        ' stored in the stream, matching the FullLayout used by the pivot
                        ' SaveChanges overload.
                        oPivotGrid.RestoreLayoutFromStream(oLayoutStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                    Catch ex As Exception
                        Throw New Exception("Wrong data format", ex)
                    End Try
                    Try
                        ' Keeps the restored stream object on the control's Tag, where other code
                        ' can reach it after the restore.
                        If oLayoutStream IsNot Nothing Then oPivotGrid.Tag = oLayoutStream
                    Catch ex1 As Exception

                    End Try
                End If
                Try
                    If oLayoutStream2.Length <> 0 Then
                    End If
                Catch ex As Exception
                End Try
                Try
                Catch ex As Exception
                End Try
                If bLinkedOnly = False Then
                    Try
                        ' Handed out only when the column had data, so the caller's object keeps
                        ' its previous value otherwise; the rewind guarantees a read from the
                        ' start.
                        If oDockPanelStream.Length <> 0 Then
                            oDockPanelStream.Position = 0
                            oDockPanelLayoutStream = oDockPanelStream
                        End If
                    Catch ex1 As Exception
                    End Try
                End If
            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' LayoutView overload with a linked grid-like control. The main view is restored and tagged
    ''' only when bLinkedOnly is False; the linked control is restored from Stream2 when it has
    ''' data, and its columns and the main view's columns get the caption and Contains filter rules.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oGridLayout As DevExpress.XtraGrid.Views.Layout.LayoutView, ByVal oLinkedViewControl As Object, ByRef oDockPanelLayoutStream As Object, ByVal sLangCode As String, ByRef bRtnRecordFound As Boolean, ByRef dtMiscSettings As DataTable, ByVal bLinkedOnly As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRtnRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRtnRecordFound) Then
                If bLinkedOnly = False Then
                    Try
                        ' Any exception from the view is reported as "Wrong data format" and
                        ' aborts the rest of the restore with -1.
                        oGridLayout.RestoreLayoutFromStream(oLayoutStream)
                    Catch ex As Exception
                        Throw New Exception("Wrong data format", ex)
                    End Try
                    Try
                        If oLayoutStream IsNot Nothing Then oGridLayout.Tag = oLayoutStream
                    Catch ex1 As Exception

                    End Try
                End If
                Try
                    ' Skipping an empty Stream2 keeps the linked control's current layout instead
                    ' of failing on an empty stream.
                    If oLayoutStream2.Length <> 0 Then
                        oLinkedViewControl.RestoreLayoutFromStream(oLayoutStream2)
                        Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                        ' rev 44863
                        'set the default customization caption, allways the FieldName
                        For Each oColumn In oLinkedViewControl.Columns
                            oColumn.CustomizationCaption = oColumn.FieldName
                            ' rev 44863 for A4WA0328 changed for field : Sign
                            ' if the Caption is different of the Fieldname, then show it too
                            If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"

                            '#45103
                            oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains

                        Next

                    End If
                Catch ex As Exception
                End Try

                '#45103 - 6/2/2017
                Try
                    Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                    ' This pass runs whether or not Stream2 had data, so the caption and filter
                    ' rules reach the linked control even without a stored layout; a Nothing
                    ' linked control throws on Columns and the error is ignored.
                    For Each oColumn In oLinkedViewControl.Columns
                        oColumn.CustomizationCaption = oColumn.FieldName
                        If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"
                        oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains
                    Next
                Catch ex As Exception

                End Try

                If bLinkedOnly = False Then
                    Try
                        If oDockPanelStream.Length <> 0 Then
                            oDockPanelStream.Position = 0
                            oDockPanelLayoutStream = oDockPanelStream
                        End If
                    Catch ex1 As Exception
                    End Try
                    '#45103 - 6/2/2017

                    Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                    ' rev 44863
                    'set the default customization caption, allways the FieldName
                    For Each oColumn In oGridLayout.Columns
                        oColumn.CustomizationCaption = oColumn.FieldName
                        ' rev 44863 for A4WA0328 changed for field : Sign
                        ' if the Caption is different of the Fieldname, then show it too
                        If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"

                        '#45103
                        oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains

                    Next
                End If
            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' GridView overload with a linked control, the one used with the layout-size debug flags. It
    ''' restores the main grid from Stream (unless bLinkedOnly), resets its row and focus
    ''' appearances, tags it with the stream, restores the linked control from Stream2, applies the
    ''' caption and filter rules to both, and hands out a non-empty dock stream.
    ''' </summary>
    Public Function RestoreChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal oGridView As DevExpress.XtraGrid.Views.Grid.GridView, ByVal oLinkedViewControl As Object, ByVal sLangCode As String, ByRef oDockPanelLayoutStream As Object, ByRef bRtnRecordFound As Boolean, ByRef dtMiscSettings As DataTable, ByVal bLinkedOnly As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            ' The flags are read on every call, so a change to them applies to the next restore
            ' without restarting.
            Dim oDebugFlags As New DebugFlags
            Dim bBypassLayoutCorrupt As Boolean = oDebugFlags.DebugLayoutSizeBypass.Value
            Dim bLogLayoutSize As Boolean = oDebugFlags.LayoutSizeMonitor.Value

            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearenceStream As New MemoryStream
            Dim oAppearenceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            Dim iReturnCode As Integer = 0
            iReturnCode = RestoreLayout(sLayoutName, sProcessID, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearenceStream, oAppearenceStream2, oDockPanelStream, dtMiscSettings, bRtnRecordFound, sRtnErrMsg)
            If (iReturnCode = 0 And bRtnRecordFound) Then
                If bLinkedOnly = False Then
                    Try
                        ' When size monitoring is on, one line per restore is appended to
                        ' LayoutSize.txt, for example "ProID:<guid> - Layout:MAIN Size:52340".
                        If bLogLayoutSize Then
                            Dim oLogFile As New LogFile
                            oLogFile.WriteToLogFile("LayoutSize.txt", "ProID:" & sProcessID & " - Layout:" & sLayoutName.Trim & " Size:" & oLayoutStream.Length.ToString)
                        End If


                        If ((oLayoutStream.Length > c_iLAYOUT_SIZE_LIMIT) And bBypassLayoutCorrupt = False) And 0 Then
                            XtraMessageBox.Show("The layout appears to be corrupt, it will not be assigned 1", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            oGridView.RestoreLayoutFromStream(oLayoutStream)

                            ' After the stored layout is applied, these seven appearances are
                            ' reset to their defaults so saved colors for headers, rows and focus
                            ' never come back.
                            oGridView.Appearance.BeginUpdate()
                            oGridView.Appearance.HeaderPanel.Options.Reset()
                            oGridView.Appearance.OddRow.Reset()
                            oGridView.Appearance.EvenRow.Reset()
                            oGridView.Appearance.FocusedCell.Reset()
                            oGridView.Appearance.FocusedRow.Reset()
                            oGridView.Appearance.Empty.Reset()
                            oGridView.Appearance.Row.Reset()
                            oGridView.Appearance.EndUpdate()
                        End If
                    Catch ex As Exception
                        ' Any exception while restoring or resetting becomes "Corrupted Layout",
                        ' so the caller sees "UserCustomize:RestoreChanges:Corrupted Layout" and
                        ' -1, and nothing after this point runs.
                        Throw New Exception("Corrupted Layout", ex)
                    End Try
                    Try
                        '#45883
                        If oLayoutStream IsNot Nothing Then oGridView.Tag = oLayoutStream
                    Catch ex1 As Exception

                    End Try


                End If
                Try
                    If bLogLayoutSize Then
                        Dim oLogFile As New LogFile
                        oLogFile.WriteToLogFile("LayoutSize.txt", "ProID:" & sProcessID & " - Layout:" & sLayoutName.Trim & " Size:" & oLayoutStream.Length.ToString)
                    End If
                    If ((oLayoutStream2.Length > c_iLAYOUT_SIZE_LIMIT) And bBypassLayoutCorrupt = False) And 0 Then
                        XtraMessageBox.Show("The layout appears to be corrupt, it will not be assigned 2", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        ' Same guard as in the LayoutView overload: an empty Stream2 leaves the
                        ' linked control's layout untouched, and any late-binding failure on it is
                        ' swallowed.
                        If oLayoutStream2.Length <> 0 Then
                            oLinkedViewControl.RestoreLayoutFromStream(oLayoutStream2)
                            Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                            ' rev 44863
                            'set the default customization caption, allways the FieldName
                            For Each oColumn In oLinkedViewControl.Columns
                                oColumn.CustomizationCaption = oColumn.FieldName
                                ' rev 44863 for A4WA0328 changed for field : Sign
                                ' if the Caption is different of the Fieldname, then show it too
                                If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"

                                '#45103
                                oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains

                            Next

                        End If
                    End If
                Catch ex As Exception
                End Try

                '#45103 - 6/2/2017
                Try
                    'There seems to be a problem reading the MRU column cusomtization inm LOV##Order on WSCO where MRU is opt 3 and we end up with option 0 (dialog closed with F10 with previous handling)
                    'hardcode all of these to option 3.  'This might need to become more granular in the future
                    Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                    For Each oColumn In oLinkedViewControl.Columns
                        oColumn.CustomizationCaption = oColumn.FieldName
                        If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"
                        oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains
                    Next
                Catch ex As Exception

                End Try

                If bLinkedOnly = False Then
                    Try
                        If oDockPanelStream.Length <> 0 Then
                            oDockPanelStream.Position = 0
                            oDockPanelLayoutStream = oDockPanelStream
                        End If
                    Catch ex1 As Exception
                    End Try
                    '#45103 - 6/2/2017

                    Dim oColumn As DevExpress.XtraGrid.Columns.GridColumn
                    ' rev 44863
                    'set the default customization caption, allways the FieldName
                    For Each oColumn In oGridView.Columns
                        ' The main grid's columns get the same caption and Contains filter rules
                        ' as the linked control's.
                        oColumn.CustomizationCaption = oColumn.FieldName
                        ' rev 44863 for A4WA0328 changed for field : Sign
                        ' if the Caption is different of the Fieldname, then show it too
                        If oColumn.Caption.Trim.ToUpper <> oColumn.FieldName.Trim.ToUpper Then oColumn.CustomizationCaption += " (" & oColumn.Caption & ")"

                        '#45103
                        oColumn.OptionsFilter.AutoFilterCondition = DevExpress.XtraGrid.Columns.AutoFilterCondition.Contains

                    Next
                End If
            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreChanges:" & ex.Message
            Return -1
        End Try
    End Function
#Region "DataBase Access"
    Public WriteOnly Property ConnectionString() As String
        Set(value As String)
            c_sLocalConnStr = value
        End Set
    End Property
    ''' <summary>
    ''' Does not delete rows: it sets Stream2 to null on every row of the process, for every name
    ''' and language. Afterwards RestoreChanges sees an empty Stream2 and skips the linked-view
    ''' restore, while the main layouts stay intact.
    ''' </summary>
    Public Function DeleteDetailOnlyAllLayouts(ByVal sParentProcessID As String, ByRef sRtnErrMsg As String) As Integer
        Try
            CreateQueries()
            With c_cmdDeleteDetailOnlyAll.Parameters
                ' No blank check here: an empty or malformed process ID throws in the Guid
                ' constructor and the method returns -1.
                Dim guID As New Guid(sParentProcessID)
                .Item("@ProcessID").Value = guID
            End With
            Dim iReturnCode As Integer = 0
            Dim iRowsAffected As Integer = 0
            ' The row count is collected but not checked, so a process with no rows still returns
            ' 0.
            iReturnCode = c_oSqlProcessor.ProcessSQL(c_cmdDeleteDetailOnlyAll, False, iRowsAffected, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "DeleteDetailOnlyAllLayouts:cmdDeleteDetailOnlyAll:" & sRtnErrMsg
                Return -1
            End If
        Catch ex As Exception
            sRtnErrMsg = "DeleteDetailOnlyAllLayouts:cmdDeleteDetailOnlyAll:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Deletes every row whose ProcessID equals the given GUID, across all names and languages;
    ''' rows with a null ProcessID never match and survive.
    ''' </summary>
    Public Function DeleteAllLayouts(ByVal sProcessID As String, ByRef sRtnErrMsg As String) As Integer
        Try
            CreateQueries()
            With c_cmdDeleteAll.Parameters
                Dim guID As New Guid(sProcessID)
                .Item("@ProcessID").Value = guID
            End With
            Dim iReturnCode As Integer = 0
            Dim iRowsAffected As Integer = 0
            iReturnCode = c_oSqlProcessor.ProcessSQL(c_cmdDeleteAll, False, iRowsAffected, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "DeleteAllLayouts:cmdDeleteAll:" & sRtnErrMsg
                Return -1
            End If
        Catch ex As Exception
            sRtnErrMsg = "DeleteAllLayouts:cmdDeleteAll:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Deletes one layout by name for a process, in every language because of the NULL language
    ''' parameter.
    ''' </summary>
    Public Function DeleteLayout(ByVal sLayoutName As String, ByVal sProcessID As String, ByRef sRtnErrMsg As String) As Integer
        Try
            CreateQueries()
            If sLayoutName.Trim = "" Then
                sRtnErrMsg = "UserCustomize:DeleteCustomization:Must enter sLayoutName "
                Return -1
            End If
            With c_cmdHeaderDelete.Parameters
                .Item("@Name").Value = sLayoutName.ToUpper.Trim
                ' Blank process ID: only process-neutral rows named like this are deleted. With a
                ' GUID, both that process's row and any process-neutral row of the same name go,
                ' because the delete also matches ProcessID is null.
                If sProcessID.Trim = "" Then
                    .Item("@ProcessID").Value = System.DBNull.Value
                Else
                    Dim guID As New Guid(sProcessID)
                    .Item("@ProcessID").Value = guID
                End If

                ' No language is given: NULL matches every language, so the layout is deleted in
                ' each one.
                .Item("@LanguageCode").Value = System.DBNull.Value

            End With
            Dim iReturnCode As Integer = 0
            Dim iRowsAffected As Integer = 0
            iReturnCode = c_oSqlProcessor.ProcessSQL(c_cmdHeaderDelete, False, iRowsAffected, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "DeleteLayout:cmdHeaderDelete:" & sRtnErrMsg
                Return -1
            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:DeleteCustomization:" & ex.Message
            Return -1
        End Try
    End Function

#End Region


#Region "Save Routines"

    ''' <summary>
    ''' Replaces the stored layout for name, process and language with the contents of the seven
    ''' streams. Inside one transaction it reads the current row for its security level and Stream5,
    ''' deletes every matching row, and inserts a single new row that keeps the old LayoutID when
    ''' GetLayoutID found one. Any failure after the transaction starts rolls it back and returns
    ''' -1; each stage sets iStep so the catch message shows where the exception happened.
    ''' </summary>
    Private Function SaveLayout(ByVal sLayoutName As String, ByVal sViewGuid As String, ByVal eLayoutType As LayoutTypes, ByVal sLangCode As String, ByRef oRtnLayoutStream As MemoryStream, ByRef oRtnLayoutStream2 As MemoryStream, ByRef oRtnLayoutStream3 As MemoryStream, ByRef oRtnLayoutStream4 As MemoryStream, ByRef oRtnAppearanceStream As MemoryStream, ByRef oRtnAppearanceStream2 As MemoryStream, ByVal oRtnDockPanelStream As MemoryStream, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal sPrivateOwner As String, ByVal iSecurityLevel As Short, ByRef sRtnErrMsg As String) As Integer
        Dim iReturnCode As Integer = 0
        Dim oDebugFlags As New DebugFlags
        Dim bBypassLayoutCorrupt As Boolean = oDebugFlags.DebugLayoutSizeBypass.Value

        ' A Double so sub-steps such as 12.1 and 12.2 can be recorded; the Catch appends it to the
        ' error, for example "Error Point:15" when the delete throws.
        Dim iStep As Double = 0
        Try
            CreateQueries()
            If sLayoutName.Trim = "" Then
                sRtnErrMsg = "UserCustomize:SaveChanges:Must enter sLayoutName"
                Return -1
            End If
            iStep = 1
            Dim sNewLayoutID As String = ""
            Dim bRecordsFound As Boolean = False
            Dim sError As String = ""

            'Read the user-customization data from the table.
            iReturnCode = GetLayoutID(sViewGuid, sLayoutName, sLangCode, sNewLayoutID, bRecordsFound, sError)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "UserCustomize:SaveChanges:" & sError
                Return -1
            End If
            iStep = 2
            ' A transaction is begun only when the processor has none open; if one is open,
            ' iReturnCode still holds 0 from GetLayoutID and the save runs inside the existing
            ' transaction.
            If (c_oSqlProcessor.SqlTransactionInUse(sRtnErrMsg) = False) Then
                iReturnCode = c_oSqlProcessor.BeginSqlTransaction(sRtnErrMsg)
            End If

            If iReturnCode <> 0 Then
                sRtnErrMsg = "SaveLayout:" & sRtnErrMsg
                Return -1
            End If
            iStep = 3
            ' SaveLayoutToStream leaves the position at the end; without rewinding, ReadToEnd
            ' below would return an empty string and an empty layout would be stored.
            oRtnLayoutStream.Seek(0, SeekOrigin.Begin)
            If ((oRtnLayoutStream.Length > c_iLAYOUT_SIZE_LIMIT) And bBypassLayoutCorrupt = False) And 0 Then
                XtraMessageBox.Show("The layout appears to be corrupt, it will not be assigned 1", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return Nothing
            End If
            ' The readers only wrap the streams here; the text is read when the insert parameters
            ' are filled, so the streams must still be open at that point.
            Dim oStreamReader As New StreamReader(oRtnLayoutStream)
            Try
                oRtnLayoutStream.Seek(0, SeekOrigin.Begin)
            Catch

            End Try
            '11/13/2017
            iStep = 4
            oRtnLayoutStream2.Seek(0, SeekOrigin.Begin)
            If ((oRtnLayoutStream2.Length > c_iLAYOUT_SIZE_LIMIT) And bBypassLayoutCorrupt = False) And 0 Then
                XtraMessageBox.Show("The layout appears to be corrupt, it will not be assigned 2", "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return Nothing
            End If
            ' Rewinding through BaseStream works because the reader wraps the same MemoryStream
            ' object the caller filled.
            Dim oStreamReader2 As New StreamReader(oRtnLayoutStream2)
            Try
                oStreamReader2.BaseStream.Position = 0
            Catch

            End Try
            iStep = 5
            ' Streams no control wrote into, such as Stream4 for every overload shown, read as
            ' empty strings and are stored as "", which RestoreLayout treats the same as null.
            Dim oStreamReader3 As New StreamReader(oRtnLayoutStream3)
            Try
                oStreamReader3.BaseStream.Position = 0
            Catch

            End Try
            iStep = 6
            Dim oStreamReader4 As New StreamReader(oRtnLayoutStream4)
            Try
                oStreamReader4.BaseStream.Position = 0
            Catch

            End Try
            iStep = 7
            Dim oStreamReader5 As New StreamReader(oRtnAppearanceStream)
            Try
                oStreamReader5.BaseStream.Position = 0
            Catch

            End Try
            iStep = 8
            Dim oStreamReader6 As New StreamReader(oRtnAppearanceStream2)
            Try
                oStreamReader6.BaseStream.Position = 0
            Catch

            End Try
            iStep = 9
            ' This parameter is ByVal, unlike the other streams, but the reader still reads the
            ' caller's MemoryStream object, so the rewind matters just as much.
            Dim oStreamReader7 As New StreamReader(oRtnDockPanelStream)
            Try
                oStreamReader7.BaseStream.Position = 0
            Catch

            End Try

            iStep = 10
            ' The row being replaced is read first. A security level of -1000 means the level is
            ' carried over from it, and a null stored level becomes 0; its Stream5, which holds
            ' SaveMiscData's settings that a layout save does not write, goes on to the new row.
            ' sViewGuid parses as a GUID here, as GetLayoutID above has already required.
            With c_cmdHeaderRead.Parameters
                .Item("@Name").Value = sLayoutName.ToUpper.Trim
                Dim guID As New Guid(sViewGuid)
                .Item("@ProcessID").Value = guID
                .Item("@Name").Value = sLayoutName.ToUpper.Trim
                .Item("@LanguageCode").Value = sLangCode
            End With
            iStep = 12
            Dim dr As DataRow = Nothing
            Dim bRecordFound As Boolean = False
            ' Read with True as the second argument, like the delete and insert below inside the
            ' transaction. A missing row is not an error: the security level then stays as passed
            ' and Stream5 is stored as null.
            iReturnCode = c_oSqlProcessor.ReturnSingleRow(c_cmdHeaderRead, True, dr, bRecordFound, sRtnErrMsg)
            If iSecurityLevel = -1000 And iReturnCode = 0 And bRecordFound Then
                iSecurityLevel = IIf(IsDBNull(dr.Item("SecurityLvl")), 0, dr.Item("SecurityLvl"))
            End If
            iStep = 12.1
            If iReturnCode <> 0 Then
                iStep = 12.2
                sRtnErrMsg = "SaveLayout:cmdHeaderRead:" & sRtnErrMsg
                ' The rollback result is assigned but not checked; the read's error message is
                ' what the caller receives.
                iReturnCode = c_oSqlProcessor.RollbackSqlTransaction("")
                iStep = 12.3
                Return -1
            End If
            iStep = 13
            iStep = 14
            With c_cmdHeaderDelete.Parameters

                ' The delete uses the same name form as the insert below. Example: saving MAIN for
                ' process P in language EN deletes the rows (MAIN, P, EN), (MAIN, P, null), (MAIN,
                ' null, EN) and (MAIN, null, null), then inserts only (MAIN, P, EN).
                .Item("@Name").Value = sLayoutName.ToUpper.Trim
                If sViewGuid.Trim = "" Then
                    .Item("@ProcessID").Value = System.DBNull.Value
                Else
                    Dim guID As New Guid(sViewGuid)
                    .Item("@ProcessID").Value = guID
                End If
                .Item("@LanguageCode").Value = sLangCode
            End With
            Dim iRowsAffected As Integer = 0
            iStep = 15
            ' This ProcessSQL call takes no row-count argument; deleting zero rows, as on the
            ' first save of a name, is not treated as an error.
            iReturnCode = c_oSqlProcessor.ProcessSQL(c_cmdHeaderDelete, True, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "SaveLayout:cmdHeaderDelete:" & sRtnErrMsg
                iReturnCode = c_oSqlProcessor.RollbackSqlTransaction("")
                Return -1
            End If

            iStep = 16
            Dim eType As LayoutTypes = 0
            Dim sType As String
            With c_cmdHeaderInsert.Parameters
                .Item("@Name").Value = sLayoutName.ToUpper.Trim
                iStep = 17
                sType = "UNK"
                ' Example: LayoutTypes.PivotGrid (5) is stored as PVT and LayoutTypes.FormBuilder
                ' (99) as FBL; members without a case, such as TreeList, keep the UNK default.
                Select Case eLayoutType
                    Case LayoutTypes.AgilityTrxScreen
                        sType = "SCR"
                    Case LayoutTypes.FormBuilder
                        sType = "FBL"
                    Case LayoutTypes.Dialog
                        sType = "DLG"
                    Case LayoutTypes.Graph
                        sType = "GRP"
                    Case LayoutTypes.Grid
                        sType = "GRD"
                    Case LayoutTypes.PivotGrid
                        sType = "PVT"
                    Case LayoutTypes.Search
                        sType = "SRC"
                    Case LayoutTypes.VertGrid
                        sType = "VGR"
                    Case LayoutTypes.Panel
                        sType = "PNL"
                    Case LayoutTypes.Calendar
                        sType = "CAL"

                End Select
                .Item("@Type").Value = sType.Trim.ToUpper
                iStep = 18
                If sViewGuid.Trim = "" Then
                    .Item("@ProcessID").Value = System.DBNull.Value
                Else
                    Dim guID As New Guid(sViewGuid)
                    .Item("@ProcessID").Value = guID
                End If
                iStep = 19
                Dim gLayoutID As Guid
                ' A found LayoutID comes back as its string form and is parsed again here; without
                ' one, a new GUID identifies the row.
                If String.IsNullOrEmpty(sNewLayoutID) Then gLayoutID = Guid.NewGuid Else gLayoutID = New Guid(sNewLayoutID)

                .Item("@LayoutID").Value = gLayoutID
                .Item("@SecurityLvl").Value = iSecurityLevel
                .Item("@Private").Value = bIsPrivate
                .Item("@UserPrivate").Value = bIsUserPrivate
                ' The owner name is stored only for user-private layouts; otherwise an empty
                ' string is written, not null.
                .Item("@PrivateOwner").Value = IIf(bIsUserPrivate = False, "", sPrivateOwner)
                iStep = 20
                ' ReadToEnd decodes the bytes as text, UTF-8 by default, which matches the
                ' encoding RestoreLayout uses when it writes the columns back into streams.
                .Item("@Stream").Value = oStreamReader.ReadToEnd
                .Item("@Stream2").Value = oStreamReader2.ReadToEnd
                .Item("@Stream3").Value = oStreamReader3.ReadToEnd
                .Item("@Stream4").Value = oStreamReader4.ReadToEnd
                .Item("@AprStream").Value = oStreamReader5.ReadToEnd
                .Item("@AprStream2").Value = oStreamReader6.ReadToEnd
                .Item("@DockPanelStream").Value = oStreamReader7.ReadToEnd
                .Item("@Stream5").Value = If(bRecordFound, dr.Item("Stream5"), System.DBNull.Value)
                iStep = 21
                ' Because the row is deleted and re-inserted, the created date is reset to the
                ' time of each save and both user columns are stored empty.
                .Item("@CreatedBy").Value = ""
                .Item("@CreatedDate").Value = Date.Now
                .Item("@LastModifiedBy").Value = ""
                .Item("@LastModifiedDate").Value = Date.Now
                .Item("@LanguageCode").Value = sLangCode
            End With

            iStep = 22
            iRowsAffected = 0
            ' The insert is the last statement of the transaction; only its success leads to a
            ' commit.
            iReturnCode = c_oSqlProcessor.ProcessSQL(c_cmdHeaderInsert, True, iRowsAffected, sRtnErrMsg)
            If iReturnCode <> 0 Then
                iStep = 23
                ' The rollback's own message would replace the insert's; the save failed either way.
                iReturnCode = c_oSqlProcessor.RollbackSqlTransaction("")
                sRtnErrMsg = "SaveLayout:" & sRtnErrMsg
                Return -1
            Else
                iStep = 24
                ' Commits even a transaction this method did not begin; a failed commit returns -1
                ' without attempting a rollback.
                iReturnCode = c_oSqlProcessor.CommitSqlTransaction(sRtnErrMsg)
                If iReturnCode <> 0 Then
                    sRtnErrMsg = "SaveLayout:" & sRtnErrMsg
                    Return -1
                End If
            End If
            iStep = 25
        Catch ex As Exception
            ' The message combines the exception text with iStep; an open transaction is rolled
            ' back and the rollback's own result is not checked.
            sRtnErrMsg = "UserCustomize:SaveLayout:" & ex.Message & vbCrLf & "Error Point:" & iStep.ToString
            If (c_oSqlProcessor.SqlTransactionInUse(sRtnErrMsg)) Then
                Dim iTmpReturnCode As Integer = 0
                iTmpReturnCode = c_oSqlProcessor.RollbackSqlTransaction("")
            End If
            Return -1
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reads only the misc settings (Stream5) of a layout into dtRtnMiscData, whatever the layout
    ''' type. Unlike RestoreLayout, a missing row is not a failure: the message is set,
    ''' bRtnRecordFound stays False and the function returns 0. Only a blank name, a bad GUID, a
    ''' failed query or bad XML give -1.
    ''' </summary>
    Public Function RestoreMiscData(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sLangCode As String, ByRef bRtnRecordFound As Boolean, ByRef dtRtnMiscData As DataTable, ByRef sRtnErrMsg As String) As Integer
        'called directly from userOptions regardless of layout type NOT FROM GRID
        Try
            bRtnRecordFound = False
            CreateQueries()
            If sLayoutName.Trim = "" Then
                sRtnErrMsg = "UserCustomize:RestoreMiscData:Must enter LayoutName"
                Return -1
            End If
            With c_cmdHeaderRead.Parameters
                .Item("@Name").Value = sLayoutName.ToUpper.Trim
                If sProcessID.Trim = "" Then
                    .Item("@ProcessID").Value = System.DBNull.Value
                Else
                    Dim guID As New Guid(sProcessID)
                    .Item("@ProcessID").Value = guID
                End If
                ' The language code goes in as given here, while RestoreLayout upper-cases and
                ' trims it before its read.
                .Item("@LanguageCode").Value = sLangCode
            End With
            Dim iReturnCode As Integer = 0
            Dim dr As datarow = Nothing
            iReturnCode = c_oSqlProcessor.ReturnSingleRow(c_cmdHeaderRead, False, dr, bRtnRecordFound, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "RestoreMiscData:cmdHeaderRead:" & sRtnErrMsg
                Return -1
            End If
            If bRtnRecordFound Then
                Dim sData As String = dr.Item("Stream5").ToString
                Dim oStream As StringReader = New StringReader(sData)
                If sData.Trim <> "" Then 'Misc Data (currently Statusbar settings)
                    Dim oReader As XmlTextReader = New XmlTextReader(oStream)
                    oReader.XmlResolver = Nothing
                    oReader.Read()
                    ' dtRtnMiscData must already be a DataTable; the schema written by
                    ' SaveMiscData supplies its columns.
                    dtRtnMiscData.ReadXml(oReader)
                End If
            Else
                sRtnErrMsg = "UserCustomize:RestoreMiscData:Requested Layout Name/ProcessID not found.  Process ID =" & sProcessID & " / Layout Name=" & sLayoutName.ToUpper.Trim
                If ModGlbVars.c_bDebugMode Then MsgBox(sRtnErrMsg)
            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:RestoreMiscData:" & ex.Message
            If ModGlbVars.c_bDebugMode Then MsgBox(sRtnErrMsg)
            Return -1
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Stores a DataTable as XML in Stream5 of an existing layout row, or creates a row holding
    ''' only that column. The update runs first and the insert only when it changed nothing.
    ''' Example: the first call for name STATUS under process P inserts a TRX row with a new
    ''' LayoutID; later calls just replace its Stream5. Both statements run outside any transaction.
    ''' </summary>
    Public Function SaveMiscData(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal dtMiscData As DataTable, ByVal sUserName As String, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Dim iReturnCode As Integer = 0

        Try
            CreateQueries()
            ' Unlike the read methods, a blank process ID is not mapped to NULL: it fails the Guid
            ' constructor and returns -1.
            Dim guID As New Guid(sProcessID)
            With c_cmdHeaderUpdate.Parameters 'WsLayout table
                .Item("@Name").Value = sLayoutName
                .Item("@ProcessID").Value = guID
                .Item("@LanguageCode").Value = sLangCode
                Dim sWriter As New StringWriter
                ' WriteSchema embeds the table's schema so RestoreLayout and RestoreMiscData can
                ' rebuild the columns when reading into an empty DataTable.
                dtMiscData.WriteXml(sWriter, XmlWriteMode.WriteSchema)
                .Item("@Stream5").Value = sWriter.ToString
            End With
            Dim iRowsAffected As Integer = 0
            iReturnCode = c_oSqlProcessor.ProcessSQL(c_cmdHeaderUpdate, False, iRowsAffected, sRtnErrMsg) 'update wslayout stream5
            If iReturnCode <> 0 Then
                sRtnErrMsg = "UserCustomize:SaveMiscData:cmdHeaderUpdate:" & sRtnErrMsg
                Return -1
            End If
            ' The update matches only rows whose ProcessID equals the GUID, so a process-neutral
            ' row of the same name does not count and a new row is inserted.
            If iRowsAffected = 0 Then 'Then insert the new record
                With c_cmdHeaderMiscInsert.Parameters
                    .Item("@Name").Value = sLayoutName
                    .Item("@ProcessID").Value = guID
                    .Item("@LanguageCode").Value = sLangCode
                    Dim sWriter As New StringWriter
                    dtMiscData.WriteXml(sWriter, XmlWriteMode.WriteSchema)
                    .Item("@Stream5").Value = sWriter.ToString 'Misc Data
                    ' TRX is not one of SaveLayout's codes; when SaveLayout later replaces this
                    ' row it writes its own type and carries Stream5 over.
                    Dim sLayoutTyp As String = "TRX"
                    .Item("@Type").Value = sLayoutTyp.Trim.ToUpper
                    .Item("@SecurityLvl").Value = iSecurityLevel
                    .Item("@Private").Value = False
                    Dim gLayoutID As Guid
                    gLayoutID = Guid.NewGuid
                    .Item("@LayoutID").Value = gLayoutID
                    .Item("@CreatedBy").Value = ""
                    .Item("@CreatedDate").Value = Date.Now
                    .Item("@LastModifiedBy").Value = ""
                    .Item("@LastModifiedDate").Value = Date.Now
                    ' Null here, whereas SaveLayout writes an empty string when the layout is not
                    ' user-private.
                    .Item("@PrivateOwner").Value = System.DBNull.Value
                    .Item("@UserPrivate").Value = False
                End With
                iReturnCode = c_oSqlProcessor.ProcessSQL(c_cmdHeaderMiscInsert, False, iRowsAffected, sRtnErrMsg)  'process the insert
                If iReturnCode <> 0 Then
                    sRtnErrMsg = "UserCustomize:SaveMiscData:c_cmdHeaderMiscInsert:" & sRtnErrMsg
                    Return -1
                End If
            End If
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveMiscData:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Saves a transaction screen's LayoutControl and its appearance as a non-private SCR layout;
    ''' the other five streams are stored empty and sUserName is not used.
    ''' </summary>
    Public Function SaveChangesAgilityTrxScreen(ByVal sLayoutName As String, ByVal sTransactionGuid As String, ByVal oDataLayout As LayoutControl, ByVal sUserName As String, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream
            ' Clears the Tag before serializing; the stream the restore overloads leave on Tag is
            ' no longer referenced from the control.
            oDataLayout.Tag = Nothing
            oDataLayout.SaveLayoutToStream(oLayoutStream)
            oDataLayout.Appearance.SaveLayoutToStream(oAppearanceStream)
            iReturnCode = SaveLayout(sLayoutName, sTransactionGuid, LayoutTypes.AgilityTrxScreen, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, False, False, "", iSecurityLevel, sRtnErrMsg)
            ' Assigning to the function name sets the return value, so SaveLayout's result (0 or
            ' -1) passes straight to the caller.
            SaveChangesAgilityTrxScreen = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChangesAgilityTrxScreen:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Saves only the grid's layout into Stream, as a non-private layout of the given type;
    ''' RestoreChangesFormBuilder reads it back.
    ''' </summary>
    Public Function SaveChangesFormBuilder(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oGridView As Views.Grid.GridView, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream
            oGridView.Tag = Nothing
            oGridView.SaveLayoutToStream(oLayoutStream)
            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, False, False, "", iSecurityLevel, sRtnErrMsg)
            SaveChangesFormBuilder = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChangesFormBuilder:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Saves a TreeList with all its layout options into Stream and an optional dock manager into
    ''' DockPanelStream; sUserName becomes the owner only when bIsUserPrivate is True.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oTreeList As DevExpress.XtraTreeList.TreeList, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            oTreeList.SaveLayoutToStream(oLayoutStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)

            ' The dock manager is late-bound through Object; if it has no SaveLayoutToStream or
            ' the call fails, the error is ignored and the dock stream is stored empty.
            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch ex As Exception

                End Try
            End If
            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Pivot grid counterpart of the TreeList save; FullLayout matches the option used by the pivot
    ''' RestoreChanges overload.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oPivotGrid As DevExpress.XtraPivotGrid.PivotGridControl, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream
            oPivotGrid.SaveLayoutToStream(oLayoutStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch ex As Exception

                End Try
            End If
            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Saves a GridView into Stream, an optional embedded parent grid into Stream3 and an optional
    ''' dock manager; Stream2 stays empty because this overload has no linked control.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oGridView As Views.Grid.GridView, ByVal oGridViewParentEmbedded As Views.Grid.GridView, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream
            oGridView.Tag = Nothing
            oGridView.SaveLayoutToStream(oLayoutStream)


            If oGridViewParentEmbedded IsNot Nothing Then
                Try
                    ' Stream3 is the column RestoreChangesNewVersion applies to its detail grid; a
                    ' failure here is ignored and leaves Stream3 empty.
                    oGridViewParentEmbedded.SaveLayoutToStream(oLayoutStream3)

                Catch

                End Try
            End If
            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch

                End Try
            End If

            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' LayoutView save: main view into Stream, embedded parent grid into Stream3, dock manager into
    ''' DockPanelStream and linked control into Stream2, each optional part failing silently. Tags
    ''' are cleared first so no restored stream stays referenced by the controls.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oGridLayoutView As DevExpress.XtraGrid.Views.Layout.LayoutView, ByVal oGridViewParentEmbedded As Views.Grid.GridView, ByVal oLinkedViewControl As Object, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream
            oGridLayoutView.Tag = Nothing
            oGridLayoutView.SaveLayoutToStream(oLayoutStream)
            If oGridViewParentEmbedded IsNot Nothing Then
                Try
                    oGridViewParentEmbedded.Tag = Nothing
                    oGridViewParentEmbedded.SaveLayoutToStream(oLayoutStream3)

                Catch

                End Try
            End If
            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.tag = Nothing
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch ex As Exception

                End Try
            End If

            If oLinkedViewControl IsNot Nothing Then
                Try
                    oLinkedViewControl.tag = Nothing
                    oLinkedViewControl.SaveLayoutToStream(oLayoutStream2)
                Catch

                End Try
            End If

            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' GridView counterpart of the LayoutView save above, writing the same streams; the main grid's
    ''' failure throws to the Catch and returns -1, while the optional controls fail silently.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oGridView As Views.Grid.GridView, ByVal oGridViewParentEmbedded As Views.Grid.GridView, ByVal oLinkedViewControl As Object, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream
            oGridView.Tag = Nothing
            oGridView.SaveLayoutToStream(oLayoutStream)
            oLayoutStream.Seek(0, SeekOrigin.Begin)
            If oGridViewParentEmbedded IsNot Nothing Then
                Try
                    oGridViewParentEmbedded.Tag = Nothing
                    oGridViewParentEmbedded.SaveLayoutToStream(oLayoutStream3)

                Catch

                End Try
            End If
            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.tag = Nothing
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch ex As Exception

                End Try
            End If

            If oLinkedViewControl IsNot Nothing Then
                Try
                    oLinkedViewControl.tag = Nothing
                    oLinkedViewControl.SaveLayoutToStream(oLayoutStream2)
                Catch

                End Try
            End If

            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Saves a LayoutControl with its appearance, a linked control with its appearance and a dock
    ''' manager, matching the streams the LayoutControl RestoreChanges overload reads back.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oDataLayout As LayoutControl, ByVal oLinkedViewControl As Object, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            oDataLayout.Tag = Nothing
            oDataLayout.SaveLayoutToStream(oLayoutStream)
            oDataLayout.Appearance.SaveLayoutToStream(oAppearanceStream)

            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch ex As Exception

                End Try
            End If
            If oLinkedViewControl IsNot Nothing Then
                Try
                    oLinkedViewControl.tag = Nothing
                    oLinkedViewControl.SaveLayoutToStream(oLayoutStream2)

                    ' Saved after the linked layout inside the same Try, so if the appearance call
                    ' fails the linked layout in Stream2 is still kept and AprStream2 may be empty
                    ' or partial.
                    oLinkedViewControl.Appearance.SaveLayoutToStream(oAppearanceStream2)
                Catch

                End Try
            End If

            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' LayoutView counterpart of the LayoutControl save: view and appearance into Stream and
    ''' AprStream, linked control and its appearance into Stream2 and AprStream2.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oLayoutView As Views.Layout.LayoutView, ByVal oLinkedViewControl As Object, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            oLayoutView.SaveLayoutToStream(oLayoutStream)
            oLayoutView.Appearance.SaveLayoutToStream(oAppearanceStream)

            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch ex As Exception

                End Try
            End If
            If oLinkedViewControl IsNot Nothing Then
                Try
                    oLinkedViewControl.SaveLayoutToStream(oLayoutStream2)

                    oLinkedViewControl.Appearance.SaveLayoutToStream(oAppearanceStream2)
                Catch

                End Try
            End If

            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Vertical grid save: the grid into Stream, the linked control into Stream2 and the dock
    ''' manager into DockPanelStream, without appearance streams.
    ''' </summary>
    Public Function SaveChanges(ByVal sLayoutName As String, ByVal sProcessID As String, ByVal sUserName As String, ByVal eLayoutType As LayoutTypes, ByVal oVertGrid As DevExpress.XtraVerticalGrid.VGridControl, ByVal oLinkedViewControl As Object, ByVal oDockManagerControl As Object, ByVal bIsPrivate As Boolean, ByVal bIsUserPrivate As Boolean, ByVal iSecurityLevel As Short, ByVal sLangCode As String, ByRef sRtnErrMsg As String) As Integer
        Try
            Dim iReturnCode As Integer = 0
            Dim oLayoutStream2 As New MemoryStream
            Dim oLayoutStream As New MemoryStream
            Dim oLayoutStream3 As New MemoryStream
            Dim oLayoutStream4 As New MemoryStream
            Dim oAppearanceStream As New MemoryStream
            Dim oAppearanceStream2 As New MemoryStream
            Dim oDockPanelStream As New MemoryStream

            oVertGrid.SaveLayoutToStream(oLayoutStream)

            If oDockManagerControl IsNot Nothing Then
                Try
                    oDockManagerControl.SaveLayoutToStream(oDockPanelStream)
                Catch ex As Exception

                End Try
            End If
            If oLinkedViewControl IsNot Nothing Then
                Try
                    oLinkedViewControl.SaveLayoutToStream(oLayoutStream2)
                Catch

                End Try
            End If

            iReturnCode = SaveLayout(sLayoutName, sProcessID, eLayoutType, sLangCode, oLayoutStream, oLayoutStream2, oLayoutStream3, oLayoutStream4, oAppearanceStream, oAppearanceStream2, oDockPanelStream, bIsPrivate, bIsUserPrivate, sUserName, iSecurityLevel, sRtnErrMsg)
            SaveChanges = iReturnCode
        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:SaveChanges:" & ex.Message
            Return -1
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Looks up the LayoutID of a row by process, name and language, also accepting process-neutral
    ''' or language-neutral rows. sRtnLayoutID is only written when a row is found, so callers start
    ''' it empty; the process ID must be a valid GUID or -1 is returned.
    ''' </summary>
    Public Function GetLayoutID(ByVal sProcessID As String, ByVal sLayoutName As String, ByVal sLangCode As String, ByRef sRtnLayoutID As String, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            CreateQueries()
            With c_cmdReadByProIdLayoutName.Parameters
                Dim guID As New Guid(sProcessID)
                .Item("@ProcessID").Value = guID
                .Item("@Name").Value = sLayoutName
                .Item("@LanguageCode").Value = sLangCode
            End With
            Dim iReturnCode As Integer = 0
            Dim dr As datarow = Nothing
            iReturnCode = c_oSqlProcessor.ReturnSingleRow(c_cmdReadByProIdLayoutName, False, dr, bRtnRecordsFound, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "UserCustomize:GetLayoutID:" & sRtnErrMsg
                Return -1
            End If
            If bRtnRecordsFound Then
                ' The GUID is returned in string form; SaveLayout parses it back into a Guid for
                ' the replacement row.
                sRtnLayoutID = dr.Item("LayoutID").ToString
            End If

        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:GetLayoutID:" & ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Lists the layouts of a process that the named user may see. The query tags rows 1 (layouts
    ''' assigned to any role or user), 2 (layouts assigned to this user or their roles) and 3 (all
    ''' layouts of the process in this language or language-neutral). Only tag-3 rows are kept,
    ''' minus those assigned to someone but not to this user, so unassigned layouts stay visible to
    ''' everyone.
    ''' </summary>
    Public Function ReadCustomizationsWithRoleLogic(ByVal sProcessID As String, ByVal sUserName As String, ByVal sLangCode As String, ByRef dtRtnRecords As DataTable, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            CreateQueries()
            With c_cmdReadWithRoleLogic.Parameters
                Dim guID As New Guid(sProcessID)
                .Item("@ProcessID").Value = guID
                .Item("@UserName").Value = sUserName
                .Item("@LanguageCode").Value = sLangCode
            End With
            Dim iReturnCode As Integer = 0
            Dim dtTempRecords As DataTable = Nothing
            iReturnCode = c_oSqlProcessor.ReturnValues(c_cmdReadWithRoleLogic, False, dtTempRecords, bRtnRecordsFound, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "UserCustomize:ReadCustomizationsWithRoleLogic:" & sRtnErrMsg
                Return -1
            End If

            ' Clone copies the columns but no rows, so the result has the query's shape and starts
            ' empty.
            dtRtnRecords = dtTempRecords.Clone
            Dim oReadDataRow As System.Data.DataRow = Nothing
            Dim oInsertDataRow As System.Data.DataRow = Nothing
            Dim oColumn As Data.DataColumn
            For Each oReadDataRow In dtTempRecords.Rows
                ' Example: layout A tagged 1 and 3 is copied, layout B tagged 1, 2 and 3 is
                ' copied, and C tagged only 3 is copied; the next loop then removes A.
                If CInt(oReadDataRow.Item("DisplaySeqNo")) = 3 Then
                    oInsertDataRow = dtRtnRecords.NewRow
                    For Each oColumn In dtRtnRecords.Columns
                        oInsertDataRow(oColumn.ColumnName) = oReadDataRow(oColumn.ColumnName)
                    Next
                    dtRtnRecords.Rows.Add(oInsertDataRow)
                End If
            Next
            'Now remove duplicates
            Dim bAddedToUser As Boolean = False
            Dim bAddedToRole As Boolean = False
            Dim sLayoutID As String = ""
            Dim iIndex As Int16 = 0
            ' Walks backwards because Delete on a row in the Added state removes it from the
            ' collection at once, which would shift the indexes still to be visited.
            For iIndex = dtRtnRecords.Rows.Count - 1 To 0 Step -1
                oInsertDataRow = dtRtnRecords.Rows(iIndex)
                sLayoutID = oInsertDataRow.Item("LayoutID").ToString.Trim.ToUpper
                bAddedToUser = False
                bAddedToRole = False

                For Each oReadDataRow In dtTempRecords.Rows
                    If sLayoutID = oReadDataRow.Item("layoutid").ToString.Trim.ToUpper Then
                        Select Case CInt(oReadDataRow.Item("DisplaySeqNo"))
                            Case 1
                                bAddedToUser = True
                            Case 2
                                bAddedToRole = True
                        End Select
                    End If
                Next
                ' Comparison binds before And, so this reads "added to user and not to role": a
                ' layout assigned somewhere but never to this user or their roles is dropped.
                If bAddedToUser And bAddedToRole = False Then oInsertDataRow.Delete()
            Next
            ' The deleted rows are already gone, so this only marks the remaining rows as
            ' unchanged.
            dtRtnRecords.AcceptChanges()

        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:ReadCustomizationsWithRoleLogic:" & ex.Message
            Return -1
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns Name, SeqNo, securityLvl, Private and LayoutID of the process's rows, ordered by
    ''' name; sUserID does not take part in the query.
    ''' </summary>
    Public Function ReadCustomizations(ByVal sProcessID As String, ByVal sUserID As String, ByRef dtRtnRecords As DataTable, ByRef bRtnRecordsFound As Boolean, ByRef sRtnErrMsg As String) As Integer
        Try
            CreateQueries()
            With c_cmdRead.Parameters
                Dim guID As New Guid(sProcessID)
                .Item("@ProcessID").Value = guID
                ' No language is given here: NULL lists the language-neutral rows.
                .Item("@LanguageCode").Value = System.DBNull.Value
            End With
            Dim iReturnCode As Integer = 0
            iReturnCode = c_oSqlProcessor.ReturnValues(c_cmdRead, False, dtRtnRecords, bRtnRecordsFound, sRtnErrMsg)
            If iReturnCode <> 0 Then
                sRtnErrMsg = "UserCustomize:ReadCustomizations:" & sRtnErrMsg
                Return -1
            End If

        Catch ex As Exception
            sRtnErrMsg = "UserCustomize:ReadCustomizations:" & ex.Message
            Return -1
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Rebuilds every command's text and parameter list from scratch; Clear is needed because the
    ''' same command objects are reused on every call, and adding a parameter name twice would fail.
    ''' Any value set before a call to this method is lost.
    ''' </summary>
    Private Function CreateQueries() As Integer
        Dim sSQL As String = ""
        Dim p As SqlParameterCollection
        ' Deletes every row of a process; rows with a null ProcessID never match.
        sSQL = "Delete from wslayout where ProcessID = @ProcessID"
        c_cmdDeleteAll.CommandText = sSQL
        p = c_cmdDeleteAll.Parameters
        Dim t As SqlParameterCollection
        With p
            .Clear()
            .Add("@ProcessID", SqlDbType.UniqueIdentifier)
        End With
        ' Nulls only the linked-view column, keeping rows and their other streams.
        sSQL = "Update wslayout set stream2 = null where ProcessID = @ProcessID"
        c_cmdDeleteDetailOnlyAll.CommandText = sSQL
        t = c_cmdDeleteDetailOnlyAll.Parameters
        With t
            .Clear()
            .Add("@ProcessID", SqlDbType.UniqueIdentifier)
        End With
        ' First branch, tagged 1: layouts assigned to any role that any user belongs to, or
        ' directly to any user ID, limited to this process. UNION removes identical rows, and the
        ' DisplaySeqNo tag keeps rows from different branches apart.
        sSQL = "select wslayout.Name, wslayout.SeqNo, wslayout.securityLvl, wslayout.Private, wslayout.LayoutID, wslayout.UserPrivate, wslayout.PrivateOwner,  1 AS DisplaySeqNo from wslayout "
        sSQL += "where wslayout.LayoutID in "
        sSQL += "("
        sSQL += "select wsLayoutAssignment.LayoutID from wsLayoutAssignment where "
        sSQL += "wsLayoutAssignment.RoleUserID in ("
        sSQL += "select wsrole.RoleID as RoleUserID from wsrole "
        sSQL += "inner join wsUserRoles on wsUserRoles.RoleID = wsrole.RoleID "
        sSQL += "WHERE wsUserRoles.UserID IN ("
        ' wsUsers is read by a three-part name from the fenbenex database, so that database must be
        ' reachable from the same connection.
        sSQL += "SELECT USER1.USERID FROM [fenbenex].[dbo].wsUsers as USER1 "
        sSQL += ")"
        sSQL += "UNION "
        sSQL += "select USER2.UserID as RoleUserID from [fenbenex].[dbo].wsUsers as USER2 "
        sSQL += ")"
        sSQL += ")"
        sSQL += "and wslayout.ProcessID = @ProcessID "
        sSQL += "UNION "
        ' Second branch, tagged 2: the same assignment test limited to roles of the user named
        ' @userName and to that user's own ID.
        sSQL += "select wslayout.Name, wslayout.SeqNo, wslayout.securityLvl, wslayout.Private, wslayout.LayoutID, wslayout.UserPrivate, wslayout.PrivateOwner, 2 AS DisplaySeqNo from wslayout "
        sSQL += "where wslayout.LayoutID in"
        sSQL += "("
        sSQL += "select wsLayoutAssignment.LayoutID from wsLayoutAssignment where "
        sSQL += "wsLayoutAssignment.RoleUserID in ("
        sSQL += "select wsrole.RoleID as RoleUserID from wsrole "
        sSQL += "inner join wsUserRoles on wsUserRoles.RoleID = wsrole.RoleID "
        sSQL += "WHERE wsUserRoles.UserID IN ("
        sSQL += "SELECT USER3.USERID FROM [fenbenex].[dbo].wsUsers as USER3 WHERE USER3.UserName  = @userName "
        sSQL += ")"
        sSQL += "UNION "
        sSQL += "select USER4.UserID as RoleUserID from [fenbenex].[dbo].wsUsers as USER4 "
        sSQL += "WHERE USER4.userName = @userName "
        sSQL += ")"
        sSQL += ")"
        sSQL += "and wslayout.ProcessID = @ProcessID "
        sSQL += "UNION "
        ' Third branch, tagged 3: every layout of the process in the requested language or with no
        ' language, whether assigned or not.
        sSQL += "select wslayout.Name, wslayout.SeqNo, wslayout.securityLvl, wslayout.Private, wslayout.LayoutID, wslayout.UserPrivate,wslayout.PrivateOwner, 3 AS DisplaySeqNo from wslayout "
        sSQL += "where ProcessID = @ProcessID and (LanguageCode = @LanguageCode or LanguageCode is null) "
        ' Sorted by tag first, so all tag-1 rows come before tag-2 and tag-3 rows, each group by
        ' name.
        sSQL += "order by DisplaySeqNo, wslayout.name"
        c_cmdReadWithRoleLogic.CommandText = sSQL
        p = c_cmdReadWithRoleLogic.Parameters
        With p
            .Clear()
            ' The GUID parameters follow c_oSystemType, here and in every command below.
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
            .Add("@UserName", SqlDbType.VarChar, 50)
        End With
        sSQL = "Select Name, SeqNo, securityLvl, Private, LayoutID from wsLayout where ProcessID = @ProcessID and (LanguageCode = @LanguageCode or LanguageCode is null) order by Name"
        c_cmdRead.CommandText = sSQL
        p = c_cmdRead.Parameters
        With p
            .Clear()
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
        End With

        ' No ORDER BY: when both a process-specific and a process-neutral row match,
        ' ReturnSingleRow gets them in whatever order the server returns.
        sSQL = "Select LayoutID from wsLayout where Name = @Name and (ProcessID = @ProcessID or ProcessID is null) and (LanguageCode = @LanguageCode or LanguageCode is null)"
        c_cmdReadByProIdLayoutName.CommandText = sSQL
        p = c_cmdReadByProIdLayoutName.Parameters
        With p
            .Clear()
            .Add("@Name", SqlDbType.VarChar, 30)
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
        End With
        ' The extra "@LanguageCode is null" test lets a NULL language delete the name in every
        ' language, as DeleteLayout uses it, while SaveLayout passes a language and removes only
        ' that language's and language-neutral rows.
        sSQL = "Delete from wsLayout where Name = @Name and (ProcessID = @ProcessID or ProcessID is null) and (LanguageCode = @LanguageCode or LanguageCode is null or @LanguageCode is null)"
        c_cmdHeaderDelete.CommandText = sSQL
        p = c_cmdHeaderDelete.Parameters
        With p
            .Clear()

            .Add("@Name", SqlDbType.VarChar, 30)
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
        End With

        ' Returns SecurityLvl for SaveLayout and the eight text columns RestoreLayout turns into
        ' streams.
        sSQL = "select SecurityLvl, Stream, stream2, Stream3, Stream4, Stream5, AprStream, AprStream2, DockPanelStream from wsLayout where Name = @Name and (ProcessID = @ProcessID or ProcessID is null) and (LanguageCode = @LanguageCode or LanguageCode is null)"
        c_cmdHeaderRead.CommandText = sSQL
        p = c_cmdHeaderRead.Parameters
        With p
            .Clear()
            .Add("@Name", SqlDbType.VarChar, 30)
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
        End With
        sSQL = "Update wsLayout ("
        sSQL += "LayoutID, Name, Type, Stream, Stream2, Stream3, Stream4, AprStream, AprStream2, DockPanelStream, ProcessID, SecurityLvl, Private, CreatedBy, CreatedDate, LastModifiedBy, LastModifiedDate) "
        sSQL += "Values("
        sSQL += "@LayoutID, @Name, @Type, @Stream, @Stream2, @Stream3, @Stream4, @AprStream, @AprStream2, @DockPanelStream, @ProcessID, @SecurityLvl, @Private, @CreatedBy, @CreatedDate, @LastModifiedBy, @LastModifiedDate) "
        c_cmdHeaderFullUpdate.CommandText = sSQL
        p = c_cmdHeaderFullUpdate.Parameters
        ' Writes every stream column, the privacy columns and the language; each SaveLayout call
        ' builds a complete row here after deleting the old one.
        sSQL = "Insert into wsLayout ("
        ' Stream5 is the misc settings of the replaced row, which SaveLayout reads before its delete.
        sSQL += "LayoutID, Name, Type, Stream, Stream2, Stream3, Stream4, Stream5, AprStream, AprStream2, DockPanelStream, ProcessID, SecurityLvl, Private, CreatedBy, CreatedDate, LastModifiedBy, LastModifiedDate, UserPrivate, PrivateOwner, LanguageCode) "
        sSQL += "Values("
        sSQL += "@LayoutID, @Name, @Type, @Stream, @Stream2, @Stream3, @Stream4, @Stream5, @AprStream, @AprStream2, @DockPanelStream, @ProcessID, @SecurityLvl, @Private, @CreatedBy, @CreatedDate, @LastModifiedBy, @LastModifiedDate, @UserPrivate, @PrivateOwner, @LanguageCode) "
        c_cmdHeaderInsert.CommandText = sSQL
        p = c_cmdHeaderInsert.Parameters
        With p
            .Clear()
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@LayoutID", SqlDbType.UniqueIdentifier)
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@LayoutID", SqlDbType.NVarChar, 36)
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@Name", SqlDbType.VarChar, 30)
            .Add("@Type", SqlDbType.VarChar, 3)
            .Add("@Stream", SqlDbType.Text)
            .Add("@Stream2", SqlDbType.Text)
            .Add("@Stream3", SqlDbType.Text)
            .Add("@Stream4", SqlDbType.Text)
            .Add("@Stream5", SqlDbType.Text)
            .Add("@AprStream", SqlDbType.Text)
            .Add("@AprStream2", SqlDbType.Text)
            .Add("@DockPanelStream", SqlDbType.Text)
            .Add("@SecurityLvl", SqlDbType.SmallInt, 2)
            .Add("@Private", SqlDbType.Bit, 1)
            .Add("@UserPrivate", SqlDbType.Bit, 1)
            .Add("@PrivateOwner", SqlDbType.VarChar, 50)
            .Add("@CreatedBy", SqlDbType.VarChar, 50)
            .Add("@CreatedDate", SqlDbType.DateTime, 8)
            .Add("@LastModifiedBy", SqlDbType.VarChar, 50)
            .Add("@LastModifiedDate", SqlDbType.DateTime, 8)
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
        End With

        ' Same row shape as the full insert but with Stream5 as the only text column, so the
        ' layout streams of a row created this way are null.
        sSQL = "Insert into wsLayout ("
        sSQL += "LayoutID, Name, Type, ProcessID, Stream5, SecurityLvl, Private, CreatedBy, CreatedDate, LastModifiedBy, LastModifiedDate, UserPrivate, PrivateOwner, LanguageCode) "
        sSQL += "Values("
        sSQL += "@LayoutID, @Name, @Type, @ProcessID, @Stream5, @SecurityLvl, @Private, @CreatedBy, @CreatedDate, @LastModifiedBy, @LastModifiedDate, @UserPrivate, @PrivateOwner, @LanguageCode) "
        c_cmdHeaderMiscInsert.CommandText = sSQL
        p = c_cmdHeaderMiscInsert.Parameters
        With p
            .Clear()
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@LayoutID", SqlDbType.UniqueIdentifier)
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@LayoutID", SqlDbType.NVarChar, 36)
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@Name", SqlDbType.VarChar, 30)
            .Add("@Type", SqlDbType.VarChar, 3)
            .Add("@Stream5", SqlDbType.Text)
            .Add("@SecurityLvl", SqlDbType.SmallInt, 2)
            .Add("@Private", SqlDbType.Bit, 1)
            .Add("@CreatedBy", SqlDbType.VarChar, 50)
            .Add("@CreatedDate", SqlDbType.DateTime, 8)
            .Add("@LastModifiedBy", SqlDbType.VarChar, 50)
            .Add("@LastModifiedDate", SqlDbType.DateTime, 8)
            .Add("@UserPrivate", SqlDbType.Bit, 1)
            .Add("@PrivateOwner", SqlDbType.VarChar, 50)
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
        End With

        ' Matches the exact ProcessID but any language-neutral row, so a misc update can also land
        ' on a row stored without a language.
        sSQL = "Update wslayout set Stream5 = @Stream5 where  Name = @Name and ProcessID = @ProcessID and (LanguageCode = @LanguageCode or LanguageCode is null)"

        c_cmdHeaderUpdate.CommandText = sSQL
        p = c_cmdHeaderUpdate.Parameters
        With p
            .Clear()
            .Add("@Name", SqlDbType.VarChar, 30)
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@Stream5", SqlDbType.Text)
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
        End With

        sSQL = "select SecurityLvl, Stream5 from wsLayout where Name = @Name and ProcessID = @ProcessID"
        c_cmdReadMisc.CommandText = sSQL
        p = c_cmdReadMisc.Parameters
        With p
            .Clear()
            .Add("@Name", SqlDbType.VarChar, 30)
            If c_oSystemType = TrxEnums.SystemType.Macola Then
                .Add("@ProcessID", SqlDbType.UniqueIdentifier)
            Else
                .Add("@ProcessID", SqlDbType.NVarChar, 36)
            End If
            .Add("@LanguageCode", SqlDbType.NVarChar, 10)
        End With
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set on the first Dispose call so repeated calls do not dispose the commands twice.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Commands are disposed only when called through Dispose(), not from a finalizer, since
        ' disposing is True only on that path.
        If Not Me.disposedValue Then
            If disposing Then
                c_cmdHeaderInsert.Dispose()
                c_cmdHeaderDelete.Dispose()
                c_cmdHeaderRead.Dispose()
                c_cmdRead.Dispose()
                c_cmdDeleteAll.Dispose()
                c_cmdDeleteDetailOnlyAll.Dispose()
                c_cmdHeaderMiscInsert.Dispose()
                c_cmdReadByProIdLayoutName.Dispose()

            End If
        End If
        ' Marked disposed even when disposing is False, so a later Dispose() call releases
        ' nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
