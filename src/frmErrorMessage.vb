''' <summary>
''' Shows an error to the user in a DevExpress form that opens collapsed with the main message,
''' optional help text and an optional help link, and can grow to reveal a detail box. The caller
''' must call SetErrorObjectValues, which fills the labels and builds the detail text from the error
''' object and sets the starting height. The Detail button handler then enlarges the form, allowing
''' for a hidden help panel in the same way the setup shrank it. On load the application skin is
''' applied, and the Copy button puts the message and details on the clipboard.
''' </summary>
Public Class frmErrorMessage
    Inherits DevExpress.XtraEditors.XtraForm


    Dim f_sSkinName As String = ""
    ''' <summary>
    ''' Used only to look up the application skin name in SetColorStyle.
    ''' </summary>
    Dim f_oTrxComm As New TrxCommon
    ''' <summary>
    ''' Form heights: the collapsed size hides the detail box, the expanded size shows it.
    ''' </summary>
    Private Const f_iEXPANDED_HEIGHT As Int16 = 429
    Private Const f_iCOLLAPSED_HEIGHT As Int16 = 310

    Dim f_oErrorObject As FenbenexErrorObject = New FenbenexErrorObject()


    ''' <summary>
    ''' The parameter shares the field's name, so every use in this method refers to the passed
    ''' object and the field stays untouched.
    ''' </summary>
    Public Sub SetErrorObjectValues(ByVal bShowFenbenexLogo As Boolean, ByVal f_oErrorObject As FenbenexErrorObject, ByVal sTechnicalErrMsg As String)
        ' Resets to the collapsed size first, so the help-panel shrink below always starts from
        ' 310.
        Me.Height = f_iCOLLAPSED_HEIGHT

        Dim bShowDetailButtonFlag As Boolean = False

        'First display the error message
        If (f_oErrorObject.UserFriendlyErrorMessage.Trim() = "") Then
            ' With no friendly text, the technical message becomes the main message.
            lblErrorMessage.Text = sTechnicalErrMsg
        Else
            lblErrorMessage.Text = f_oErrorObject.UserFriendlyErrorMessage
        End If

        'second display the Help Message
        If (f_oErrorObject.HelpMessage.Trim() <> "") Then
            ' Appended rather than assigned, so any text already in the label is kept.
            lblHelpMessageText.Text += f_oErrorObject.HelpMessage + vbCrLf
        Else
            lblHelpMessageText.Visible = False
            lblHelpMsg.Visible = False
        End If

        'third display the Hyperlink Help Reference
        If (f_oErrorObject.HyperTextHelp.Trim() <> "") Then
            hyperHelp.Text = f_oErrorObject.HyperTextHelp
        Else
            pnlHelpRef.Visible = False
            ' Removes the hidden panel's space less 3; a 40-pixel panel gives 310 - 40 + 3 = 273.
            Me.Height = (Me.Height - pnlHelpRef.Height) + 3
        End If

        'Explicitily have to the technical message populated calling 'code.' As a programmer, if I make 
        'code call raise error then I expect that I any way is not using to in my buisness logic. I am going
        'to use as the one passed.
        'Note, this will also overwriting the one set by raise error call
        f_oErrorObject.TechnicalErrorMessage = sTechnicalErrMsg

        'Associate Error Object and Message 
        PictureEdit1.Visible = bShowFenbenexLogo

        'Deciding flag for showing details
        If (f_oErrorObject.TechnicalErrorMessage.Trim() <> "") Then
            If (f_oErrorObject.UserFriendlyErrorMessage.Trim() <> "") Then
                bShowDetailButtonFlag = True
            End If

            ' Each section is appended in the order of the checks below, and a second call on the
            ' same form would add them again.
            txtErrorDetail.Text += "Technical message:" + f_oErrorObject.TechnicalErrorMessage + vbCrLf
            txtErrorDetail.Text += vbCrLf


        End If

        If (f_oErrorObject.ExtraInformation.Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Additional information:" + f_oErrorObject.ExtraInformation + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.ObjectName.Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Object:" + f_oErrorObject.ObjectName + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.Procedure.Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Procedure:" + f_oErrorObject.Procedure + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.ReturnErrorCode().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Error Code:" + f_oErrorObject.ReturnErrorCode().ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.ReturnErrorPoint().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Error Point:" + f_oErrorObject.ReturnErrorPoint().ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.ItemNumber.ToString().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Item Number:" + f_oErrorObject.ItemNumber.ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.Location.ToString().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Location:" + f_oErrorObject.Location.ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.BinNumber.ToString().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Bin Number:" + f_oErrorObject.BinNumber.ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.SerialLot.ToString().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Serial/Lot Number:" + f_oErrorObject.SerialLot.ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.OrderNo.ToString().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Order Number:" + f_oErrorObject.OrderNo.ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        If (f_oErrorObject.ReturnQuantity().Trim() <> "") Then
            bShowDetailButtonFlag = True
            txtErrorDetail.Text += "Quantity:" + f_oErrorObject.ReturnQuantity().ToString() + vbCrLf
            txtErrorDetail.Text += vbCrLf
        End If

        ' The Detail button stays only when at least one section besides a lone technical message
        ' was added.
        If (bShowDetailButtonFlag = False) Then
            cmdDetail.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Reads the skin name once and applies it to the form and to DefaultLookAndFeel1; turning off
    ''' the default look and feel lets the form's own skin name take effect.
    ''' </summary>
    Private Function SetColorStyle() As String

        Dim sSkinStyle As String
        sSkinStyle = f_oTrxComm.ReturnApplicationSkinStyle()
        f_sSkinName = sSkinStyle
        Me.LookAndFeel.SkinName = f_sSkinName
        Me.LookAndFeel.UseDefaultLookAndFeel = False

        Me.DefaultLookAndFeel1.LookAndFeel.SkinName = f_sSkinName


        Return sSkinStyle


    End Function
    Private Sub cmdDetail_Click(sender As Object, e As EventArgs) Handles cmdDetail.Click
        If pnlHelpRef.Visible = True Then
            Me.Height = f_iEXPANDED_HEIGHT
        Else
            Me.Height = f_iEXPANDED_HEIGHT - pnlHelpRef.Height + 3
        End If
    End Sub

    Private Sub frmErrorMessage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The returned skin name is not used here.
        SetColorStyle()
    End Sub

    Private Sub cmdCopy_Click(sender As Object, e As EventArgs) Handles cmdCopy.Click

        My.Computer.Clipboard.Clear()

        Dim i_Counter As Int16 = 0

        Dim sCopyString As String


        ' The line break keeps the copied text non-empty even when both parts are blank.
        sCopyString = lblErrorMessage.Text.Trim + vbCrLf

        sCopyString = sCopyString + txtErrorDetail.Text
        My.Computer.Clipboard.SetText(sCopyString)

    End Sub

    Private Sub pnlBottom_Paint(sender As Object, e As PaintEventArgs) Handles pnlBottom.Paint

    End Sub
End Class
