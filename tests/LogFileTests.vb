Imports System.IO
Imports System.Windows.Forms

' J32: log files in the Fenbenex folder of the user's application data: write, show (frmLogFile), delete.
Public Class LogFileTests
    Implements IDisposable

    ' The user's application data folder is a fresh one for each test.
    Private ReadOnly c_sFenbenexFolder As String = Path.GetDirectoryName(StartupKit.PrivateAgilityFolder())

    Public Sub Dispose() Implements IDisposable.Dispose
        StartupKit.SharedAppData()
    End Sub

    ''' <summary>Shows the log through oShow, records the window's caption and text, runs oDrive on it, closes it.</summary>
    Private Function Show(ByVal oShow As Func(Of Integer), ByVal oDrive As Action(Of Form), ByRef sSeen As String) As Integer
        Dim sText As String = Nothing
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType.Name = "frmLogFile")
                                    If oForm Is Nothing Then Return
                                    oTimer.Stop()
                                    Try
                                        sText = oForm.Text & "|" & oForm.Controls.Find("txtMainSql", True)(0).Text
                                        If oDrive IsNot Nothing Then oDrive(oForm)
                                    Finally
                                        If oForm.Visible Then oForm.Close()
                                    End Try
                                End Sub
        oTimer.Start()
        Dim iResult As Integer = oShow()
        oTimer.Stop()
        sSeen = sText
        Return iResult
    End Function

    <Fact>
    Public Sub WritesShowsAndDeletesALog()
        Dim oLog As New LogFile
        Dim sFile As String = Path.Combine(c_sFenbenexFolder, "Trx.log")
        Assert.Equal(0, oLog.WriteToLogFile("Trx.log", "first entry"))
        Assert.Equal(0, oLog.WriteToLogFile("Trx.log", "second entry"))
        Dim aLines() As String = File.ReadAllLines(sFile)
        Assert.Equal(2, aLines.Length)
        Assert.EndsWith(" first entry", aLines(0))
        Assert.EndsWith(" second entry", aLines(1))

        Dim sSeen As String = Nothing, sCopied As String = Nothing
        Assert.Equal(0, Show(Function() oLog.ShowLogFile("Trx.log", "Transactions"),
                             Sub(f)
                                 DirectCast(f.Controls.Find("cmdClipboard", True)(0), Button).PerformClick()
                                 sCopied = Clipboard.GetText()
                             End Sub, sSeen))
        Assert.Equal("Transactions|" & File.ReadAllText(sFile), sSeen)
        Assert.Equal(File.ReadAllText(sFile), sCopied)

        ' An empty log shows an empty window; a log that is not there is not shown.
        File.WriteAllText(Path.Combine(c_sFenbenexFolder, "Empty.log"), "")
        Assert.Equal(0, Show(Function() oLog.ShowLogFile("Empty.log"), Nothing, sSeen))
        Assert.Equal("Log File|", sSeen)
        Assert.Equal(-1, Show(Function() oLog.ShowLogFile("Missing.log"), Nothing, sSeen))
        Assert.Null(sSeen)

        Assert.Equal(0, oLog.DeleteLogFile("Trx.log"))
        Assert.False(File.Exists(sFile))
    End Sub

End Class
