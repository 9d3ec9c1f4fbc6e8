' Shows a busy indicator for a parent form in one of two modes chosen by the constructor. The
' one-argument constructor picks cursor mode, which only swaps the parent's cursor. The others run
' a BackgroundWorker that creates and shows a frmProcessing window and pumps messages until it is
' cancelled. Callers pair StartProcessing with StopIt: StopIt's CancelAsync ends the DoWork loop,
' which then closes the window. Title and width sit in fields that DoWork reads when it builds the
' window.
Imports System.ComponentModel

Public Class SpinAnimation

    Dim WithEvents spinner As New BackgroundWorker
    Delegate Sub ParentFormDelegate(ByVal Parent As Object)
    Public Delegate Sub SetTextCallback([text] As String)
    Dim c_oParent As ParentFormDelegate
    Dim c_hParentHandle As IntPtr
    Dim c_fParentForm 'as form
    Dim c_oHostingForm
    Public sendInform As Inform
    Public Delegate Function Inform() As Object

    Dim spinnerPosition As Integer = 25
    Dim spinWait As Integer = 25
    Dim c_sTitle As String = "Processing ..."
    Dim c_bIsRunning As Boolean = False
    ''' <summary>
    ''' This is created inside DoWork, so it stays Nothing until the worker has started, which is
    ''' why ChangeWidth and UpdateUI test for it.
    ''' </summary>
    Dim c_oSpinner As frmProcessing
    Dim c_bFormShowing As Boolean = False
    Dim c_iWidth As Integer = 0

    Dim f_bCusorMode As Boolean = False

    Public ReadOnly Property IsRunning As Boolean

        Get

            Return c_bIsRunning

        End Get

    End Property

    Private Function InitialiseBackgroundWorker() As BackgroundWorker

        Dim oBackgroundWorker As New System.ComponentModel.BackgroundWorker()

        oBackgroundWorker.WorkerSupportsCancellation = True

        oBackgroundWorker.WorkerReportsProgress = True
        oBackgroundWorker.WorkerSupportsCancellation = True

        While oBackgroundWorker.CancellationPending

            'Wait until cancelled is complete
        End While

        Return oBackgroundWorker

    End Function

    ''' <summary>
    ''' This only stores the title, which a window already shown does not pick up; UpdateUI changes
    ''' the shown text.
    ''' </summary>
    Sub ChangeText(sNewText As String)

        c_sTitle = sNewText

    End Sub

    Sub ChangeWidth(iNewWidth As Integer)

        c_iWidth = iNewWidth

        If c_oSpinner IsNot Nothing Then c_oSpinner.Width = iNewWidth

    End Sub

    Public Sub UpdateUI(sText As String)

        Try

            If c_oSpinner Is Nothing Then Exit Sub

            If c_oSpinner.lblTitle Is Nothing Then Exit Sub

            ' Off the form's thread, the method calls itself again through the form's Invoke, so
            ' the assignment below runs on the thread that owns the label. Any exception, such as
            ' one from a window already closed, is swallowed.
            If c_oSpinner.lblTitle.InvokeRequired Then

                Dim d As New SetTextCallback(AddressOf UpdateUI)

                c_oSpinner.Invoke(d, New Object() {[sText]})

            Else

                c_oSpinner.lblTitle.Text = sText

            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Sub StartProcessing()

        c_bIsRunning = True

        If f_bCusorMode Then

            If c_fParentForm Is Nothing Then

            Else

                c_fParentForm.Cursor = Cursors.WaitCursor

            End If

        Else

            ' Calling StartProcessing again while the worker is busy throws. In cursor mode a
            ' repeated call just sets the wait cursor again.
            If spinner.IsBusy <> True Then

                ' Start the asynchronous operation.
                spinner.RunWorkerAsync()

            Else

                Throw New InvalidOperationException("Cannot start spinner whilst spinner is already running")

            End If

        End If

    End Sub

    Private Sub spinner_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles spinner.DoWork

        spinner.WorkerSupportsCancellation = True
        spinner.WorkerReportsProgress = True

        c_oSpinner = New frmProcessing

        If c_iWidth <> 0 Then

            c_oSpinner.Width = c_iWidth

        End If

        c_oSpinner.StartPosition = FormStartPosition.CenterScreen
        c_oSpinner.Opacity = 1.0F
        c_oSpinner.TopMost = True

        ' The title is trimmed and copied once, when the window is built; the constructors have
        ' already replaced a blank title with the default "Processing ...".
        c_oSpinner.lblTitle.Description = c_sTitle.Trim

        Try

            If c_oHostingForm Is Nothing Then
                c_oSpinner.Show()
            Else
                c_oSpinner.Show(c_oHostingForm)
            End If

            ' TopMost is raised and then dropped after one DoEvents, so the window comes to the
            ' front once without staying above other windows.
            c_oSpinner.BringToFront()
            c_oSpinner.TopMost = True
            Application.DoEvents()
            c_oSpinner.TopMost = False

            ' This loop keeps the window painted on the worker thread and ends only when StopIt
            ' calls CancelAsync.
            While spinner.CancellationPending <> True

                System.Windows.Forms.Application.DoEvents()

            End While

            c_oSpinner.Close()

        Catch ex As Exception

        End Try

    End Sub

    Public Sub spinner_ProgressChanged(ByVal sender As Object, _
       ByVal e As ProgressChangedEventArgs) _
  Handles spinner.ProgressChanged

        c_oSpinner.lblTitle.Text = c_sTitle.Trim

        If e.ProgressPercentage = 100 Then

        End If

    End Sub

    ''' <summary>
    ''' In cursor mode, leaves the cursor alone when the parent form is missing.
    ''' </summary>
    Public Sub StopIt()

        Try

            If c_fParentForm Is Nothing AndAlso f_bCusorMode Then

            Else

                If f_bCusorMode Then

                    c_fParentForm.Cursor = Cursors.Default

                Else

                    If spinner Is Nothing Then Exit Sub
                    spinner.WorkerSupportsCancellation = True
                    ' CancelAsync only sets CancellationPending; the window closes when the DoWork
                    ' loop next checks that flag.
                    spinner.CancelAsync()

                End If

            End If

            c_bIsRunning = False

        Catch ex As Exception

            'Catch the fact that cancelling a thread that has already been canceled throws an exception
        End Try

    End Sub

    Private Sub spinner_RunWorkerCompleted(
                                        ByVal sender As Object,
                                        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) _
                                        Handles spinner.RunWorkerCompleted

    End Sub

    ''' <summary>
    ''' This is the cursor-mode constructor. ParentForm is untyped, so handle, WhoAmI and Invoke are
    ''' resolved at run time. If any of them fails, the exception is swallowed and the later fields
    ''' keep their defaults, such as having no owner form.
    ''' </summary>
    Public Sub New(ParentForm)

        Try


            f_bCusorMode = True

            c_hParentHandle = ParentForm.handle
            c_fParentForm = ParentForm

            Me.sendInform = AddressOf c_fParentForm.WhoAmI
            ' Invoke runs WhoAmI on the parent's UI thread, and its result is the owner that
            ' DoWork passes to Show.
            c_oHostingForm = c_fParentForm.Invoke(Me.sendInform)



        Catch ex As Exception

        End Try

    End Sub

    Public Sub New(ParentForm As Object, sTitle As String)


        Try

            f_bCusorMode = False

            If sTitle.Trim <> "" Then

                c_sTitle = sTitle

            End If

            c_hParentHandle = ParentForm.handle
            c_fParentForm = ParentForm

            Me.sendInform = AddressOf c_fParentForm.WhoAmI
            c_oHostingForm = c_fParentForm.Invoke(Me.sendInform)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' A width of 0 keeps the form's own width, because DoWork applies only a non-zero value.
    ''' </summary>
    Public Sub New(ParentForm As Object, sTitle As String, iWidth As Integer)

        Try

            f_bCusorMode = False

            c_iWidth = iWidth

            If sTitle.Trim <> "" Then

                c_sTitle = sTitle

            End If

            c_hParentHandle = ParentForm.handle
            c_fParentForm = ParentForm

            Me.sendInform = AddressOf c_fParentForm.WhoAmI
            c_oHostingForm = c_fParentForm.Invoke(Me.sendInform)

        Catch ex As Exception

        End Try

    End Sub

End Class
