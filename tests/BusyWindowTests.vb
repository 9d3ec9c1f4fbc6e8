Imports System.Threading
Imports System.Windows.Forms

' J37: the busy window (SpinAnimation -> frmProcessing) and the progress window (StatusForm -> frmStatus).
Public Class BusyWindowTests

    ''' <summary>An add-on's form: SpinAnimation asks it through WhoAmI which form owns the busy window.</summary>
    Public Class HostForm
        Inherits Form

        ''' <summary>
        ''' WhoAmI returns the instance itself, so the Assert.Same on the busy window's Owner can
        ''' only pass if SpinAnimation used what this method returned.
        ''' </summary>
        Public Function WhoAmI() As Object
            Return Me
        End Function
    End Class

    Private Function OpenForm(ByVal sTypeName As String) As Form
        ' The busy and status windows are created inside SpinAnimation and StatusForm, so the test
        ' has no reference to them and finds them by runtime type name; it returns Nothing when no
        ' such form is open.
        Return StartupKit.OpenForms().FirstOrDefault(Function(f) f.GetType.Name = sTypeName)
    End Function

    ''' <summary>Waits (pumping this thread's messages) up to 5 s for the condition.</summary>
    Private Function WaitFor(ByVal oCondition As Func(Of Boolean)) As Boolean
        ' 100 rounds with a 50 ms sleep give the five-second limit; DoEvents runs before each
        ' check so that pending show and close messages are handled first.
        For i As Integer = 1 To 100
            Application.DoEvents()
            If oCondition() Then Return True
            Thread.Sleep(50)
        Next
        ' Returning False instead of throwing lets the caller's Assert.True report the timeout.
        Return False
    End Function

    <Fact>
    Public Sub SpinnerShowsOverItsHostUntilStopped()
        Using oHost As New HostForm With {.Text = "Host"}
            oHost.Show()
            Dim oSpin As New SpinAnimation(oHost, "Loading items", 400)
            oSpin.StartProcessing()
            Try
                ' The wait also requires a non-null Owner, so the Assert.Same below does not read
                ' Owner before it has been set.
                Assert.True(WaitFor(Function() OpenForm("frmProcessing") IsNot Nothing AndAlso OpenForm("frmProcessing").Owner IsNot Nothing))
                Dim oBusy As Form = OpenForm("frmProcessing")
                Assert.Same(oHost, oBusy.Owner)
                ' 400 is the width passed to the constructor.
                Assert.Equal(400, oBusy.Width)
                ' CObj makes the Description lookup late-bound, so the test reads it without
                ' naming the label's type.
                Assert.Equal("Loading items", CObj(oBusy.Controls.Find("lblTitle", True)(0)).Description)
                Assert.True(oSpin.IsRunning)
            Finally
                ' StopIt sits in Finally so that a failed assertion does not leave the busy window
                ' open for the tests that follow.
                oSpin.StopIt()
            End Try
            ' The window closes asynchronously, so the test waits for it to leave the open-forms
            ' list before checking IsRunning.
            Assert.True(WaitFor(Function() OpenForm("frmProcessing") Is Nothing))
            Assert.False(oSpin.IsRunning)

            ' With the parent alone it is a wait cursor on the parent.
            Dim oCursor As New SpinAnimation(oHost)
            oCursor.StartProcessing()
            ' This check runs with no WaitFor: in the cursor-only mode, StartProcessing and StopIt
            ' change the host's cursor before they return.
            Assert.Same(Cursors.WaitCursor, oHost.Cursor)
            oCursor.StopIt()
            Assert.Same(Cursors.Default, oHost.Cursor)
            Assert.False(oCursor.IsRunning)
        End Using
    End Sub

    <Fact>
    Public Sub SpinnerWithoutAParentFormStillCloses()
        ' With a Nothing parent the busy window still opens, only without an owner, and StopIt
        ' must still be able to close it.
        Dim oSpin As New SpinAnimation(Nothing, "Loading items")
        oSpin.StartProcessing()
        Try
            Assert.True(WaitFor(Function() OpenForm("frmProcessing") IsNot Nothing))
        Finally
            oSpin.StopIt()
        End Try
        Assert.True(WaitFor(Function() OpenForm("frmProcessing") Is Nothing))
    End Sub

    <Fact>
    Public Sub StatusFormStepsItsBar()
        Using oHost As New HostForm With {.Text = "Host"}
            oHost.Show()
            Dim oStatus As New StatusForm
            oStatus.Owner = oHost
            ' The window starts at 0 with a maximum of 4; each IncrementStatus adds one, so after
            ' the two calls below the bar shows 2 of 4.
            oStatus.ShowStatusForm("Copying files", 0, 4)
            oStatus.IncrementStatus()
            oStatus.IncrementStatus()
            ' The form is read right after the calls with no WaitFor, so the title, the bar and
            ' the owner are already set when the calls return.
            Dim oForm As Form = OpenForm("frmStatus")
            Dim oBar As ProgressBar = DirectCast(oForm.Controls.Find("pbMain", True)(0), ProgressBar)
            Assert.Equal("Copying files", oForm.Controls.Find("lblMessage", True)(0).Text)
            Assert.Equal({2, 4}, {oBar.Value, oBar.Maximum})
            ' The Owner set on StatusForm before ShowStatusForm is passed on to the frmStatus
            ' window.
            Assert.Same(oHost, oForm.Owner)
            oStatus.Close()
            ' Close disposes the window rather than only hiding it.
            Assert.True(oForm.IsDisposed)
        End Using
    End Sub

End Class
