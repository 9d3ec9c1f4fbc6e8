Imports System.Drawing.Printing
Imports System.Windows.Forms

''' <summary>
''' What the printing tests share: a Macola company opened as a caller opens it, a document row,
''' the machine's default printer, and a driver for the modal windows the library opens.
''' </summary>
Public Module PrintingKit

    ''' <summary>Opens the company through ConnectionInfo for the desktop user "ann".</summary>
    Public Function Connect(ByVal sDatabase As String) As ConnectionInfo
        Dim oConnection As New ConnectionInfo
        oConnection.Parameters(TestDatabase.Server, sDatabase)
        Dim sErr As String = ""
        Assert.True(oConnection.OpenFenbenexConnection(False, sErr) = 0, sErr)
        oConnection.UserName = "ann"
        Return oConnection
    End Function

    ''' <summary>A wsDocuments row; the template is the attachment when given.</summary>
    Public Sub AddDocument(ByVal sDatabase As String, ByVal sDocType As String, ByVal sName As String, ByVal sFullPath As String,
                           Optional ByVal sAccessType As String = "P", Optional ByVal bEnabled As Boolean = True,
                           Optional ByVal iCopies As Integer = 1, Optional ByVal bPromptFor As Boolean = False,
                           Optional ByVal bCalcCarton As Boolean = False, Optional ByVal sTemplate As String = Nothing)
        TestDatabase.Exec(sDatabase, "insert into wsDocuments (DocType, DocumentName, FullPath, AccessType, Enabled, DocNumber, PromptFor, CalcCarton, attachment) " &
                          "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", sDocType, sName, sFullPath, sAccessType, bEnabled, iCopies, bPromptFor, bCalcCarton,
                          If(sTemplate Is Nothing, Nothing, CObj(System.Text.Encoding.ASCII.GetBytes(sTemplate))))
    End Sub

    ''' <summary>The machine's default printer (README: CUPS and its PDF printer).</summary>
    Public Function DefaultPrinter() As String
        Assert.True(PrinterSettings.InstalledPrinters.Count > 0, "No printer is installed: see the README")
        Return New PrinterSettings().PrinterName
    End Function

    ''' <summary>
    ''' Hands each window that becomes visible to the handler, which clicks or closes it, so that
    ''' ShowDialog returns. Dispose the result when the call is done.
    ''' </summary>
    Public Function Drive(ByVal oHandler As Action(Of Form)) As IDisposable
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms.Cast(Of Form).ToArray
                                        If oForm.Visible Then
                                            oTimer.Stop()
                                            oHandler(oForm)
                                            oTimer.Start()
                                            Return
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        Return oTimer
    End Function

    Public Function Find(ByVal oForm As Form, ByVal sName As String) As Control
        Return oForm.Controls.Find(sName, True)(0)
    End Function

    Public Sub Click(ByVal oForm As Form, ByVal sButton As String)
        CType(Find(oForm, sButton), Button).PerformClick()
    End Sub

End Module
