' Stand-in for DevExpress WinForms (not available here): DevExpress.XtraWaitForm.ProgressPanel as src/
' calls it: a panel that shows its Caption and Description over a running (marquee) progress bar.
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.Utils.Animation
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraWaitForm

    Public Class ProgressPanel
        Inherits UserControl
        Private ReadOnly f_oCaption As New Label With {.Dock = DockStyle.Top, .AutoSize = False, .Text = "Please Wait"}
        Private ReadOnly f_oDescription As New Label With {.Dock = DockStyle.Top, .AutoSize = False, .Text = "Loading ..."}
        Private ReadOnly f_oBar As New ProgressBar With {.Dock = DockStyle.Bottom, .Height = 8, .Style = ProgressBarStyle.Marquee}
        Private ReadOnly f_oLookAndFeel As New UserLookAndFeel
        Private ReadOnly f_oAppearance As New AppearanceObject
        Private f_eBorderStyle As BorderStyles = BorderStyles.Default

        Public Sub New()
            Controls.Add(f_oDescription)
            Controls.Add(f_oCaption)
            Controls.Add(f_oBar)
            AddHandler f_oAppearance.Changed, AddressOf OnAppearanceChanged
            OnAppearanceChanged(Me, EventArgs.Empty)
        End Sub

        Public Property Caption As String
            Get
                Return f_oCaption.Text
            End Get
            Set(value As String)
                f_oCaption.Text = value
            End Set
        End Property

        Public Property Description As String
            Get
                Return f_oDescription.Text
            End Get
            Set(value As String)
                f_oDescription.Text = value
            End Set
        End Property

        ''' <summary>
        ''' WaitAnimationType and LookAndFeel are only stored: the panel always shows a WinForms
        ''' marquee bar, while DevExpress draws the chosen animation in the chosen skin.
        ''' </summary>
        Public Property WaitAnimationType As WaitingAnimatorType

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
                MyBase.BorderStyle = If(value = BorderStyles.NoBorder OrElse value = BorderStyles.Default, System.Windows.Forms.BorderStyle.None, System.Windows.Forms.BorderStyle.FixedSingle)
            End Set
        End Property

        Private Sub OnAppearanceChanged(sender As Object, e As EventArgs)
            f_oAppearance.ApplyTo(Me)
            f_oCaption.Font = New Font(Font, FontStyle.Bold)
            f_oCaption.Height = f_oCaption.Font.Height + 4
            f_oDescription.Height = Font.Height + 4
        End Sub

        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            OnAppearanceChanged(Me, e)
        End Sub
    End Class

End Namespace
