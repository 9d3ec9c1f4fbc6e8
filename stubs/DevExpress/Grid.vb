' Stand-in for DevExpress WinForms (not available here): DevExpress.XtraGrid as src/ calls it. A
' GridControl is a UserControl holding a DataGridView that shows the DataSource's rows through the
' visible columns of its MainView (a GridView or LayoutView); row handles are the rows' positions in
' the bound list, in the order shown.
Imports System.IO
Imports System.Xml
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base

Namespace DevExpress.XtraGrid

    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize

        Friend ReadOnly Grid As New DataGridView
        Private f_oDataSource As Object
        Private f_oMainView As BaseView
        Private ReadOnly f_oViews As New ViewRepositoryCollection
        Private ReadOnly f_oRepositoryItems As New RepositoryItemCollection
        Private ReadOnly f_oNavigator As New GridControlNavigator
        Private f_iInit As Integer

        Public Sub New()
            With Grid
                .Dock = DockStyle.Fill
                .AutoGenerateColumns = False
                .AllowUserToAddRows = False
                .AllowUserToResizeRows = False
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .MultiSelect = False
                .BackgroundColor = SystemColors.Window
            End With
            AddHandler Grid.Click, Sub(s, e) OnClick(e)
            AddHandler Grid.DoubleClick, Sub(s, e) If f_oMainView IsNot Nothing Then f_oMainView.OnGridDoubleClick()
            AddHandler Grid.CurrentCellChanged, Sub(s, e) If f_oMainView IsNot Nothing Then f_oMainView.OnGridCurrentCellChanged()
            AddHandler Grid.ColumnWidthChanged, Sub(s, e) If f_oMainView IsNot Nothing Then f_oMainView.OnGridColumnsArranged()
            AddHandler Grid.ColumnDisplayIndexChanged, Sub(s, e) If f_oMainView IsNot Nothing Then f_oMainView.OnGridColumnsArranged()
            AddHandler Grid.CellFormatting, Sub(s, e) If f_oMainView IsNot Nothing Then f_oMainView.OnGridCellFormatting(e)
            AddHandler Grid.CellPainting, Sub(s, e) If f_oMainView IsNot Nothing Then f_oMainView.OnGridCellPainting(e)
            Controls.Add(Grid)
        End Sub

        Public Property DataSource As Object
            Get
                Return f_oDataSource
            End Get
            Set(value As Object)
                If value Is f_oDataSource Then Return
                f_oDataSource = value
                If f_oMainView IsNot Nothing Then f_oMainView.DataSourceChanged()
            End Set
        End Property

        Public Property MainView As BaseView
            Get
                Return f_oMainView
            End Get
            Set(value As BaseView)
                f_oMainView = value
                If value IsNot Nothing Then value.GridControl = Me
            End Set
        End Property

        Public ReadOnly Property ViewCollection As ViewRepositoryCollection
            Get
                Return f_oViews
            End Get
        End Property

        Public ReadOnly Property RepositoryItems As RepositoryItemCollection
            Get
                Return f_oRepositoryItems
            End Get
        End Property

        Public ReadOnly Property EmbeddedNavigator As GridControlNavigator
            Get
                Return f_oNavigator
            End Get
        End Property

        Friend ReadOnly Property Initializing As Boolean
            Get
                Return f_iInit > 0
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            f_iInit += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            f_iInit -= 1
            If f_iInit = 0 AndAlso f_oMainView IsNot Nothing Then f_oMainView.DataSourceChanged()
        End Sub
    End Class

    ''' <summary>The record navigator of a grid (DevExpress hides it unless asked; so does the stand-in).</summary>
    Public Class GridControlNavigator
        ''' <summary>
        ''' Only Margin is kept and nothing ever draws a navigator. In DevExpress the navigator
        ''' appears once the grid's UseEmbeddedNavigator is set, and this GridControl has no such
        ''' property.
        ''' </summary>
        Public Property Margin As Padding
    End Class

    Public Class ViewRepositoryCollection
        Inherits Collection(Of BaseView)

        Public Sub AddRange(aViews As BaseView())
            For Each oView As BaseView In aViews
                Add(oView)
            Next
        End Sub
    End Class

    Public Class GridSummaryItem
        Public Property SummaryType As SummaryItemType = SummaryItemType.None
    End Class

    Public Class GridColumnSummaryItem
        Inherits GridSummaryItem

        ''' <summary>
        ''' Parameterless construction is Friend here, while the DevExpress GridColumnSummaryItem
        ''' has a public parameterless constructor.
        ''' </summary>
        Friend Sub New()
        End Sub

        Public Sub New(eSummaryType As SummaryItemType)
            SummaryType = eSummaryType
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Enum AutoFilterCondition
        [Default]
        Contains
    End Enum

    ''' <summary>
    ''' Only AllowEdit, AllowSize and AllowSort are read when the grid's columns are built. The
    ''' other options are merely stored, unlike DevExpress, where AllowMove set to False, for
    ''' example, keeps that one column from being dragged.
    ''' </summary>
    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property AllowFocus As Boolean = True
        Public Property AllowIncrementalSearch As Boolean = True
        Public Property AllowMove As Boolean = True
        Public Property AllowShowHide As Boolean = True
        Public Property AllowSize As Boolean = True
        Public Property AllowSort As DefaultBoolean = DefaultBoolean.Default
        Public Property AllowGroup As DefaultBoolean = DefaultBoolean.Default
        Public Property ShowInCustomizationForm As Boolean = True
        Public Property TabStop As Boolean = True
    End Class

    Public Class OptionsColumnFilter
        ''' <summary>
        ''' The condition is only stored and no auto filter row is shown. DevExpress uses this
        ''' condition for the text typed into that row.
        ''' </summary>
        Public Property AutoFilterCondition As AutoFilterCondition = AutoFilterCondition.Default
    End Class

    Public Class GridColumnSummaryItemCollection
        Inherits Collection(Of GridSummaryItem)

        Public Sub AddRange(aItems As GridSummaryItem())
            For Each oItem As GridSummaryItem In aItems
                Add(oItem)
            Next
        End Sub
    End Class

    Public Class GridColumn
        Inherits LayoutColumnBase
        Private ReadOnly f_oOptionsColumn As New OptionsColumn
        Private ReadOnly f_oOptionsFilter As New OptionsColumnFilter
        ''' <summary>
        ''' The summary type is only stored: no total is computed or shown, while DevExpress can
        ''' show column summaries in the view footer.
        ''' </summary>
        Private ReadOnly f_oSummaryItem As New GridColumnSummaryItem
        Private ReadOnly f_oSummary As New GridColumnSummaryItemCollection
        Private f_iGroupIndex As Integer = -1
        Private f_oColumnEdit As RepositoryItem

        Public Property CustomizationCaption As String = ""

        Public ReadOnly Property OptionsColumn As OptionsColumn
            Get
                Return f_oOptionsColumn
            End Get
        End Property

        Public ReadOnly Property OptionsFilter As OptionsColumnFilter
            Get
                Return f_oOptionsFilter
            End Get
        End Property

        Public ReadOnly Property SummaryItem As GridColumnSummaryItem
            Get
                Return f_oSummaryItem
            End Get
        End Property

        Public ReadOnly Property Summary As GridColumnSummaryItemCollection
            Get
                Return f_oSummary
            End Get
        End Property

        ''' <summary>The editor whose display the column's cells use (an image combo shows the
        ''' description of the cell's value).</summary>
        Public Property ColumnEdit As RepositoryItem
            Get
                Return f_oColumnEdit
            End Get
            Set(value As RepositoryItem)
                f_oColumnEdit = value
                Changed()
            End Set
        End Property

        Friend Property GroupIndex As Integer
            Get
                Return f_iGroupIndex
            End Get
            Set(value As Integer)
                f_iGroupIndex = value
                Changed()
            End Set
        End Property

        ''' <summary>Groups the view by this column: its rows are ordered by the column's values.</summary>
        Public Sub Group()
            GroupIndex = 0
        End Sub

        Protected Friend Overrides Sub WriteLayout(oWriter As XmlWriter)
            oWriter.WriteAttributeString("GroupIndex", XmlConvert.ToString(f_iGroupIndex))
        End Sub

        Protected Friend Overrides Sub ReadLayout(oElement As XmlElement)
            If oElement.HasAttribute("GroupIndex") Then f_iGroupIndex = XmlConvert.ToInt32(oElement.GetAttribute("GroupIndex"))
        End Sub
    End Class

    Public Class GridColumnCollection
        Inherits LayoutColumnCollection(Of GridColumn)
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Class FocusedRowChangedEventArgs
        Inherits EventArgs
        Private ReadOnly f_iPrev, f_iFocused As Integer

        Public Sub New(iPrevFocusedRowHandle As Integer, iFocusedRowHandle As Integer)
            f_iPrev = iPrevFocusedRowHandle
            f_iFocused = iFocusedRowHandle
        End Sub

        Public ReadOnly Property PrevFocusedRowHandle As Integer
            Get
                Return f_iPrev
            End Get
        End Property

        Public ReadOnly Property FocusedRowHandle As Integer
            Get
                Return f_iFocused
            End Get
        End Property
    End Class

    Public Delegate Sub FocusedRowChangedEventHandler(sender As Object, e As FocusedRowChangedEventArgs)

    Public Class RowCellCustomDrawEventArgs
        Inherits EventArgs

        Friend Sub New(iRowHandle As Integer, oColumn As GridColumn, oCellValue As Object, sDisplayText As String, oGraphics As Graphics, oBounds As Rectangle)
            RowHandle = iRowHandle
            Column = oColumn
            CellValue = oCellValue
            DisplayText = sDisplayText
            Graphics = oGraphics
            Bounds = oBounds
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property CellValue As Object
        Public Property DisplayText As String
        Public ReadOnly Property Graphics As Graphics
        Public ReadOnly Property Bounds As Rectangle
        ''' <summary>Set by a handler that drew the cell itself.</summary>
        Public Property Handled As Boolean
    End Class

    Public Delegate Sub RowCellCustomDrawEventHandler(sender As Object, e As RowCellCustomDrawEventArgs)

    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Friend Const InvalidRowHandle As Integer = Integer.MinValue
        Private f_oGridControl As GridControl
        Private f_iInit As Integer
        Public Event DoubleClick As EventHandler

        Public Property Name As String = ""
        Public Property Tag As Object

        Public Property GridControl As GridControl
            Get
                Return f_oGridControl
            End Get
            Set(value As GridControl)
                f_oGridControl = value
                DataSourceChanged()
            End Set
        End Property

        ' True while this view is the one its grid shows and neither is being initialised.
        Friend ReadOnly Property IsShown As Boolean
            Get
                Return f_oGridControl IsNot Nothing AndAlso f_oGridControl.MainView Is Me AndAlso f_iInit = 0 AndAlso Not f_oGridControl.Initializing
            End Get
        End Property

        Public MustOverride Sub SaveLayoutToStream(oStream As Stream)
        Public MustOverride Sub RestoreLayoutFromStream(oStream As Stream)

        Friend MustOverride Sub DataSourceChanged()

        Friend Sub OnGridDoubleClick()
            RaiseEvent DoubleClick(Me, EventArgs.Empty)
        End Sub

        Friend Overridable Sub OnGridCurrentCellChanged()
        End Sub

        Friend Overridable Sub OnGridColumnsArranged()
        End Sub

        Friend Overridable Sub OnGridCellFormatting(e As DataGridViewCellFormattingEventArgs)
        End Sub

        Friend Overridable Sub OnGridCellPainting(e As DataGridViewCellPaintingEventArgs)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            f_iInit += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            f_iInit -= 1
            If f_iInit = 0 Then DataSourceChanged()
        End Sub
    End Class

    ''' <summary>A view of columns over the rows of the grid's DataSource.</summary>
    Public Class ColumnView
        Inherits BaseView
        Private ReadOnly f_oColumns As New GridColumnCollection
        Private f_oList As IList
        Private f_iFocused As Integer = InvalidRowHandle
        Private f_bSyncing As Boolean
        Public Event FocusedRowChanged As FocusedRowChangedEventHandler

        Public Sub New()
            AddHandler f_oColumns.Changed, Sub(s, e) RefreshGrid()
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return f_oColumns
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return If(f_oList Is Nothing, 0, f_oList.Count)
            End Get
        End Property

        ''' <summary>The focused row, or an invalid (negative) handle when there is none. A handle
        ''' outside the rows is ignored.</summary>
        Public Property FocusedRowHandle As Integer
            Get
                Return f_iFocused
            End Get
            Set(value As Integer)
                If value >= 0 AndAlso value < RowCount Then SetFocused(value, True)
            End Set
        End Property

        Public Function GetDataRow(iRowHandle As Integer) As DataRow
            If iRowHandle < 0 OrElse iRowHandle >= RowCount Then Return Nothing
            Dim oRowView As DataRowView = TryCast(f_oList(iRowHandle), DataRowView)
            Return If(oRowView Is Nothing, Nothing, oRowView.Row)
        End Function

        Public Function GetFocusedDataRow() As DataRow
            Return GetDataRow(f_iFocused)
        End Function

        Public Function GetRowCellValue(iRowHandle As Integer, sFieldName As String) As Object
            If iRowHandle < 0 OrElse iRowHandle >= RowCount Then Return Nothing
            Dim oProperty As PropertyDescriptor = BoundList.ItemProperties(f_oList).Find(sFieldName, True)
            Return If(oProperty Is Nothing, Nothing, oProperty.GetValue(f_oList(iRowHandle)))
        End Function

        Public Overrides Sub SaveLayoutToStream(oStream As Stream)
            LayoutXml.SaveColumns(oStream, [GetType]().Name, f_oColumns)
        End Sub

        Public Overrides Sub RestoreLayoutFromStream(oStream As Stream)
            LayoutXml.RestoreColumns(oStream, f_oColumns, Function() New GridColumn)
        End Sub

        Friend Overrides Sub DataSourceChanged()
            If Not IsShown Then Return
            Dim oSource As Object = GridControl.DataSource
            Dim oList As IList = BoundList.ListOf(oSource)
            If oList IsNot f_oList Then
                If TypeOf f_oList Is IBindingList Then RemoveHandler DirectCast(f_oList, IBindingList).ListChanged, AddressOf OnListChanged
                f_oList = oList
                If TypeOf f_oList Is IBindingList Then AddHandler DirectCast(f_oList, IBindingList).ListChanged, AddressOf OnListChanged
                If f_oColumns.Count = 0 Then PopulateColumns()
                f_iFocused = InvalidRowHandle
            End If
            RefreshGrid()
            ValidateFocus()
        End Sub

        ' A view without columns gets one visible column per field of the data, as DevExpress does.
        Private Sub PopulateColumns()
            f_oColumns.BeginUpdate()
            For Each oProperty As PropertyDescriptor In BoundList.ItemProperties(f_oList)
                f_oColumns.Add(New GridColumn With {.Name = "col" & oProperty.Name, .FieldName = oProperty.Name, .Caption = oProperty.DisplayName, .Visible = True})
            Next
            f_oColumns.EndUpdate()
        End Sub

        Private Sub OnListChanged(sender As Object, e As ListChangedEventArgs)
            ValidateFocus()
        End Sub

        Private Sub ValidateFocus()
            If RowCount = 0 Then
                SetFocused(InvalidRowHandle, True)
            ElseIf f_iFocused < 0 Then
                SetFocused(0, True)
            ElseIf f_iFocused >= RowCount Then
                SetFocused(RowCount - 1, True)
            End If
        End Sub

        Private Sub SetFocused(iHandle As Integer, bMoveGrid As Boolean)
            If iHandle = f_iFocused Then Return
            Dim iPrev As Integer = f_iFocused
            f_iFocused = iHandle
            If bMoveGrid AndAlso IsShown AndAlso Not f_bSyncing Then
                f_bSyncing = True
                Try
                    ShowFocusedRow()
                Finally
                    f_bSyncing = False
                End Try
            End If
            RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(iPrev, iHandle))
        End Sub

        Private Sub ShowFocusedRow()
            Dim oGrid As DataGridView = GridControl.Grid
            If f_iFocused >= 0 AndAlso f_iFocused < oGrid.Rows.Count AndAlso oGrid.Columns.Count > 0 Then oGrid.CurrentCell = oGrid.Rows(f_iFocused).Cells(0)
        End Sub

        ''' <summary>Shows the visible columns, in order, over the data.</summary>
        Friend Sub RefreshGrid()
            If Not IsShown OrElse f_bSyncing Then Return
            Dim oGrid As DataGridView = GridControl.Grid
            f_bSyncing = True
            Try
                ApplyGrouping()
                Dim oProperties As PropertyDescriptorCollection = BoundList.ItemProperties(f_oList)
                oGrid.Columns.Clear()
                For Each oColumn As GridColumn In f_oColumns.VisibleItems()
                    Dim oProperty As PropertyDescriptor = oProperties.Find(oColumn.FieldName, True)
                    Dim oShown As DataGridViewColumn = If(oProperty IsNot Nothing AndAlso oProperty.PropertyType Is GetType(Boolean), CType(New DataGridViewCheckBoxColumn, DataGridViewColumn), New DataGridViewTextBoxColumn)
                    oShown.Name = oColumn.Name
                    oShown.DataPropertyName = oColumn.FieldName
                    oShown.HeaderText = oColumn.DisplayCaption
                    oShown.Width = Math.Max(oColumn.Width, oShown.MinimumWidth)
                    oShown.Tag = oColumn
                    oShown.ReadOnly = Not oColumn.OptionsColumn.AllowEdit
                    oShown.Resizable = If(oColumn.OptionsColumn.AllowSize, DataGridViewTriState.True, DataGridViewTriState.False)
                    oShown.SortMode = If(oColumn.OptionsColumn.AllowSort = DefaultBoolean.False, DataGridViewColumnSortMode.NotSortable, DataGridViewColumnSortMode.Automatic)
                    oGrid.Columns.Add(oShown)
                Next
                ApplyOptions(oGrid)
                If oGrid.DataSource IsNot GridControl.DataSource Then oGrid.DataSource = GridControl.DataSource
                ShowFocusedRow()
            Finally
                f_bSyncing = False
            End Try
        End Sub

        ' Rows of a grouped view are ordered by the group column.
        Private Sub ApplyGrouping()
            Dim oGroup As GridColumn = f_oColumns.Where(Function(o) o.GroupIndex >= 0).OrderBy(Function(o) o.GroupIndex).FirstOrDefault()
            Dim oSortable As IBindingList = TryCast(f_oList, IBindingList)
            If oGroup Is Nothing OrElse oSortable Is Nothing OrElse Not oSortable.SupportsSorting Then Return
            Dim oProperty As PropertyDescriptor = BoundList.ItemProperties(f_oList).Find(oGroup.FieldName, True)
            If oProperty Is Nothing Then Return
            If oSortable.IsSorted AndAlso oSortable.SortProperty IsNot Nothing AndAlso oSortable.SortProperty.Name = oProperty.Name Then Return
            oSortable.ApplySort(oProperty, ListSortDirection.Ascending)
        End Sub

        Friend Overridable Sub ApplyOptions(oGrid As DataGridView)
        End Sub

        Friend Overrides Sub OnGridCurrentCellChanged()
            If f_bSyncing OrElse GridControl.Grid.CurrentCell Is Nothing Then Return
            f_bSyncing = True
            Try
                SetFocused(GridControl.Grid.CurrentCell.RowIndex, False)
            Finally
                f_bSyncing = False
            End Try
        End Sub

        ' The user resized or dragged columns: the columns take the grid's widths and order.
        Friend Overrides Sub OnGridColumnsArranged()
            If f_bSyncing Then Return
            f_bSyncing = True
            f_oColumns.BeginUpdate()
            Try
                Dim iIndex As Integer = 0
                For Each oShown As DataGridViewColumn In GridControl.Grid.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(o) o.DisplayIndex)
                    Dim oColumn As GridColumn = CType(oShown.Tag, GridColumn)
                    oColumn.Width = oShown.Width
                    oColumn.VisibleIndex = iIndex
                    iIndex += 1
                Next
            Finally
                f_oColumns.EndUpdate()
                f_bSyncing = False
            End Try
        End Sub

        Friend Overrides Sub OnGridCellFormatting(e As DataGridViewCellFormattingEventArgs)
            If e.ColumnIndex < 0 Then Return
            Dim oColumn As GridColumn = TryCast(GridControl.Grid.Columns(e.ColumnIndex).Tag, GridColumn)
            ' Only an image combo editor changes what a cell shows here. Any other ColumnEdit,
            ' such as a progress bar, leaves the value as plain text, while DevExpress paints each
            ' cell with its assigned editor.
            Dim oCombo As RepositoryItemImageComboBox = If(oColumn Is Nothing, Nothing, TryCast(oColumn.ColumnEdit, RepositoryItemImageComboBox))
            If oCombo Is Nothing Then Return
            Dim oItem = oCombo.Items.FindByValue(e.Value)
            If oItem Is Nothing Then Return
            ' Only the description text is shown and the item's ImageIndex is never used.
            ' DevExpress also draws the item's image from the editor's image list.
            e.Value = oItem.Description
            e.FormattingApplied = True
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Class GridOptionsBehavior
        Public Property Editable As Boolean = True
        Public Property AllowAddRows As DefaultBoolean = DefaultBoolean.Default
        Public Property AllowDeleteRows As DefaultBoolean = DefaultBoolean.Default
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowFilter As Boolean = True
        Public Property AllowGroup As Boolean = True
    End Class

    ''' <summary>
    ''' Stored only: no column header or group panel menu is ever shown. DevExpress offers these
    ''' menus unless they are turned off.
    ''' </summary>
    Public Class GridOptionsMenu
        Public Property EnableColumnMenu As Boolean = True
        Public Property EnableGroupPanelMenu As Boolean = True
    End Class

    ''' <summary>
    ''' Stored only. The grid always selects whole rows, one at a time, so the focused cell gets no
    ''' separate look.
    ''' </summary>
    Public Class GridOptionsSelection
        Public Property EnableAppearanceFocusedCell As Boolean = True
    End Class

    ''' <summary>
    ''' ShowGroupPanel and the even and odd row appearance flags are never read, so no group panel
    ''' is drawn. DevExpress shows a group panel above the rows by default.
    ''' </summary>
    Public Class GridOptionsView
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean = True
        Public Property EnableAppearanceEvenRow As Boolean
        Public Property EnableAppearanceOddRow As Boolean
    End Class

    Public Class GridViewAppearances
        Inherits BaseAppearanceCollection

        Public ReadOnly HeaderPanel As AppearanceObject = Register("HeaderPanel")
        Public ReadOnly Row As AppearanceObject = Register("Row")
        Public ReadOnly OddRow As AppearanceObject = Register("OddRow")
        Public ReadOnly EvenRow As AppearanceObject = Register("EvenRow")
        Public ReadOnly FocusedRow As AppearanceObject = Register("FocusedRow")
        Public ReadOnly FocusedCell As AppearanceObject = Register("FocusedCell")
        Public ReadOnly Empty As AppearanceObject = Register("Empty")
    End Class

    ''' <summary>Rows and columns in a table. Grouping orders the rows by the group column; the rows
    ''' stay in one flat list (there are no group rows to expand or collapse).</summary>
    Public Class GridView
        Inherits ColumnView
        Private ReadOnly f_oAppearance As New GridViewAppearances
        Public Event CustomDrawCell As RowCellCustomDrawEventHandler

        Public ReadOnly Property OptionsBehavior As New GridOptionsBehavior
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsMenu As New GridOptionsMenu
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection
        Public ReadOnly Property OptionsView As New GridOptionsView

        Public ReadOnly Property Appearance As GridViewAppearances
            Get
                Return f_oAppearance
            End Get
        End Property

        ' Every row of this flat view is always shown.
        Public Sub ExpandAllGroups()
        End Sub

        Friend Overrides Sub ApplyOptions(oGrid As DataGridView)
            oGrid.ReadOnly = Not OptionsBehavior.Editable
            oGrid.AllowUserToDeleteRows = OptionsBehavior.Editable AndAlso OptionsBehavior.AllowDeleteRows <> DefaultBoolean.False
            oGrid.AllowUserToOrderColumns = OptionsCustomization.AllowColumnMoving
            oGrid.RowHeadersVisible = OptionsView.ShowIndicator
        End Sub

        Friend Overrides Sub OnGridCellPainting(e As DataGridViewCellPaintingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            Dim oArgs As New RowCellCustomDrawEventArgs(e.RowIndex, TryCast(GridControl.Grid.Columns(e.ColumnIndex).Tag, DevExpress.XtraGrid.Columns.GridColumn), e.Value, Convert.ToString(e.FormattedValue), e.Graphics, e.CellBounds)
            ' Only Handled is read back after the event. A handler that changes DisplayText alters
            ' nothing that is painted, whereas DevExpress draws the new text.
            RaiseEvent CustomDrawCell(Me, oArgs)
            e.Handled = oArgs.Handled
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Layout

    ''' <summary>A view of records; the stand-in shows them as the rows of the grid.</summary>
    Public Class LayoutView
        Inherits ColumnView
        Private ReadOnly f_oAppearance As New BaseAppearanceCollection

        Public ReadOnly Property Appearance As BaseAppearanceCollection
            Get
                Return f_oAppearance
            End Get
        End Property
    End Class

End Namespace
