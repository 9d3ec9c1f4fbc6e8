' Stand-in for DevExpress WinForms (not available here): DevExpress.Utils, DevExpress.Data and
' DevExpress.LookAndFeel as src/ calls them (appearances, tool tips, layout options, skins).
Imports System.IO
Imports System.Xml

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True] = 0
        [False] = 1
        [Default] = 2
    End Enum

    ''' <summary>
    ''' HorzAlignment has no Center value here, unlike DevExpress, which has Default, Near, Center
    ''' and Far.
    ''' </summary>
    Public Enum HorzAlignment
        [Default]
        Near
        Far
    End Enum

    ''' <summary>
    ''' VertAlignment has no Bottom value here, unlike DevExpress, which has Default, Top, Center
    ''' and Bottom.
    ''' </summary>
    Public Enum VertAlignment
        [Default]
        Top
        Center
    End Enum

    Public Class TextOptions
        Private f_eHAlignment As HorzAlignment = HorzAlignment.Default
        Private f_eVAlignment As VertAlignment = VertAlignment.Default
        Friend Event Changed As EventHandler

        Public Property HAlignment As HorzAlignment
            Get
                Return f_eHAlignment
            End Get
            Set(value As HorzAlignment)
                f_eHAlignment = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property VAlignment As VertAlignment
            Get
                Return f_eVAlignment
            End Get
            Set(value As VertAlignment)
                f_eVAlignment = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ' The label alignment that these options give, top-left when nothing is set.
        Friend Function ToContentAlignment() As ContentAlignment
            Dim iCol As Integer = If(f_eHAlignment = HorzAlignment.Far, 2, 0)
            Dim iRow As Integer = If(f_eVAlignment = VertAlignment.Center, 1, 0)
            Return CType(1 << (iRow * 4 + iCol), ContentAlignment)
        End Function
    End Class

    Public Class AppearanceOptions
        Private f_bUseFont, f_bUseBackColor, f_bUseForeColor As Boolean
        Friend Event Changed As EventHandler

        Public Property UseFont As Boolean
            Get
                Return f_bUseFont
            End Get
            Set(value As Boolean)
                f_bUseFont = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property UseBackColor As Boolean
            Get
                Return f_bUseBackColor
            End Get
            Set(value As Boolean)
                f_bUseBackColor = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property UseForeColor As Boolean
            Get
                Return f_bUseForeColor
            End Get
            Set(value As Boolean)
                f_bUseForeColor = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Sub Reset()
            f_bUseFont = False
            f_bUseBackColor = False
            f_bUseForeColor = False
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Colours, font and text alignment of one part of a control. Setting a value also
    ''' sets its Use flag, as DevExpress does.</summary>
    Public Class AppearanceObject
        Private f_oBackColor As Color = Color.Empty
        Private f_oBackColor2 As Color = Color.Empty
        Private f_oForeColor As Color = Color.Empty
        Private f_oFont As Font
        Private ReadOnly f_oOptions As New AppearanceOptions
        Private ReadOnly f_oTextOptions As New TextOptions
        Public Event Changed As EventHandler

        Public Sub New()
            AddHandler f_oOptions.Changed, AddressOf OnPartChanged
            AddHandler f_oTextOptions.Changed, AddressOf OnPartChanged
        End Sub

        Private Sub OnPartChanged(sender As Object, e As EventArgs)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Property BackColor As Color
            Get
                Return f_oBackColor
            End Get
            Set(value As Color)
                f_oBackColor = value
                f_oOptions.UseBackColor = Not value.IsEmpty
            End Set
        End Property

        Public Property BackColor2 As Color
            Get
                Return f_oBackColor2
            End Get
            Set(value As Color)
                f_oBackColor2 = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return f_oForeColor
            End Get
            Set(value As Color)
                f_oForeColor = value
                f_oOptions.UseForeColor = Not value.IsEmpty
            End Set
        End Property

        Public Property Font As Font
            Get
                Return f_oFont
            End Get
            Set(value As Font)
                f_oFont = value
                f_oOptions.UseFont = value IsNot Nothing
            End Set
        End Property

        Public ReadOnly Property Options As AppearanceOptions
            Get
                Return f_oOptions
            End Get
        End Property

        Public ReadOnly Property TextOptions As TextOptions
            Get
                Return f_oTextOptions
            End Get
        End Property

        ''' <summary>
        ''' Reset leaves the TextOptions alignments as they are, unlike DevExpress, whose Reset
        ''' returns every appearance setting to its default, text options included.
        ''' </summary>
        Public Sub Reset()
            f_oBackColor = Color.Empty
            f_oBackColor2 = Color.Empty
            f_oForeColor = Color.Empty
            f_oFont = Nothing
            f_oOptions.Reset()
        End Sub

        ' Puts the used values on a WinForms control.
        Friend Sub ApplyTo(oControl As Control)
            If f_oOptions.UseFont AndAlso f_oFont IsNot Nothing Then oControl.Font = f_oFont
            If f_oOptions.UseForeColor AndAlso Not f_oForeColor.IsEmpty Then oControl.ForeColor = f_oForeColor
            If f_oOptions.UseBackColor AndAlso Not f_oBackColor.IsEmpty Then
                Try
                    oControl.BackColor = f_oBackColor
                Catch ex As ArgumentException
                    ' This control cannot show a see-through colour; it keeps its own.
                End Try
            End If
        End Sub

        Friend Sub WriteXml(oWriter As XmlWriter)
            If Not f_oBackColor.IsEmpty Then oWriter.WriteAttributeString("BackColor", ColorTranslator.ToHtml(f_oBackColor))
            If Not f_oBackColor2.IsEmpty Then oWriter.WriteAttributeString("BackColor2", ColorTranslator.ToHtml(f_oBackColor2))
            If Not f_oForeColor.IsEmpty Then oWriter.WriteAttributeString("ForeColor", ColorTranslator.ToHtml(f_oForeColor))
            If f_oFont IsNot Nothing Then oWriter.WriteAttributeString("Font", TypeDescriptor.GetConverter(GetType(Font)).ConvertToInvariantString(f_oFont))
            oWriter.WriteAttributeString("UseFont", XmlConvert.ToString(f_oOptions.UseFont))
            oWriter.WriteAttributeString("UseBackColor", XmlConvert.ToString(f_oOptions.UseBackColor))
            oWriter.WriteAttributeString("UseForeColor", XmlConvert.ToString(f_oOptions.UseForeColor))
            oWriter.WriteAttributeString("HAlignment", f_oTextOptions.HAlignment.ToString)
            oWriter.WriteAttributeString("VAlignment", f_oTextOptions.VAlignment.ToString)
        End Sub

        Friend Sub ReadXml(oElement As XmlElement)
            Reset()
            If oElement.HasAttribute("BackColor") Then f_oBackColor = ColorTranslator.FromHtml(oElement.GetAttribute("BackColor"))
            If oElement.HasAttribute("BackColor2") Then f_oBackColor2 = ColorTranslator.FromHtml(oElement.GetAttribute("BackColor2"))
            If oElement.HasAttribute("ForeColor") Then f_oForeColor = ColorTranslator.FromHtml(oElement.GetAttribute("ForeColor"))
            If oElement.HasAttribute("Font") Then f_oFont = CType(TypeDescriptor.GetConverter(GetType(Font)).ConvertFromInvariantString(oElement.GetAttribute("Font")), Font)
            f_oTextOptions.HAlignment = CType([Enum].Parse(GetType(HorzAlignment), oElement.GetAttribute("HAlignment")), HorzAlignment)
            f_oTextOptions.VAlignment = CType([Enum].Parse(GetType(VertAlignment), oElement.GetAttribute("VAlignment")), VertAlignment)
            f_oOptions.UseFont = XmlConvert.ToBoolean(oElement.GetAttribute("UseFont"))
            f_oOptions.UseBackColor = XmlConvert.ToBoolean(oElement.GetAttribute("UseBackColor"))
            f_oOptions.UseForeColor = XmlConvert.ToBoolean(oElement.GetAttribute("UseForeColor"))
        End Sub
    End Class

    Public Class SerializableAppearanceObject
        Inherits AppearanceObject
    End Class

    ''' <summary>The named appearances of a view or control; SaveLayoutToStream writes them as XML and
    ''' RestoreLayoutFromStream reads them back.</summary>
    Public Class BaseAppearanceCollection
        Private ReadOnly f_oItems As New Dictionary(Of String, AppearanceObject)
        Private f_iUpdates As Integer
        Friend Event Changed As EventHandler

        Protected Function Register(sName As String) As AppearanceObject
            Dim oItem As New AppearanceObject
            f_oItems.Add(sName, oItem)
            AddHandler oItem.Changed, Sub(s, e) If f_iUpdates = 0 Then RaiseEvent Changed(Me, EventArgs.Empty)
            Return oItem
        End Function

        Public Sub BeginUpdate()
            f_iUpdates += 1
        End Sub

        Public Sub EndUpdate()
            f_iUpdates -= 1
            If f_iUpdates = 0 Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' This writes the stub's own XML with an Appearances root, not the XtraSerializer XML that
        ''' DevExpress writes, so a stream saved by one cannot be restored by the other.
        ''' </summary>
        Public Sub SaveLayoutToStream(oStream As Stream)
            Using oWriter As XmlWriter = LayoutXml.CreateWriter(oStream)
                oWriter.WriteStartElement("Appearances")
                For Each oPair In f_oItems
                    oWriter.WriteStartElement("Appearance")
                    oWriter.WriteAttributeString("Name", oPair.Key)
                    oPair.Value.WriteXml(oWriter)
                    oWriter.WriteEndElement()
                Next
                oWriter.WriteEndElement()
            End Using
        End Sub

        Public Sub RestoreLayoutFromStream(oStream As Stream)
            Dim oRoot As XmlElement = LayoutXml.ReadRoot(oStream, "Appearances")
            BeginUpdate()
            Try
                For Each oElement As XmlElement In oRoot.SelectNodes("Appearance")
                    Dim oItem As AppearanceObject = Nothing
                    If f_oItems.TryGetValue(oElement.GetAttribute("Name"), oItem) Then oItem.ReadXml(oElement)
                Next
            Finally
                EndUpdate()
            End Try
        End Sub
    End Class

    Public Class OptionsLayoutBase
        Private Shared ReadOnly s_oFullLayout As New OptionsLayoutBase

        ''' <summary>Every part of the layout (the stand-in always saves and restores all of it).</summary>
        Public Shared ReadOnly Property FullLayout As OptionsLayoutBase
            Get
                Return s_oFullLayout
            End Get
        End Property
    End Class

    Public Class KeyShortcut
        Friend ReadOnly Key As Keys

        Public Sub New(eKey As Keys)
            Key = eKey
        End Sub
    End Class

    Public MustInherit Class BaseToolTipItem
        Public Property Text As String = ""
    End Class

    Public Class ToolTipTitleItem
        Inherits BaseToolTipItem
    End Class

    Public Class ToolTipItem
        Inherits BaseToolTipItem
        Public Property LeftIndent As Integer
    End Class

    Public Class SuperToolTip
        Private ReadOnly f_oItems As New Collection(Of BaseToolTipItem)

        Public ReadOnly Property Items As Collection(Of BaseToolTipItem)
            Get
                Return f_oItems
            End Get
        End Property

        ' The items' texts, one per line, as a plain tool tip shows them.
        Friend Function ToText() As String
            Return String.Join(Environment.NewLine, f_oItems.Select(Function(o) o.Text))
        End Function
    End Class

    ''' <summary>The stand-in's own base for the column-like items of grids, trees, pivots and vertical
    ''' grids: what their layouts save and restore.</summary>
    Public MustInherit Class LayoutColumnBase
        Private f_sFieldName As String = ""
        Private f_sCaption As String = ""
        Private f_iWidth As Integer = 75
        Private f_iPendingIndex As Integer = -1
        Friend Owner As ILayoutColumnOwner

        Public Property Name As String = ""

        Public Property FieldName As String
            Get
                Return f_sFieldName
            End Get
            Set(value As String)
                f_sFieldName = If(value, "")
                Changed()
            End Set
        End Property

        Public Property Caption As String
            Get
                Return f_sCaption
            End Get
            Set(value As String)
                f_sCaption = If(value, "")
                Changed()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return f_iWidth
            End Get
            Set(value As Integer)
                f_iWidth = value
                Changed()
            End Set
        End Property

        ''' <summary>Position among the visible items, -1 when hidden. Setting it moves the item there
        ''' and shifts the others.</summary>
        Public Property VisibleIndex As Integer
            Get
                If Owner Is Nothing Then Return f_iPendingIndex
                Return Owner.IndexOfVisible(Me)
            End Get
            Set(value As Integer)
                If Owner Is Nothing Then
                    f_iPendingIndex = value
                Else
                    Owner.SetVisibleIndex(Me, value)
                End If
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return VisibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value = Visible Then Return
                If value Then
                    VisibleIndex = If(Owner Is Nothing, Integer.MaxValue, Owner.VisibleCount)
                Else
                    VisibleIndex = -1
                End If
            End Set
        End Property

        ' The text a header shows.
        Friend ReadOnly Property DisplayCaption As String
            Get
                ' With no Caption the header shows the field name exactly as written, while
                ' DevExpress splits a field name such as FirstName into separate words for its
                ' default caption.
                Return If(f_sCaption = "", f_sFieldName, f_sCaption)
            End Get
        End Property

        Friend Property PendingIndex As Integer
            Get
                Return f_iPendingIndex
            End Get
            Set(value As Integer)
                f_iPendingIndex = value
            End Set
        End Property

        Protected Sub Changed()
            If Owner IsNot Nothing Then Owner.ItemChanged()
        End Sub

        ' Extra attributes of a layout entry (e.g. a pivot field's area).
        Protected Friend Overridable Sub WriteLayout(oWriter As XmlWriter)
        End Sub

        Protected Friend Overridable Sub ReadLayout(oElement As XmlElement)
        End Sub
    End Class

    Friend Interface ILayoutColumnOwner
        Function IndexOfVisible(oItem As LayoutColumnBase) As Integer
        Sub SetVisibleIndex(oItem As LayoutColumnBase, iIndex As Integer)
        Function VisibleCount() As Integer
        Sub ItemChanged()
    End Interface

    ''' <summary>Items in the order they were added, plus the ordered list of the visible ones.</summary>
    Public Class LayoutColumnCollection(Of T As LayoutColumnBase)
        Inherits Collection(Of T)
        Implements ILayoutColumnOwner

        Private ReadOnly f_oVisible As New List(Of LayoutColumnBase)
        Private f_iUpdates As Integer
        Friend Event Changed As EventHandler

        Public Sub AddRange(aItems As T())
            BeginUpdate()
            For Each oItem As T In aItems
                Add(oItem)
            Next
            EndUpdate()
        End Sub

        Friend Sub BeginUpdate()
            f_iUpdates += 1
        End Sub

        Friend Sub EndUpdate()
            f_iUpdates -= 1
            If f_iUpdates = 0 Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Friend Function VisibleItems() As List(Of T)
            Return f_oVisible.Cast(Of T).ToList()
        End Function

        ' The item with this name, else the first one with this field name, leaving out those taken.
        Friend Function Find(sName As String, sFieldName As String, oTaken As ICollection(Of T)) As T
            Dim oFree As IEnumerable(Of T) = Me.Where(Function(o) Not oTaken.Contains(o))
            If sName <> "" AndAlso oFree.Any(Function(o) o.Name = sName) Then Return oFree.First(Function(o) o.Name = sName)
            If sFieldName = "" Then Return Nothing
            Return oFree.FirstOrDefault(Function(o) o.FieldName = sFieldName)
        End Function

        Protected Overrides Sub InsertItem(iIndex As Integer, oItem As T)
            MyBase.InsertItem(iIndex, oItem)
            oItem.Owner = Me
            If oItem.PendingIndex >= 0 Then SetVisibleIndex(oItem, oItem.PendingIndex) Else ItemChanged()
        End Sub

        Protected Overrides Sub RemoveItem(iIndex As Integer)
            Dim oItem As T = Me(iIndex)
            oItem.PendingIndex = -1
            f_oVisible.Remove(oItem)
            oItem.Owner = Nothing
            MyBase.RemoveItem(iIndex)
            ItemChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each oItem As T In Me
                oItem.PendingIndex = -1
                oItem.Owner = Nothing
            Next
            f_oVisible.Clear()
            MyBase.ClearItems()
            ItemChanged()
        End Sub

        Protected Overrides Sub SetItem(iIndex As Integer, oItem As T)
            RemoveItem(iIndex)
            InsertItem(iIndex, oItem)
        End Sub

        Private Function IndexOfVisible(oItem As LayoutColumnBase) As Integer Implements ILayoutColumnOwner.IndexOfVisible
            Return f_oVisible.IndexOf(oItem)
        End Function

        Private Sub SetVisibleIndex(oItem As LayoutColumnBase, iIndex As Integer) Implements ILayoutColumnOwner.SetVisibleIndex
            f_oVisible.Remove(oItem)
            If iIndex >= 0 Then f_oVisible.Insert(Math.Min(iIndex, f_oVisible.Count), oItem)
            ItemChanged()
        End Sub

        Private Function VisibleCount() As Integer Implements ILayoutColumnOwner.VisibleCount
            Return f_oVisible.Count
        End Function

        Private Sub ItemChanged() Implements ILayoutColumnOwner.ItemChanged
            If f_iUpdates = 0 Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>The rows of a control's data source and their fields (grids and vertical grids).</summary>
    Friend Module BoundList

        Friend Function ListOf(oSource As Object) As IList
            Return If(TypeOf oSource Is IListSource, DirectCast(oSource, IListSource).GetList(), TryCast(oSource, IList))
        End Function

        Friend Function ItemProperties(oList As IList) As PropertyDescriptorCollection
            If TypeOf oList Is ITypedList Then Return DirectCast(oList, ITypedList).GetItemProperties(Nothing)
            If oList IsNot Nothing AndAlso oList.Count > 0 Then Return TypeDescriptor.GetProperties(oList(0))
            Return PropertyDescriptorCollection.Empty
        End Function
    End Module

    ''' <summary>The XML form of the stand-in's layouts: a Layout element with one Column element per
    ''' item (name, field, caption, visibility, position, width).</summary>
    Friend Module LayoutXml

        Friend Function CreateWriter(oStream As Stream) As XmlWriter
            Return XmlWriter.Create(oStream, New XmlWriterSettings With {.Indent = True, .CloseOutput = False, .Encoding = New Text.UTF8Encoding(False)})
        End Function

        Friend Function ReadRoot(oStream As Stream, sRootName As String) As XmlElement
            Dim oDoc As New XmlDocument
            Using oReader As XmlReader = XmlReader.Create(oStream, New XmlReaderSettings With {.CloseInput = False})
                oDoc.Load(oReader)
            End Using
            If oDoc.DocumentElement.Name <> sRootName Then Throw New XmlException("The stream does not hold a " & sRootName & " layout.")
            Return oDoc.DocumentElement
        End Function

        Friend Sub SaveColumns(Of T As LayoutColumnBase)(oStream As Stream, sType As String, oItems As LayoutColumnCollection(Of T))
            Using oWriter As XmlWriter = CreateWriter(oStream)
                oWriter.WriteStartElement("Layout")
                oWriter.WriteAttributeString("Type", sType)
                For Each oItem As T In oItems
                    oWriter.WriteStartElement("Column")
                    oWriter.WriteAttributeString("Name", oItem.Name)
                    oWriter.WriteAttributeString("FieldName", oItem.FieldName)
                    oWriter.WriteAttributeString("Caption", oItem.Caption)
                    oWriter.WriteAttributeString("Visible", XmlConvert.ToString(oItem.Visible))
                    oWriter.WriteAttributeString("VisibleIndex", XmlConvert.ToString(oItem.VisibleIndex))
                    oWriter.WriteAttributeString("Width", XmlConvert.ToString(oItem.Width))
                    oItem.WriteLayout(oWriter)
                    oWriter.WriteEndElement()
                Next
                oWriter.WriteEndElement()
            End Using
        End Sub

        ''' <summary>Applies a saved layout: items are found by name (else by field name); an item the
        ''' layout names but the control lacks is created by oCreate; items the layout does not name are
        ''' left as they are.</summary>
        Friend Sub RestoreColumns(Of T As LayoutColumnBase)(oStream As Stream, oItems As LayoutColumnCollection(Of T), oCreate As Func(Of T))
            Dim oRoot As XmlElement = ReadRoot(oStream, "Layout")
            Dim oFound As New List(Of KeyValuePair(Of T, XmlElement))
            oItems.BeginUpdate()
            Try
                For Each oElement As XmlElement In oRoot.SelectNodes("Column")
                    Dim oItem As T = oItems.Find(oElement.GetAttribute("Name"), oElement.GetAttribute("FieldName"), oFound.Select(Function(p) p.Key).ToList())
                    If oItem Is Nothing Then
                        ' An entry that matches no item gets a new item here, while DevExpress by
                        ' default (RemoveOldColumns) drops layout columns that the control lacks.
                        oItem = oCreate()
                        oItem.Name = oElement.GetAttribute("Name")
                        oItems.Add(oItem)
                    End If
                    oItem.FieldName = oElement.GetAttribute("FieldName")
                    oItem.Caption = oElement.GetAttribute("Caption")
                    oItem.Width = XmlConvert.ToInt32(oElement.GetAttribute("Width"))
                    oItem.ReadLayout(oElement)
                    oItem.VisibleIndex = -1
                    oFound.Add(New KeyValuePair(Of T, XmlElement)(oItem, oElement))
                Next
                For Each oPair In oFound.Where(Function(p) XmlConvert.ToBoolean(p.Value.GetAttribute("Visible"))).OrderBy(Function(p) XmlConvert.ToInt32(p.Value.GetAttribute("VisibleIndex")))
                    oPair.Key.VisibleIndex = XmlConvert.ToInt32(oPair.Value.GetAttribute("VisibleIndex"))
                Next
            Finally
                oItems.EndUpdate()
            End Try
        End Sub

        ' Shows the visible items as the column headers of a DataGridView (trees and pivots).
        Friend Sub ShowHeaders(Of T As LayoutColumnBase)(oGrid As DataGridView, oItems As LayoutColumnCollection(Of T))
            oGrid.Columns.Clear()
            For Each oItem As T In oItems.VisibleItems()
                oGrid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = oItem.DisplayCaption, .Width = Math.Max(oItem.Width, 5), .Tag = oItem})
            Next
        End Sub
    End Module

