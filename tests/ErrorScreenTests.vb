Imports System.Windows.Forms

' J31: the error dialog (ConnectionInfo.ShowErrorScreen -> frmErrorMessage) with its Detail, Copy and Close.
Public Class ErrorScreenTests

    ''' <summary>Runs oDrive on the dialog once it shows, then closes it if oDrive did not.</summary>
    Private Sub WhenShown(ByVal oDrive As Action(Of Form))
        ' A WinForms Timer ticks on the UI thread, so it keeps firing while ShowErrorScreen's
        ' modal dialog runs its message loop and can reach the dialog.
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "frmErrorMessage")
                                    If oForm Is Nothing Then Return
                                    ' The timer is stopped before oDrive runs, so the dialog is
                                    ' driven only once.
                                    oTimer.Stop()
                                    Try
                                        oDrive(oForm)
                                    Finally
                                        ' Closing the dialog lets the blocked ShowErrorScreen call
                                        ' return, even when oDrive throws.
                                        If oForm.Visible Then oForm.Close()
                                    End Try
                                End Sub
        oTimer.Start()
    End Sub

    Private Function Find(ByVal oForm As Form, ByVal sName As String) As Control
        ' The True argument searches nested containers as well; index 0 throws if no control has
        ' the name, which fails the test.
        Return oForm.Controls.Find(sName, True)(0)
    End Function

    <Fact>
    Public Sub ShowsTheSessionsErrorWithDetailCopyAndClose()
        TestDatabase.EnsureCatalog()
        If CInt(TestDatabase.Scalar("master", "select count(*) from master..sysdatabases where name = 'MacNoSecurity'")) = 0 Then
            TestDatabase.Exec("master", "CREATE DATABASE [MacNoSecurity]")
        End If
        Dim ci As New ConnectionInfo
        Dim sErr As String = ""
        ci.Parameters(TestDatabase.Server, "MacNoSecurity")
        ' On this empty database the open returns -5 and leaves its technical message in sErr,
        ' which the dialog then shows.
        Assert.Equal(-5, ci.OpenFenbenexConnection(False, sErr))

        Dim sSeen As String = "", iCollapsed As Integer, iExpanded As Integer, sDetail As String = "", sCopied As String = "", eResult As DialogResult
        ' The handler is armed before ShowErrorScreen, because that call does not return until the
        ' dialog closes.
        WhenShown(Sub(f)
                      sSeen = f.Text & "|" & Find(f, "lblErrorMessage").Text & "|" & Find(f, "lblHelpMessageText").Text.Trim & "|" & Find(f, "hyperHelp").Text
                      iCollapsed = f.Height
                      DirectCast(Find(f, "cmdDetail"), Button).PerformClick()
                      iExpanded = f.Height
                      sDetail = Find(f, "txtErrorDetail").Text
                      DirectCast(Find(f, "cmdCopy"), Button).PerformClick()
                      sCopied = Clipboard.GetText()
                      DirectCast(Find(f, "cmdCancel"), Button).PerformClick()
                      eResult = f.DialogResult
                  End Sub)
        ci.ShowErrorScreen(sErr, "Open failed")

        ' The caption is ShowErrorScreen's second argument. The label, help text and link come
        ' from the session's error object after the failed open.
        Assert.Equal("Open failed|Unable to connect to database:MacNoSecurity|Please open FenbeNex Product Updater and click Tools -> Update FenbeNex Security|" & ci.ErrorObject.HyperTextHelp, sSeen)
        Assert.Equal(310, iCollapsed)
        Assert.Equal(429, iExpanded)
        Assert.StartsWith("Technical message:" & sErr, sDetail)
        Assert.Contains("Error Code:-5", sDetail)
        ' Copy puts the user message, a line break and then the whole detail text on the
        ' clipboard.
        Assert.Equal("Unable to connect to database:MacNoSecurity" & vbCrLf & sDetail, sCopied)
        Assert.Equal(DialogResult.Cancel, eResult)
    End Sub

    <Fact>
    Public Sub ATechnicalMessageAloneHasNoDetailOrHelp()
        Dim ci As New ConnectionInfo
        Dim sSeen As String = "", iHeight As Integer
        WhenShown(Sub(f)
                      sSeen = Find(f, "lblErrorMessage").Text & "|" & Find(f, "cmdDetail").Visible & "|" & Find(f, "pnlHelpRef").Visible
                      iHeight = f.Height
                  End Sub)
        ' Given only a technical text, the dialog shows it as the main message and hides Detail
        ' and the help panel, so it stays shorter than the 310 seen above.
        ci.ShowErrorScreen("Only a technical text")
        Assert.Equal("Only a technical text|False|False", sSeen)
        Assert.InRange(iHeight, 280, 300)
    End Sub

End Class
