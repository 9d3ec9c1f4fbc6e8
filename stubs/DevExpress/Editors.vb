' Stand-in for DevExpress WinForms (not available here): DevExpress.XtraEditors as src/ calls it. Each
' control is the nearest System.Windows.Forms control: XtraForm a Form, SimpleButton a Button,
' LabelControl a Label, TextEdit a TextBox, ComboBoxEdit a ComboBox, XtraMessageBox the MessageBox ...
Imports System.IO
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors

    Public Enum LabelAutoSizeMode
        None
        [Default]
        Horizontal
        Vertical
    End Enum

    ''' <summary>
    ''' Only Default and MiddleCenter are defined here, while the DevExpress enum also has the other
    ''' top, middle and bottom positions.
    ''' </summary>
    Public Enum ImageLocation
        [Default]
        MiddleCenter
    End Enum

    Public Class XtraForm
        Inherits Form
        Private ReadOnly f_oLookAndFeel As New UserLookAndFeel
        Private ReadOnly f_oAppearance As New AppearanceObject

        Public Sub New()
            AddHandler f_oAppearance.Changed, Sub(s, e) f_oAppearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return f_oLookAndFeel
            End Get
        End Property

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return f_oAppearance
            End Get
        End Property

        Private f_bClosingRaised As Boolean

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            f_bClosingRaised = True
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' Close (WM_CLOSE) closes a disabled form too, as on .NET. Mono's Form drops WM_CLOSE on a disabled
        ''' form without a word, and Mono's ShowDialog disables the open forms of all threads (.NET: of its own
        ''' thread only): a busy window that a worker thread shows and closes (SpinAnimation's frmProcessing)
        ''' stayed open for good when another thread's dialog opened just before it closed.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            Const WM_CLOSE As Integer = &H10
            If m.Msg <> WM_CLOSE Then
                MyBase.WndProc(m)
                Return
            End If
            f_bClosingRaised = False
            MyBase.WndProc(m)
            If Not f_bClosingRaised AndAlso Not IsDisposed AndAlso Not Enabled Then
                Enabled = True
                MyBase.WndProc(m)
            End If
        End Sub
    End Class

    Public Class XtraUserControl
        Inherits UserControl
        Private ReadOnly f_oAppearance As New AppearanceObject

        Public Sub New()
            AddHandler f_oAppearance.Changed, Sub(s, e) f_oAppearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return f_oAppearance
            End Get
        End Property
    End Class

    ''' <summary>Shows a standard message box.</summary>
    Public NotInheritable Class XtraMessageBox
        Private Sub New()
        End Sub

        Public Shared Function Show(sText As String) As DialogResult
            Return MessageBox.Show(sText)
        End Function

        Public Shared Function Show(sText As String, sCaption As String, eButtons As MessageBoxButtons) As DialogResult
            Return MessageBox.Show(sText, sCaption, eButtons)
        End Function

        Public Shared Function Show(sText As String, sCaption As String, eButtons As MessageBoxButtons, eIcon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(sText, sCaption, eButtons, eIcon)
        End Function

        ' The look and feel only skins the DevExpress box; the standard box has none.
        Public Shared Function Show(oLookAndFeel As UserLookAndFeel, sText As String, sCaption As String, eButtons As MessageBoxButtons, eIcon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(sText, sCaption, eButtons, eIcon)
        End Function
    End Class

    Public Class SimpleButton
        Inherits Button
        Private ReadOnly f_oLookAndFeel As New UserLookAndFeel
        Private ReadOnly f_oAppearance As New AppearanceObject

        Public Sub New()
            AddHandler f_oAppearance.Changed, Sub(s, e) f_oAppearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return f_oLookAndFeel
            End Get
        End Property

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return f_oAppearance
            End Get
        End Property

        ''' <summary>
        ''' On .NET a button hands the form its DialogResult and the modal form closes after the Click
        ''' handlers have run; Mono's Form closes (FormClosing) as soon as it is given the result,
        ''' before them. Here the form gets the result as on .NET (Mono's field, no close), the
        ''' handlers run, then the form is closed with the result it has: what the handlers set is
        ''' there when FormClosing looks (frmCompanyLogin's selection), and a handler's Close() keeps
        ''' the result (frmNewServer's OK).
        ''' </summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            Dim eResult As DialogResult = DialogResult
            Dim oForm As Form = FindForm()
            Dim oField As Reflection.FieldInfo = GetType(Form).GetField("dialog_result", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If eResult = DialogResult.None OrElse oForm Is Nothing OrElse oField Is Nothing Then
                MyBase.OnClick(e)
                Return
            End If
            oField.SetValue(oForm, eResult)
            DialogResult = DialogResult.None
            Try
                MyBase.OnClick(e)
            Finally
                DialogResult = eResult
            End Try
            If oForm.Visible AndAlso oForm.DialogResult <> DialogResult.None Then oForm.DialogResult = oForm.DialogResult
        End Sub
    End Class

    ''' <summary>A Label; AutoSizeMode Default/Horizontal size it to its text, Vertical keeps the width
    ''' and grows the height to the wrapped text.</summary>
    Public Class LabelControl
        Inherits Label
        Private ReadOnly f_oAppearance As New AppearanceObject
        Private f_eAutoSizeMode As LabelAutoSizeMode = LabelAutoSizeMode.Default
        Private f_eBorderStyle As BorderStyles = BorderStyles.Default

        Public Sub New()
            AutoSize = True
            AddHandler f_oAppearance.Changed, AddressOf OnAppearanceChanged
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return f_oAppearance
            End Get
        End Property

        Public Property AutoSizeMode As LabelAutoSizeMode
            Get
                Return f_eAutoSizeMode
            End Get
            Set(value As LabelAutoSizeMode)
                f_eAutoSizeMode = value
                AutoSize = (value = LabelAutoSizeMode.Default OrElse value = LabelAutoSizeMode.Horizontal)
                FitHeight()
            End Set
        End Property

        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return f_eBorderStyle
            End Get
            Set(value As BorderStyles)
                f_eBorderStyle = value
                MyBase.BorderStyle = If(value = BorderStyles.Default OrElse value = BorderStyles.NoBorder, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.FixedSingle)
            End Set
        End Property

        Private Sub OnAppearanceChanged(sender As Object, e As EventArgs)
            f_oAppearance.ApplyTo(Me)
            TextAlign = f_oAppearance.TextOptions.ToContentAlignment()
            FitHeight()
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            FitHeight()
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            FitHeight()
        End Sub

        Private Sub FitHeight()
            If f_eAutoSizeMode <> LabelAutoSizeMode.Vertical OrElse Width <= 0 Then Return
            Dim iHeight As Integer = TextRenderer.MeasureText(Text, Font, New Size(Width - Padding.Horizontal, Integer.MaxValue), TextFormatFlags.WordBreak).Height + Padding.Vertical
            If Text = "" Then iHeight = Font.Height + Padding.Vertical
            If iHeight <> Height Then Height = iHeight
        End Sub
    End Class

    Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize
        Private ReadOnly f_oLookAndFeel As New UserLookAndFeel
        Private ReadOnly f_oAppearance As New AppearanceObject
        Private f_eBorderStyle As BorderStyles = BorderStyles.Default

        Public Sub New()
            MyBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            AddHandler f_oAppearance.Changed, Sub(s, e) f_oAppearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return f_oLookAndFeel
            End Get
        End Property

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return f_oAppearance
            End Get
        End Property

        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return f_eBorderStyle
            End Get
            Set(value As BorderStyles)
                f_eBorderStyle = value
                MyBase.BorderStyle = If(value = BorderStyles.NoBorder, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.FixedSingle)
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class GroupControl
        Inherits GroupBox
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>
    ''' The look and feel kept here is read by no control in this stub, whereas a DevExpress
    ''' StyleController passes its look and appearance on to the editors whose StyleController
    ''' points at it.
    ''' </summary>
    Public Class StyleController
        Inherits Component
        Implements ISupportInitialize
        Private ReadOnly f_oLookAndFeel As New UserLookAndFeel

        Public ReadOnly Property LookAndFeel As UserLookAndFeel
            Get
                Return f_oLookAndFeel
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A ProgressBar whose range and step come from Properties.</summary>
    Public Class ProgressBarControl
        Inherits ProgressBar
        Private ReadOnly f_oProperties As New RepositoryItemProgressBar

        Public Sub New()
            AddHandler f_oProperties.PropertiesChanged, AddressOf OnPropertiesChanged
            OnPropertiesChanged(Me, EventArgs.Empty)
        End Sub

        Public ReadOnly Property Properties As RepositoryItemProgressBar
            Get
                Return f_oProperties
            End Get
        End Property

        Private Sub OnPropertiesChanged(sender As Object, e As EventArgs)
            Minimum = Math.Min(f_oProperties.Minimum, f_oProperties.Maximum)
            Maximum = f_oProperties.Maximum
            [Step] = f_oProperties.Step
            f_oProperties.ApplyTo(Me)
        End Sub
    End Class

    ''' <summary>A TextBox whose value is EditValue; typing or setting Text raises EditValueChanged.
    ''' ErrorText shows an error icon beside it.</summary>
    Public Class TextEdit
        Inherits TextBox
        Friend ReadOnly Repository As RepositoryItemTextEdit
        Private f_oEditValue As Object
        Private f_bSetting As Boolean
        Private f_sErrorText As String = ""
        Private f_oErrors As ErrorProvider
        Public Event EditValueChanged As EventHandler

        Public Sub New()
            Repository = CreateRepositoryItem()
            AddHandler Repository.PropertiesChanged, Sub(s, e) OnPropertiesChanged()
        End Sub

        Friend Overridable Function CreateRepositoryItem() As RepositoryItemTextEdit
            Return New RepositoryItemTextEdit
        End Function

        Public ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return Repository
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return f_oEditValue
            End Get
            Set(value As Object)
                f_oEditValue = value
                f_bSetting = True
                Try
                    MyBase.Text = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString)
                Finally
                    f_bSetting = False
                End Try
                ' Here the event is raised on every set, even when the value is unchanged, whereas
                ' DevExpress raises EditValueChanged only when the value actually changes.
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property ErrorText As String
            Get
                Return f_sErrorText
            End Get
            Set(value As String)
                f_sErrorText = If(value, "")
                If f_oErrors Is Nothing AndAlso f_sErrorText = "" Then Return
                If f_oErrors Is Nothing Then f_oErrors = New ErrorProvider
                f_oErrors.SetError(Me, f_sErrorText)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            If f_bSetting Then Return
            f_oEditValue = MyBase.Text
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnPropertiesChanged()
            [ReadOnly] = Repository.ReadOnly
            ' A MaxLength of 0 leaves the TextBox limit as it was (32767 unless set earlier),
            ' whereas in DevExpress 0 means no limit.
            If Repository.MaxLength > 0 Then MaxLength = Repository.MaxLength
            PasswordChar = Repository.PasswordChar
            MyBase.BorderStyle = If(Repository.BorderStyle = BorderStyles.NoBorder, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.Fixed3D)
            Repository.ApplyTo(Me)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso f_oErrors IsNot Nothing Then f_oErrors.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class MemoEdit
        Inherits TextEdit

        Public Sub New()
            Multiline = True
            AcceptsReturn = True
            ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        End Sub

        Friend Overrides Function CreateRepositoryItem() As RepositoryItemTextEdit
            Return New RepositoryItemMemoEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemMemoEdit
            Get
                Return CType(Repository, RepositoryItemMemoEdit)
            End Get
        End Property
    End Class

    ''' <summary>A TextEdit with the buttons of Properties.Buttons at its right edge; pressing one
    ''' raises ButtonClick.</summary>
    Public Class ButtonEdit
        Inherits TextEdit
        Private ReadOnly f_oShown As New Dictionary(Of EditorButton, Button)
        Private f_oToolTip As ToolTip
        Public Event ButtonClick As ButtonPressedEventHandler

        Friend Overrides Function CreateRepositoryItem() As RepositoryItemTextEdit
            Return New RepositoryItemButtonEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemButtonEdit
            Get
                Return CType(Repository, RepositoryItemButtonEdit)
            End Get
        End Property

        Protected Overrides Sub OnPropertiesChanged()
            MyBase.OnPropertiesChanged()
            Dim oButtons As EditorButtonCollection = Properties.Buttons
            For Each oGone As EditorButton In f_oShown.Keys.Where(Function(o) Not oButtons.Contains(o)).ToList()
                f_oShown(oGone).Dispose()
                f_oShown.Remove(oGone)
            Next
            For Each oButton As EditorButton In oButtons
                Dim oShown As Button = Nothing
                If Not f_oShown.TryGetValue(oButton, oShown) Then
                    oShown = New Button With {.Dock = If(oButton.IsLeft, DockStyle.Left, DockStyle.Right), .Width = If(oButton.Width > 0, oButton.Width, 18), .TabStop = False, .Cursor = Cursors.Default}
                    Dim oPressed As EditorButton = oButton
                    AddHandler oShown.Click, Sub(s, e) OnButtonClick(New ButtonPressedEventArgs(oPressed))
                    f_oShown.Add(oButton, oShown)
                    Controls.Add(oShown)
                End If
                ' Only the Combo kind gets a glyph here, and every other kind, Ellipsis included,
                ' shows its Caption or Image, whereas DevExpress draws the glyph of the button's
                ' kind.
                oShown.Text = If(oButton.Kind = ButtonPredefines.Combo, "v", If(oButton.Image Is Nothing, oButton.Caption, ""))
                oShown.Image = oButton.Image
                oShown.Enabled = oButton.Enabled
                oShown.Visible = oButton.Visible
                If oButton.ToolTip <> "" Then
                    If f_oToolTip Is Nothing Then f_oToolTip = New ToolTip
                    f_oToolTip.SetToolTip(oShown, oButton.ToolTip)
                End If
            Next
        End Sub

        Protected Overridable Sub OnButtonClick(e As ButtonPressedEventArgs)
            RaiseEvent ButtonClick(Me, e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso f_oToolTip IsNot Nothing Then f_oToolTip.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>A LinkLabel showing EditValue; a click raises OpenLink and, unless a handler sets
    ''' Handled, opens the link.</summary>
    Public Class HyperLinkEdit
        Inherits LinkLabel
        Private ReadOnly f_oProperties As New RepositoryItemHyperLinkEdit
        Private f_oEditValue As Object
        Private f_bSetting As Boolean
        Public Event EditValueChanged As EventHandler
        Public Event OpenLink As OpenLinkEventHandler

        Public Sub New()
            AddHandler f_oProperties.PropertiesChanged, AddressOf OnPropertiesChanged
        End Sub

        Public ReadOnly Property Properties As RepositoryItemHyperLinkEdit
            Get
                Return f_oProperties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return f_oEditValue
            End Get
            Set(value As Object)
                f_oEditValue = value
                f_bSetting = True
                Try
                    MyBase.Text = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString)
                Finally
                    f_bSetting = False
                End Try
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            If f_bSetting Then Return
            f_oEditValue = MyBase.Text
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnLinkClicked(e As LinkLabelLinkClickedEventArgs)
            MyBase.OnLinkClicked(e)
            Dim oArgs As New OpenLinkEventArgs(f_oEditValue)
            RaiseEvent OpenLink(Me, oArgs)
            If Not oArgs.Handled AndAlso oArgs.EditValue IsNot Nothing AndAlso oArgs.EditValue.ToString.Trim <> "" Then Process.Start(oArgs.EditValue.ToString.Trim)
        End Sub

        Private Sub OnPropertiesChanged(sender As Object, e As EventArgs)
            f_oProperties.ApplyTo(Me)
            If f_oProperties.Appearance.Options.UseForeColor Then LinkColor = f_oProperties.Appearance.ForeColor
            MyBase.BorderStyle = If(f_oProperties.BorderStyle = BorderStyles.Default OrElse f_oProperties.BorderStyle = BorderStyles.NoBorder, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.FixedSingle)
        End Sub
    End Class

    ''' <summary>A PictureBox showing EditValue (an Image or the bytes of one).</summary>
    Public Class PictureEdit
        Inherits PictureBox
        Private ReadOnly f_oProperties As New RepositoryItemPictureEdit
        Private f_oEditValue As Object
        Public Event EditValueChanged As EventHandler

        Public Sub New()
            MyBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            AddHandler f_oProperties.PropertiesChanged, AddressOf OnPropertiesChanged
        End Sub

        Public ReadOnly Property Properties As RepositoryItemPictureEdit
            Get
                Return f_oProperties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return f_oEditValue
            End Get
            Set(value As Object)
                f_oEditValue = value
                If TypeOf value Is Byte() Then
                    Image = Image.FromStream(New MemoryStream(DirectCast(value, Byte())))
                Else
                    Image = TryCast(value, Image)
                End If
                RaiseEvent EditValueChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Private Sub OnPropertiesChanged(sender As Object, e As EventArgs)
            f_oProperties.ApplyTo(Me)
            MyBase.BorderStyle = If(f_oProperties.BorderStyle = BorderStyles.NoBorder, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.FixedSingle)
        End Sub
    End Class

    ''' <summary>A CheckBox captioned by Properties.Caption; SuperTip becomes its tool tip.</summary>
    Public Class CheckEdit
        Inherits CheckBox
        Private ReadOnly f_oProperties As New RepositoryItemCheckEdit
        Private f_oSuperTip As SuperToolTip
        Private f_oToolTip As ToolTip
        Public Event EditValueChanged As EventHandler

        Public Sub New()
            AddHandler f_oProperties.PropertiesChanged, AddressOf OnPropertiesChanged
        End Sub

        Public ReadOnly Property Properties As RepositoryItemCheckEdit
            Get
                Return f_oProperties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return Checked
            End Get
            Set(value As Object)
                Checked = value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso CBool(value)
            End Set
        End Property

        Public Property SuperTip As SuperToolTip
            Get
                Return f_oSuperTip
            End Get
            Set(value As SuperToolTip)
                f_oSuperTip = value
                If f_oToolTip Is Nothing Then f_oToolTip = New ToolTip
                f_oToolTip.SetToolTip(Me, If(value Is Nothing, Nothing, value.ToText()))
            End Set
        End Property

        Protected Overrides Sub OnCheckedChanged(e As EventArgs)
            MyBase.OnCheckedChanged(e)
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnPropertiesChanged(sender As Object, e As EventArgs)
            Text = f_oProperties.Caption
            AutoCheck = Not f_oProperties.ReadOnly
            f_oProperties.ApplyTo(Me)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso f_oToolTip IsNot Nothing Then f_oToolTip.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>An editable ComboBox listing Properties.Items; its value is the text.</summary>
    Public Class ComboBoxEdit
        Inherits ComboBox
        Private ReadOnly f_oProperties As New RepositoryItemComboBox
        Public Event EditValueChanged As EventHandler

        Public Sub New()
            AddHandler f_oProperties.PropertiesChanged, AddressOf OnPropertiesChanged
        End Sub

        Public ReadOnly Property Properties As RepositoryItemComboBox
            Get
                Return f_oProperties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                ' The value here is always the text, so an object that is set or picked comes back
                ' as its ToString, whereas DevExpress keeps the object itself as EditValue.
                Return Text
            End Get
            Set(value As Object)
                Text = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnPropertiesChanged(sender As Object, e As EventArgs)
            If Not Items.Cast(Of Object).SequenceEqual(f_oProperties.Items) Then
                Dim sText As String = Text
                BeginUpdate()
                Items.Clear()
                Items.AddRange(f_oProperties.Items.ToArray())
                EndUpdate()
                Text = sText
            End If
            f_oProperties.ApplyTo(Me)
        End Sub
    End Class

    ''' <summary>A drop-down list of Properties.Items showing their descriptions; its value is the
    ''' selected item's Value.</summary>
    Public Class ImageComboBoxEdit
        Inherits ComboBox
        Private ReadOnly f_oProperties As New RepositoryItemImageComboBox
        Private f_bSyncing As Boolean
        Public Event EditValueChanged As EventHandler

        Public Sub New()
            ' No item images are drawn here, only the descriptions, whereas DevExpress draws each
            ' item's image from the editor's image list.
            DropDownStyle = ComboBoxStyle.DropDownList
            AddHandler f_oProperties.PropertiesChanged, AddressOf OnPropertiesChanged
        End Sub

        Public ReadOnly Property Properties As RepositoryItemImageComboBox
            Get
                Return f_oProperties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Dim oItem As ImageComboBoxItem = TryCast(SelectedItem, ImageComboBoxItem)
                Return If(oItem Is Nothing, Nothing, oItem.Value)
            End Get
            Set(value As Object)
                SelectedItem = f_oProperties.Items.FindByValue(value)
            End Set
        End Property

        ' Refilling the list from Properties.Items is no change of the value, so it raises no event.
        Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
            If f_bSyncing Then Return
            MyBase.OnSelectedIndexChanged(e)
            RaiseEvent EditValueChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnPropertiesChanged(sender As Object, e As EventArgs)
            If Not Items.Cast(Of Object).SequenceEqual(f_oProperties.Items) Then
                Dim oSelected As Object = SelectedItem
                f_bSyncing = True
                Try
                    Items.Clear()
                    Items.AddRange(f_oProperties.Items.ToArray())
                    If oSelected IsNot Nothing AndAlso Items.Contains(oSelected) Then SelectedItem = oSelected
                Finally
                    f_bSyncing = False
                End Try
            End If
            f_oProperties.ApplyTo(Me)
        End Sub
    End Class

End Namespace
