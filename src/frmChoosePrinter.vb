' Shows a dialog where the user picks an installed printer or, when allowed, on-screen output, and
' reports the choice through read-only properties after it closes. Load fills the output combo
' with Printer always first and Screen optional, then fills the printer list and preselects the
' system default. Picking a non-printer output clears and disables the printer list, and picking
' Printer re-enables it. OK and double-click record the choice through PrinterSelected, and Cancel
' clears it. Callers set AllowPrintToScreen and DocumentPrintingMode before showing the dialog and
' read SelectedPrinter, SelectedOutputChoice and SelectedChoiceToBeSaved afterwards.
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports DevExpress.XtraTreeList
Imports DevExpress.Utils
Imports DevExpress.XtraTreeList.Nodes
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Printing

Public Class frmChoosePrinter
    ''' <summary>
    ''' An empty value means no choice was recorded, either after Cancel or when the printer list is
    ''' empty.
    ''' </summary>
    Private f_sSelectedPrinter As String = ""
    Private f_bAllowPrintToScreen As Boolean = True
    Private f_bDocumentPrintingMode As Boolean = False

    ''' <summary>
    ''' Both branches uncheck Remember, but when this is True the Load handler checks it again, so
    ''' in document mode the dialog opens with Remember checked.
    ''' </summary>
    Public WriteOnly Property DocumentPrintingMode() As Boolean
        Set(ByVal value As Boolean)
            f_bDocumentPrintingMode = value
            If f_bDocumentPrintingMode = True Then
                Me.grpDocumentInfo.Visible = True
                chkRemember.Checked = False
            Else
                Me.grpDocumentInfo.Visible = False
                icbOutput.SelectedIndex = 0
                chkRemember.Checked = False
            End If
        End Set
    End Property

    Public ReadOnly Property SelectedPrinter() As String
        Get
            Return f_sSelectedPrinter
        End Get
    End Property


    ''' <summary>
    ''' Returns the Value of the chosen combo item, which is either "PRINT TO PRINTER" or "PRINT TO
    ''' SCREEN".
    ''' </summary>
    Public ReadOnly Property SelectedOutputChoice() As String
        Get
            Dim oRow As ImageComboBoxItem = CType(Me.icbOutput.SelectedItem, ImageComboBoxItem)
            Return oRow.Value.ToString
        End Get
    End Property

    Public ReadOnly Property SelectedChoiceToBeSaved() As Boolean
        Get
            Return chkRemember.Checked
        End Get
    End Property

    Public WriteOnly Property AllowPrintToScreen() As Boolean
        Set(ByVal value As Boolean)
            f_bAllowPrintToScreen = value
            ' Before Load the list is empty and Load reads the flag itself.
            If icbOutput.Properties.Items.Count > 0 Then
                LoadOutputOptions(f_bAllowPrintToScreen)
            End If
        End Set
    End Property

    Private Sub frmChoosePrinter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadOutputOptions(f_bAllowPrintToScreen)
        LoadPrinterList()

        If f_bDocumentPrintingMode = True Then
            chkRemember.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Printer is always added at index 0, so the final SelectedIndex = 0 always selects Printer.
    ''' Each rebuild therefore discards any earlier output choice.
    ''' </summary>
    Private Sub LoadOutputOptions(ByVal bIncludePrintToScreen As Boolean)
        icbOutput.Properties.Items.Clear()


        Dim oItem As New ImageComboBoxItem
        oItem.Description = "Printer"
        oItem.Value = "PRINT TO PRINTER"

        icbOutput.Properties.Items.Add(oItem)


        If bIncludePrintToScreen = True Then
            oItem = New ImageComboBoxItem
            oItem.Description = "Screen"
            oItem.Value = "PRINT TO SCREEN"

            icbOutput.Properties.Items.Add(oItem)
        End If

        icbOutput.SelectedIndex = 0
    End Sub

    Private Sub LoadPrinterList()
        ' Progress marker that records the last step reached. The error message reports it so a
        ' failure can be located, for example 2.2 means adding a list item failed.
        Dim iSelPos As Double = 0.0
        Dim oEx As Exception

        lvPrinters.Items.Clear()

        iSelPos = 1.0

        Try
            Dim oPD As New System.Drawing.Printing.PrintDocument
            Dim sPrinter As String = ""
            Dim sDefault As String = ""

            Dim oNode As System.Windows.Forms.ListViewItem

            ' A failure reading the default printer is swallowed so the list still loads. In that
            ' case no printer gets the default image.
            Try
                iSelPos = 1.1
                sDefault = oPD.PrinterSettings.PrinterName
            Catch oEx
                iSelPos = 1.2
            End Try

            iSelPos = 2.0
            For Each sPrinter In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                iSelPos = 2.1
                oNode = New ListViewItem
                iSelPos = 2.2
                oNode = lvPrinters.Items.Add(sPrinter)

                iSelPos = 2.3
                ' The comparison ignores case and surrounding spaces, so " Office Laser " matches
                ' "office laser". The matching printer gets image 1 and is preselected, while
                ' every other printer gets image 0.
                If sPrinter.Trim.ToUpper = sDefault.Trim.ToUpper Then
                    '  Remember what we picked
                    iSelPos = 2.4
                    oNode.ImageIndex = 1
                    iSelPos = 2.5
                    oNode.Selected = True
                    iSelPos = 2.6
                Else
                    iSelPos = 2.7
                    oNode.ImageIndex = 0
                    iSelPos = 2.8
                End If

                iSelPos = 2.9
            Next
            iSelPos = 2.9

        Catch ex As Exception
            XtraMessageBox.Show("Failed loading printer list:" & ex.Message & vbCrLf & "Error point:" & iSelPos.ToString, "Fenbenex", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try
    End Sub

    ''' <summary>
    ''' With no printers, any earlier value is reset to empty.
    ''' </summary>
    Private Sub PrinterSelected()
        If lvPrinters.Items.Count = 0 Then
            f_sSelectedPrinter = ""
            Return
        End If

        Dim oSelCollection As System.Windows.Forms.ListView.SelectedListViewItemCollection = lvPrinters.SelectedItems

        Dim oRow As ImageComboBoxItem = CType(Me.icbOutput.SelectedItem, ImageComboBoxItem)

        ' For screen output the marker "PRINT TO SCREEN" is stored as the printer name, so callers
        ' can branch on SelectedPrinter alone.
        If oRow.Value = "PRINT TO SCREEN" Then
            f_sSelectedPrinter = "PRINT TO SCREEN"
        Else

            Dim oNewItem As System.Windows.Forms.ListViewItem
            ' Only the first selected printer is taken. If nothing is selected, the field keeps
            ' its earlier value.
            For Each oNewItem In oSelCollection
                f_sSelectedPrinter = oNewItem.Text
                Exit For
            Next
        End If
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        PrinterSelected()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        f_sSelectedPrinter = ""
    End Sub

    ''' <summary>
    ''' A double-click records the choice and closes the dialog with OK in one step.
    ''' </summary>
    Private Sub lvPrinters_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvPrinters.DoubleClick
        PrinterSelected()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub icbOutput_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles icbOutput.SelectedIndexChanged
        Dim oRow As ImageComboBoxItem = CType(Me.icbOutput.SelectedItem, ImageComboBoxItem)

        ' Any value other than Printer clears the selection and locks the list, so no printer
        ' appears chosen while output goes elsewhere.
        If oRow.Value <> "PRINT TO PRINTER" Then

            Dim oSelCollection As System.Windows.Forms.ListView.SelectedListViewItemCollection = lvPrinters.SelectedItems

            Dim oNewItem As System.Windows.Forms.ListViewItem
            For Each oNewItem In oSelCollection
                oNewItem.Selected = False
            Next

            lvPrinters.Enabled = False
        Else
            lvPrinters.Enabled = True
            ' Switching back selects the first printer in the list, not the system default that
            ' Load preselected.
            If lvPrinters.Items.Count > 0 Then
                lvPrinters.Items(0).Selected = True
            End If
        End If
    End Sub

    Private Sub PanelControl1_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles PanelControl1.Paint

    End Sub
End Class
