''' <summary>
''' Shows a processing indicator titled by the caller, either at 60% opacity or fully opaque, owned
''' by a form obtained from the parent. The parameterised constructor uses late binding: it keeps
''' the parent's handle, binds sendInform to the parent's WhoAmI and runs it through the parent's
''' Invoke, and the returned object becomes the owner passed to Show. Any exception there is
''' swallowed, which leaves the owner Nothing. Load and Activated bring the form to the front.
''' </summary>
Public Class frmProcessing
    Private Sub frmProcessing_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Me.BringToFront()
    End Sub
    Private f_oTrxComm As New TrxCommon
    Private c_hParentHandle As IntPtr

    Private c_fParentForm As Object
    Private c_oHostingForm As Object
    Public Delegate Function Inform() As Object
    Public sendInform As Inform
    Public Sub ShowMe()
        Me.Opacity = 0.6
        Me.Show(c_oHostingForm)
        Me.Refresh()
    End Sub
    Public Sub ShowMeNoOpacity()
        Me.Opacity = 1
        Me.Show(c_oHostingForm)
        Me.Refresh()

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub New(ByVal ParentForm As Object, ByVal sTitle As String)


        Try

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.lblTitle.Text = sTitle
            c_hParentHandle = ParentForm.handle
            c_fParentForm = ParentForm

            sendInform = AddressOf c_fParentForm.WhoAmI
            c_oHostingForm = c_fParentForm.Invoke(sendInform)
        Catch ex As Exception

        End Try

    End Sub


    Private Sub frmProcessing_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.LookAndFeel.UseDefaultLookAndFeel = True
        Me.Activate()
        Me.BringToFront()

    End Sub
End Class
