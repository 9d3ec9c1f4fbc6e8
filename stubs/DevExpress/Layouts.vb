' Stand-in for DevExpress WinForms (not available here): LayoutControl, TreeList, PivotGridControl and
' VGridControl as src/ calls them (UserCustomize saves and restores their layouts; frmTrxAudit binds a
' vertical grid). Each shows its items in a DataGridView; its layout is what it holds.
Imports System.IO
Imports System.Xml
Imports DevExpress.Utils
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList.Columns
Imports DevExpress.XtraVerticalGrid.Rows

Namespace DevExpress.Utils

    ''' <summary>The stand-in's own base for a control whose layout is a list of column-like items shown
    ''' as the column headers of a DataGridView (trees, pivots; vertical grids show them as rows).</summary>
    Public MustInherit Class LayoutItemsControl(Of T As LayoutColumnBase)
        Inherits UserControl
        Implements ISupportInitialize

        Friend ReadOnly Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .BackgroundColor = SystemColors.Window}
        Private ReadOnly f_oItems As LayoutColumnCollection(Of T)
        Private f_bSyncing As Boolean

        Protected Sub New(oItems As LayoutColumnCollection(Of T))
            f_oItems = oItems
            Controls.Add(Grid)
            AddHandler oItems.Changed, Sub(s, e) RefreshItems()
            AddHandler Grid.ColumnWidthChanged, Sub(s, e) TakeArrangement()
            AddHandler Grid.ColumnDisplayIndexChanged, Sub(s, e) TakeArrangement()
        End Sub

        Protected MustOverride Function CreateItem() As T

        Protected ReadOnly Property Items As LayoutColumnCollection(Of T)
            Get
                Return f_oItems
            End Get
        End Property

        ''' <summary>
        ''' This stub writes its own XML through LayoutXml, keyed by the control's type name, not
        ''' the DevExpress layout format, so a layout saved here does not carry over to the real
        ''' controls or back.
        ''' </summary>
        Public Sub SaveLayoutToStream(oStream As Stream)
            LayoutXml.SaveColumns(oStream, [GetType]().Name, f_oItems)
        End Sub

        ''' <summary>
        ''' The options argument is ignored in this stub; in DevExpress the OptionsLayoutBase passed
        ''' in selects which parts of the layout are stored.
        ''' </summary>
        Public Sub SaveLayoutToStream(oStream As Stream, oOptions As OptionsLayoutBase)
            SaveLayoutToStream(oStream)
        End Sub

        Public Sub RestoreLayoutFromStream(oStream As Stream)
            LayoutXml.RestoreColumns(oStream, f_oItems, AddressOf CreateItem)
        End Sub

        ''' <summary>
        ''' The options argument is ignored here too, so the whole stored layout is always applied.
        ''' </summary>
        Public Sub RestoreLayoutFromStream(oStream As Stream, oOptions As OptionsLayoutBase)
            RestoreLayoutFromStream(oStream)
        End Sub

        Friend Sub RefreshItems()
            If f_bSyncing Then Return
            f_bSyncing = True
            Try
                ShowItems()
            Finally
                f_bSyncing = False
            End Try
        End Sub

        Friend Overridable Sub ShowItems()
            LayoutXml.ShowHeaders(Grid, f_oItems)
        End Sub

        ' The user resized or dragged headers: the items take the grid's widths and order.
        Friend Overridable Sub TakeArrangement()
            If f_bSyncing Then Return
            f_bSyncing = True
            f_oItems.BeginUpdate()
            Try
                Dim iIndex As Integer = 0
                For Each oShown As DataGridViewColumn In Grid.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(o) o.DisplayIndex)
                    Dim oItem As T = CType(oShown.Tag, T)
                    oItem.Width = oShown.Width
                    oItem.VisibleIndex = iIndex
                    iIndex += 1
                Next
            Finally
                f_oItems.EndUpdate()
                f_bSyncing = False
            End Try
        End Sub

        ''' <summary>
        ''' BeginInit and EndInit are empty in this stub, so nothing is deferred between them,
        ''' unlike the DevExpress controls, which use the pair to batch their initialization.
        ''' </summary>
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraLayout

    ''' <summary>A Panel; its layout is where its controls sit (name, bounds, tab order).</summary>
    Public Class LayoutControl
        Inherits Panel
        Implements ISupportInitialize

        Public ReadOnly Property Appearance As New BaseAppearanceCollection

        ''' <summary>
        ''' In DevExpress the saved layout is the arrangement of layout items and groups; this stub
        ''' writes only each child control's name, bounds and tab index.
        ''' </summary>
        Public Sub SaveLayoutToStream(oStream As Stream)
            Using oWriter As XmlWriter = LayoutXml.CreateWriter(oStream)
                oWriter.WriteStartElement("Layout")
                oWriter.WriteAttributeString("Type", "LayoutControl")
                For Each oControl As Control In Controls
                    oWriter.WriteStartElement("Item")
                    oWriter.WriteAttributeString("Name", oControl.Name)
                    oWriter.WriteAttributeString("X", XmlConvert.ToString(oControl.Left))
                    oWriter.WriteAttributeString("Y", XmlConvert.ToString(oControl.Top))
                    oWriter.WriteAttributeString("Width", XmlConvert.ToString(oControl.Width))
                    oWriter.WriteAttributeString("Height", XmlConvert.ToString(oControl.Height))
                    oWriter.WriteAttributeString("TabIndex", XmlConvert.ToString(oControl.TabIndex))
                    oWriter.WriteEndElement()
                Next
                oWriter.WriteEndElement()
            End Using
        End Sub

        ''' <summary>
        ''' Items are matched to child controls by name alone, so controls with an empty name or
        ''' absent from the stream keep their current place.
        ''' </summary>
        Public Sub RestoreLayoutFromStream(oStream As Stream)
            Dim oRoot As XmlElement = LayoutXml.ReadRoot(oStream, "Layout")
            SuspendLayout()
            For Each oElement As XmlElement In oRoot.SelectNodes("Item")
                Dim sName As String = oElement.GetAttribute("Name")
                Dim oControl As Control = Controls.Cast(Of Control).FirstOrDefault(Function(o) o.Name = sName AndAlso sName <> "")
                If oControl Is Nothing Then Continue For
                oControl.Bounds = New Rectangle(XmlConvert.ToInt32(oElement.GetAttribute("X")), XmlConvert.ToInt32(oElement.GetAttribute("Y")), XmlConvert.ToInt32(oElement.GetAttribute("Width")), XmlConvert.ToInt32(oElement.GetAttribute("Height")))
                oControl.TabIndex = XmlConvert.ToInt32(oElement.GetAttribute("TabIndex"))
            Next
            ResumeLayout()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraTreeList.Columns

    Public Class TreeListColumn
        Inherits LayoutColumnBase
    End Class

    Public Class TreeListColumnCollection
        Inherits LayoutColumnCollection(Of TreeListColumn)
    End Class

End Namespace

Namespace DevExpress.XtraTreeList

    ''' <summary>A tree with columns; the stand-in shows the visible columns' headers.</summary>
    Public Class TreeList
        Inherits LayoutItemsControl(Of TreeListColumn)

        Public Sub New()
            MyBase.New(New TreeListColumnCollection)
        End Sub

        Public ReadOnly Property Columns As TreeListColumnCollection
            Get
                Return CType(Items, TreeListColumnCollection)
            End Get
        End Property

        Protected Overrides Function CreateItem() As TreeListColumn
            Return New TreeListColumn
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraPivotGrid

    Public Enum PivotArea
        RowArea
        ColumnArea
        FilterArea
        DataArea
    End Enum

    Public Class PivotGridField
        Inherits LayoutColumnBase
        Private f_eArea As PivotArea = PivotArea.FilterArea

        Public Property Area As PivotArea
            Get
                Return f_eArea
            End Get
            Set(value As PivotArea)
                f_eArea = value
                Changed()
            End Set
        End Property

        Protected Friend Overrides Sub WriteLayout(oWriter As XmlWriter)
            oWriter.WriteAttributeString("Area", f_eArea.ToString)
        End Sub

        Protected Friend Overrides Sub ReadLayout(oElement As XmlElement)
            If oElement.HasAttribute("Area") Then f_eArea = CType([Enum].Parse(GetType(PivotArea), oElement.GetAttribute("Area")), PivotArea)
        End Sub
    End Class

    Public Class PivotGridFieldCollection
        Inherits LayoutColumnCollection(Of PivotGridField)
    End Class

    ''' <summary>A pivot table; the stand-in shows the visible fields' headers.</summary>
    Public Class PivotGridControl
        Inherits LayoutItemsControl(Of PivotGridField)

        Public Sub New()
            MyBase.New(New PivotGridFieldCollection)
        End Sub

        Public ReadOnly Property Fields As PivotGridFieldCollection
            Get
                Return CType(Items, PivotGridFieldCollection)
            End Get
        End Property

        Protected Overrides Function CreateItem() As PivotGridField
            Return New PivotGridField
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraVerticalGrid.Rows

    Public Class EditorRow
        Inherits LayoutColumnBase
    End Class

    Public Class VGridRows
        Inherits LayoutColumnCollection(Of EditorRow)
    End Class

End Namespace

Namespace DevExpress.XtraVerticalGrid

    ''' <summary>Records side by side: one grid row per visible row (field), one column per record of
    ''' the DataSource. A grid without rows gets one per field of the data.</summary>
    Public Class VGridControl
        Inherits LayoutItemsControl(Of EditorRow)
        Private f_oDataSource As Object
        Private f_oList As IList

        Public Sub New()
            MyBase.New(New VGridRows)
            Grid.RowHeadersWidth = 160
            Grid.ColumnHeadersVisible = False
        End Sub

        Public ReadOnly Property Rows As VGridRows
            Get
                Return CType(Items, VGridRows)
            End Get
        End Property

        Public Property DataSource As Object
            Get
                Return f_oDataSource
            End Get
            Set(value As Object)
                If TypeOf f_oList Is IBindingList Then RemoveHandler DirectCast(f_oList, IBindingList).ListChanged, AddressOf OnListChanged
                f_oDataSource = value
                f_oList = BoundList.ListOf(value)
                If TypeOf f_oList Is IBindingList Then AddHandler DirectCast(f_oList, IBindingList).ListChanged, AddressOf OnListChanged
                If Rows.Count = 0 Then
                    Rows.BeginUpdate()
                    For Each oProperty As PropertyDescriptor In BoundList.ItemProperties(f_oList)
                        Rows.Add(New EditorRow With {.Name = "row" & oProperty.Name, .FieldName = oProperty.Name, .Caption = oProperty.DisplayName, .Visible = True})
                    Next
                    Rows.EndUpdate()
                End If
                RefreshItems()
            End Set
        End Property

        Protected Overrides Function CreateItem() As EditorRow
            Return New EditorRow
        End Function

        Private Sub OnListChanged(sender As Object, e As ListChangedEventArgs)
            RefreshItems()
        End Sub

        Friend Overrides Sub ShowItems()
            Grid.Rows.Clear()
            Grid.Columns.Clear()
            Dim iRecords As Integer = If(f_oList Is Nothing, 0, f_oList.Count)
            For iRecord As Integer = 0 To Math.Max(iRecords, 1) - 1
                Grid.Columns.Add("Record" & iRecord.ToString, "")
            Next
            Dim oProperties As PropertyDescriptorCollection = BoundList.ItemProperties(f_oList)
            For Each oRow As EditorRow In Rows.VisibleItems()
                Dim oShown As DataGridViewRow = Grid.Rows(Grid.Rows.Add())
                oShown.HeaderCell.Value = oRow.DisplayCaption
                Dim oProperty As PropertyDescriptor = oProperties.Find(oRow.FieldName, True)
                If oProperty Is Nothing Then Continue For
                For iRecord As Integer = 0 To iRecords - 1
                    oShown.Cells(iRecord).Value = oProperty.GetValue(f_oList(iRecord))
                Next
            Next
        End Sub

        ' Rows are not rearranged by dragging column headers.
        Friend Overrides Sub TakeArrangement()
        End Sub
    End Class

End Namespace
