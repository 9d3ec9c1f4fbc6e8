''' <summary>
''' Wraps one frmStatus progress window: Owner, if set beforehand, parents it in ShowStatusForm,
''' which also sets caption and bar range; IncrementStatus advances the bar by its step and repaints
''' at once; Close closes and disposes the form, so this instance can't show it again.
''' </summary>
Public Class StatusForm

	Private c_fStatus As New frmStatus
	Private c_oOwner As System.Windows.Forms.IWin32Window

	Public WriteOnly Property Owner() As System.Windows.Forms.IWin32Window
		Set(ByVal Value As System.Windows.Forms.IWin32Window)
			c_oOwner = Value
		End Set
	End Property

	Public Sub ShowStatusForm(ByVal sCaptionText As String, ByVal iMinValue As Short, ByVal iMaxValue As Short)
		If Not c_oOwner Is Nothing Then
			c_fStatus.Show(c_oOwner)
		Else
			c_fStatus.Show()
		End If
		c_fStatus.lblMessage.Text = sCaptionText
        c_fStatus.pbMain.Properties.Minimum = iMinValue
        c_fStatus.pbMain.Properties.Maximum = iMaxValue
		c_fStatus.Refresh()
	End Sub

    Public Sub IncrementStatus()
        c_fStatus.pbMain.PerformStep()
        c_fStatus.lblMessage.Refresh()
        c_fStatus.pbMain.Refresh()
        c_fStatus.Refresh()
    End Sub

    Public Sub Close()
        c_fStatus.Close()
        c_fStatus.Dispose()
    End Sub
End Class