End Namespace

Namespace DevExpress.Utils.Animation
    Public Enum WaitingAnimatorType
        [Default]
        Line
    End Enum
End Namespace

Namespace DevExpress.Data
    ''' <summary>
    ''' Only None and Count exist here, while DevExpress also has Sum, Min, Max, Average and Custom.
    ''' </summary>
    Public Enum SummaryItemType
        None
        Count
    End Enum
End Namespace

Namespace DevExpress.LookAndFeel

    ''' <summary>
    ''' Only Skin and UltraFlat exist here, while DevExpress also has Flat, Style3D, Office2003 and
    ''' WindowsXP.
    ''' </summary>
    Public Enum LookAndFeelStyle
        Skin
        UltraFlat
    End Enum

    ''' <summary>Skin settings. WinForms has no skins, so they are kept for the caller to read.</summary>
    Public Class UserLookAndFeel
        Public Property SkinName As String = "DevExpress Style"
        Public Property UseDefaultLookAndFeel As Boolean = True
        Public Property UseWindowsXPTheme As Boolean
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
    End Class

    ''' <summary>The application-wide look and feel: every DefaultLookAndFeel shares one.</summary>
    Public Class DefaultLookAndFeel
        Inherits Component
        Private Shared ReadOnly s_oDefault As New UserLookAndFeel

        Public Sub New()
        End Sub

        Public Sub New(oContainer As IContainer)
            oContainer.Add(Me)
        End Sub

        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return s_oDefault
            End Get
        End Property
    End Class

End Namespace
