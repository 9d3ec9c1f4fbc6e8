' Stand-in for DevExpress WinForms (not available here): DevExpress.XtraBars as src/ calls it. A
' BarManager shows each bar as a StatusStrip inside the BarDockControl docked on the bar's side;
' its static items are labels that show their Caption.

Namespace DevExpress.XtraBars

    ''' <summary>
    ''' Only Bottom is defined here, while the DevExpress enum also has Left, Top, Right, Floating
    ''' and more.
    ''' </summary>
    Public Enum BarCanDockStyle
        Bottom
    End Enum

    Public Enum BarDockStyle
        Top
        Bottom
    End Enum

    Public Enum BarStaticItemSize
        None
        Content
    End Enum

    Public Enum BarItemPaintStyle
        Standard
        Caption
    End Enum

    Public MustInherit Class BarItem
        Inherits Component
        Private f_sCaption As String = ""
        Friend ReadOnly Labels As New List(Of ToolStripItem)

        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property PaintStyle As BarItemPaintStyle

        Public Property Caption As String
            Get
                Return f_sCaption
            End Get
            Set(value As String)
                f_sCaption = If(value, "")
                For Each oLabel As ToolStripItem In Labels
                    oLabel.Text = f_sCaption
                Next
            End Set
        End Property

        Friend Overridable Function CreateLabel() As ToolStripItem
            Return New ToolStripStatusLabel(f_sCaption)
        End Function
    End Class

    Public Class BarStaticItem
        Inherits BarItem
        Public Property AutoSize As BarStaticItemSize = BarStaticItemSize.Content
        Public Property TextAlignment As StringAlignment = StringAlignment.Center
        Public Property Width As Integer = 32

        Friend Overrides Function CreateLabel() As ToolStripItem
            Dim oLabel As ToolStripItem = MyBase.CreateLabel()
            oLabel.AutoSize = (AutoSize <> BarStaticItemSize.None)
            If Not oLabel.AutoSize Then oLabel.Width = Width
            oLabel.TextAlign = If(TextAlignment = StringAlignment.Near, ContentAlignment.MiddleLeft, If(TextAlignment = StringAlignment.Far, ContentAlignment.MiddleRight, ContentAlignment.MiddleCenter))
            Return oLabel
        End Function
    End Class

    Public Class LinkPersistInfo
        Private ReadOnly f_oItem As BarItem

        Public Sub New(oItem As BarItem)
            f_oItem = oItem
        End Sub

        Friend ReadOnly Property Item As BarItem
            Get
                Return f_oItem
            End Get
        End Property
    End Class

    ''' <summary>
    ''' These options are stored but have no effect in this stub, whereas in DevExpress UseWholeRow
    ''' stretches the bar across its whole dock row.
    ''' </summary>
    Public Class OptionsBar
        Public Property AllowQuickCustomization As Boolean = True
        Public Property DrawDragBorder As Boolean = True
        Public Property UseWholeRow As Boolean
    End Class

    Public Class ItemCollection(Of T)
        Inherits Collection(Of T)

        Public Sub AddRange(aItems As T())
            For Each oItem As T In aItems
                Add(oItem)
            Next
        End Sub
    End Class

    Public Class Bar
        Public Property BarName As String = ""
        Public Property Text As String = ""
        Public Property CanDockStyle As BarCanDockStyle
        Public Property DockCol As Integer
        Public Property DockRow As Integer
        Public Property DockStyle As BarDockStyle = BarDockStyle.Top
        Public ReadOnly Property LinksPersistInfo As New ItemCollection(Of LinkPersistInfo)
        Public ReadOnly Property OptionsBar As New OptionsBar
    End Class

    Public Class BarDockControl
        Inherits Panel
    End Class

    Public Class BarManager
        Inherits Component
        Implements ISupportInitialize

        Public ReadOnly Property Bars As New ItemCollection(Of Bar)
        Public ReadOnly Property DockControls As New ItemCollection(Of BarDockControl)
        Public ReadOnly Property Items As New ItemCollection(Of BarItem)
        Public Property Form As Control
        Public Property MaxItemId As Integer
        Public Property StatusBar As Bar

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ' Builds each docked bar inside the dock control on its side.
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            For Each oBar As Bar In Bars
                Dim eSide As DockStyle = CType([Enum].Parse(GetType(DockStyle), oBar.DockStyle.ToString), DockStyle)
                Dim oDock As BarDockControl = DockControls.FirstOrDefault(Function(o) o.Dock = eSide)
                ' A side with no dock control, or one already holding a strip, shows no bar here,
                ' so a second bar on that side is dropped; DevExpress places several bars in one
                ' dock control by DockRow and DockCol.
                If oDock Is Nothing OrElse oDock.Controls.Count > 0 Then Continue For
                Dim oStrip As ToolStrip = If(oBar Is StatusBar, New StatusStrip With {.SizingGrip = False}, New ToolStrip)
                oStrip.Dock = DockStyle.Fill
                For Each oLink As LinkPersistInfo In oBar.LinksPersistInfo
                    Dim oLabel As ToolStripItem = oLink.Item.CreateLabel()
                    oLink.Item.Labels.Add(oLabel)
                    oStrip.Items.Add(oLabel)
                Next
                oDock.Controls.Add(oStrip)
            Next
        End Sub
    End Class

End Namespace
