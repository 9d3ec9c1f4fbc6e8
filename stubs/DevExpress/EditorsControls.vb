' Stand-in for DevExpress WinForms (not available here): DevExpress.XtraEditors.Controls and
' DevExpress.XtraEditors.Repository as src/ calls them (editor buttons, combo items, event args and the
' Properties objects of the editors).
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors.Controls

    ''' <summary>
    ''' DevExpress also defines border styles such as Flat, HotFlat and Style3D, which do not exist
    ''' in this enum.
    ''' </summary>
    Public Enum BorderStyles
        [Default]
        NoBorder
        Simple
        UltraFlat
    End Enum

    ''' <summary>
    ''' Only Glyph and Combo exist here; DevExpress defines many more button kinds, such as
    ''' Ellipsis, Close and OK.
    ''' </summary>
    Public Enum ButtonPredefines
        Glyph
        Combo
    End Enum

    Public Class EditorButton
        Private f_bEnabled As Boolean = True
        Private f_bVisible As Boolean = True
        Friend Event Changed As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(eKind As ButtonPredefines)
            Kind = eKind
        End Sub

        Public Sub New(eKind As ButtonPredefines, sCaption As String, iWidth As Integer, bEnabled As Boolean, bVisible As Boolean, bIsLeft As Boolean,
                       eImageLocation As ImageLocation, oImage As Image, oShortcut As KeyShortcut, oAppearance As AppearanceObject,
                       sToolTip As String, oTag As Object, oSuperTip As SuperToolTip, bEnableImageTransparency As Boolean)
            Kind = eKind
            Caption = sCaption
            Width = iWidth
            f_bEnabled = bEnabled
            f_bVisible = bVisible
            IsLeft = bIsLeft
            ImageLocation = eImageLocation
            Image = oImage
            Shortcut = oShortcut
            Appearance = oAppearance
            ToolTip = sToolTip
            Tag = oTag
            SuperTip = oSuperTip
            EnableImageTransparency = bEnableImageTransparency
        End Sub

        ' Kept as given; the edit shows kind, caption, width, side, image and tool tip.
        Friend Kind As ButtonPredefines
        Friend Caption As String = ""
        Friend Width As Integer = -1
        Friend IsLeft As Boolean
        Friend ImageLocation As ImageLocation
        Friend Image As Image
        Friend Shortcut As KeyShortcut
        Friend Appearance As AppearanceObject
        Friend ToolTip As String = ""
        Friend Tag As Object
        Friend SuperTip As SuperToolTip
        Friend EnableImageTransparency As Boolean

        Public Property Enabled As Boolean
            Get
                Return f_bEnabled
            End Get
            Set(value As Boolean)
                f_bEnabled = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return f_bVisible
            End Get
            Set(value As Boolean)
                f_bVisible = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    ''' <summary>A collection that tells its owner about every change, also of its items.</summary>
    Public Class NotifyingCollection(Of T)
        Inherits Collection(Of T)
        Friend Event Changed As EventHandler

        Public Sub AddRange(aItems As T())
            For Each oItem As T In aItems
                Add(oItem)
            Next
        End Sub

        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub InsertItem(iIndex As Integer, oItem As T)
            MyBase.InsertItem(iIndex, oItem)
            OnChanged()
        End Sub

        Protected Overrides Sub RemoveItem(iIndex As Integer)
            MyBase.RemoveItem(iIndex)
            OnChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            OnChanged()
        End Sub

        Protected Overrides Sub SetItem(iIndex As Integer, oItem As T)
            MyBase.SetItem(iIndex, oItem)
            OnChanged()
        End Sub
    End Class

    Public Class EditorButtonCollection
        Inherits NotifyingCollection(Of EditorButton)

        Protected Overrides Sub InsertItem(iIndex As Integer, oItem As EditorButton)
            AddHandler oItem.Changed, Sub(s, e) OnChanged()
            MyBase.InsertItem(iIndex, oItem)
        End Sub
    End Class

    Public Class ComboBoxItemCollection
        Inherits NotifyingCollection(Of Object)
    End Class

    Public Class ImageComboBoxItem
        Public Sub New()
        End Sub

        Public Sub New(sDescription As String, oValue As Object, iImageIndex As Integer)
            Description = sDescription
            Value = oValue
            ImageIndex = iImageIndex
        End Sub

        Public Property Description As String = ""
        Public Property Value As Object
        Friend ImageIndex As Integer = -1

        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

    Public Class ImageComboBoxItemCollection
        Inherits NotifyingCollection(Of ImageComboBoxItem)

        ' The item whose value equals oValue (also across number types: 50S finds 50).
        Friend Function FindByValue(oValue As Object) As ImageComboBoxItem
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return Nothing
            Dim sValue As String = Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
            Return Me.FirstOrDefault(Function(o) Object.Equals(o.Value, oValue) OrElse (o.Value IsNot Nothing AndAlso Convert.ToString(o.Value, Globalization.CultureInfo.InvariantCulture) = sValue))
        End Function
    End Class

    Public Class ButtonPressedEventArgs
        Inherits EventArgs
        Private ReadOnly f_oButton As EditorButton

        Public Sub New(oButton As EditorButton)
            f_oButton = oButton
        End Sub

        Public ReadOnly Property Button As EditorButton
            Get
                Return f_oButton
            End Get
        End Property
    End Class

    Public Delegate Sub ButtonPressedEventHandler(sender As Object, e As ButtonPressedEventArgs)

    Public Class OpenLinkEventArgs
        Inherits EventArgs

        Public Sub New(oEditValue As Object)
            EditValue = oEditValue
        End Sub

        Public Property EditValue As Object
        Public Property Handled As Boolean
    End Class

    Public Delegate Sub OpenLinkEventHandler(sender As Object, e As OpenLinkEventArgs)

End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>The settings of an editor (its Properties). Every change is reported to the editor
    ''' that shows it, except between BeginInit and EndInit.</summary>
    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly f_oAppearance As New AppearanceObject
        Private ReadOnly f_oAppearanceDisabled As New AppearanceObject
        Private ReadOnly f_oAppearanceReadOnly As New AppearanceObject
        Private f_eBorderStyle As BorderStyles = BorderStyles.Default
        Private f_bReadOnly As Boolean
        Private f_iInit As Integer
        Friend Event PropertiesChanged As EventHandler

        Public Sub New()
            AddHandler f_oAppearance.Changed, Sub(s, e) OnPropertiesChanged()
            AddHandler f_oAppearanceDisabled.Changed, Sub(s, e) OnPropertiesChanged()
            AddHandler f_oAppearanceReadOnly.Changed, Sub(s, e) OnPropertiesChanged()
        End Sub

        Public Property Name As String = ""
        Public Property AutoHeight As Boolean = True

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return f_oAppearance
            End Get
        End Property

        Public ReadOnly Property AppearanceDisabled As AppearanceObject
            Get
                Return f_oAppearanceDisabled
            End Get
        End Property

        Public ReadOnly Property AppearanceReadOnly As AppearanceObject
            Get
                Return f_oAppearanceReadOnly
            End Get
        End Property

        Public Property BorderStyle As BorderStyles
            Get
                Return f_eBorderStyle
            End Get
            Set(value As BorderStyles)
                f_eBorderStyle = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return f_bReadOnly
            End Get
            Set(value As Boolean)
                f_bReadOnly = value
                OnPropertiesChanged()
            End Set
        End Property

        Protected Sub OnPropertiesChanged()
            If f_iInit = 0 Then RaiseEvent PropertiesChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            f_iInit += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            f_iInit -= 1
            OnPropertiesChanged()
        End Sub

        ' Appearance, border and read-only state on the WinForms control that shows this editor.
        Friend Sub ApplyTo(oControl As Control)
            f_oAppearance.ApplyTo(oControl)
            If f_bReadOnly AndAlso f_oAppearanceReadOnly.Options.UseBackColor Then f_oAppearanceReadOnly.ApplyTo(oControl)
            If Not oControl.Enabled AndAlso f_oAppearanceDisabled.Options.UseBackColor Then f_oAppearanceDisabled.ApplyTo(oControl)
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Private f_iMaxLength As Integer
        Private f_cPasswordChar As Char

        Public Property PasswordChar As Char
            Get
                Return f_cPasswordChar
            End Get
            Set(value As Char)
                f_cPasswordChar = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property MaxLength As Integer
            Get
                Return f_iMaxLength
            End Get
            Set(value As Integer)
                f_iMaxLength = value
                OnPropertiesChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit
        Private ReadOnly f_oButtons As New EditorButtonCollection

        Public Sub New()
            AddHandler f_oButtons.Changed, Sub(s, e) OnPropertiesChanged()
        End Sub

        Public ReadOnly Property Buttons As EditorButtonCollection
            Get
                Return f_oButtons
            End Get
        End Property
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemButtonEdit
        Private ReadOnly f_oItems As New ComboBoxItemCollection

        Public Sub New()
            AddHandler f_oItems.Changed, Sub(s, e) OnPropertiesChanged()
        End Sub

        Public ReadOnly Property Items As ComboBoxItemCollection
            Get
                Return f_oItems
            End Get
        End Property
    End Class

    Public Class RepositoryItemImageComboBox
        Inherits RepositoryItemButtonEdit
        Private ReadOnly f_oItems As New ImageComboBoxItemCollection

        Public Sub New()
            AddHandler f_oItems.Changed, Sub(s, e) OnPropertiesChanged()
        End Sub

        Public ReadOnly Property Items As ImageComboBoxItemCollection
            Get
                Return f_oItems
            End Get
        End Property
    End Class

    Public Class RepositoryItemHyperLinkEdit
        Inherits RepositoryItemTextEdit
    End Class

    Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem
        Public Property ZoomAccelerationFactor As Double = 1.0
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
        Private f_sCaption As String = ""

        Public Property Caption As String
            Get
                Return f_sCaption
            End Get
            Set(value As String)
                f_sCaption = value
                OnPropertiesChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem
        Private f_iMinimum As Integer
        Private f_iMaximum As Integer = 100
        Private f_iStep As Integer = 10

        Public Property Minimum As Integer
            Get
                Return f_iMinimum
            End Get
            Set(value As Integer)
                f_iMinimum = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return f_iMaximum
            End Get
            Set(value As Integer)
                f_iMaximum = value
                OnPropertiesChanged()
            End Set
        End Property

        Public Property [Step] As Integer
            Get
                Return f_iStep
            End Get
            Set(value As Integer)
                f_iStep = value
                OnPropertiesChanged()
            End Set
        End Property
    End Class

    Public Class RepositoryItemCollection
        Inherits Collection(Of RepositoryItem)

        Public Sub AddRange(aItems As RepositoryItem())
            For Each oItem As RepositoryItem In aItems
                Add(oItem)
            Next
        End Sub
    End Class

End Namespace
