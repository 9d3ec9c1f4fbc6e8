' Records transaction audit lines in an audit window that is created on first use, with every
' logging call gated by an on/off flag. Constructors set that flag from an argument, from a
' per-user registry value, or from both. The first logging call creates the window, titles it and
' shows it unless silent mode is on. Later calls reuse the window until ShutDownAuditWindow closes
' and disposes it. BuildStatusMessage works on its own, filling bracketed field placeholders in a
' message from a DataRow.
Imports System.Data.SqlClient

Public Class TrxTrace
    Dim c_fAudit As frmTrxAudit
    ''' <summary>
    ''' When False, the logging and show calls return without creating or touching the window.
    ''' </summary>
    Private c_bDoAuditTrail As Boolean = False
    Private c_sAuditTitle As String = "Transaction Audit List"
    ''' <summary>
    ''' When True the window is built but not shown, so lines accumulate until ShowTrxAuditForm is
    ''' called.
    ''' </summary>
    Private c_bSilentMode As Boolean = False

    Public Sub ShutDownAuditWindow()

        If Not c_fAudit Is Nothing Then
            c_fAudit.Close()
            c_fAudit.Dispose()
            c_fAudit = Nothing
        End If
    End Sub
    Public Sub ShowTrxAuditForm()
        If Not c_bDoAuditTrail Then Exit Sub
        ' Does nothing until a logging call has created the window.
        If Not c_fAudit Is Nothing Then c_fAudit.Show()
    End Sub

    Public WriteOnly Property DoAuditTrailOrderRide() As Boolean
        Set(ByVal Value As Boolean)
            c_bDoAuditTrail = Value
        End Set

    End Property

    Public Sub AddStartUpValues(ByVal sQueryName As String, ByVal dtResults As DataTable)
        If Not c_bDoAuditTrail Then Exit Sub
        If c_fAudit Is Nothing Then
            c_fAudit = New frmTrxAudit
            c_fAudit.lblListName.Text = c_sAuditTitle
            If c_bSilentMode = False Then c_fAudit.Show()
        End If
        ' Each call replaces the startup grid's data and the second tab's caption rather than
        ' adding to them.
        c_fAudit.XtraTabControl1.TabPages(1).PageVisible = True
        c_fAudit.XtraTabControl1.TabPages(1).Text = sQueryName
        c_fAudit.vgStartup.DataSource = dtResults
    End Sub

    Sub AddTextToAudit(ByVal iIndentLevel As Short, ByVal enunImagetype As Fenbenex.AllSystem.frmTrxAudit.AuditImageType, ByVal sText As String, ByVal oSqlCommandObj As SqlCommand)
        If Not c_bDoAuditTrail Then Exit Sub
        If c_fAudit Is Nothing Then
            c_fAudit = New frmTrxAudit
            c_fAudit.lblListName.Text = c_sAuditTitle
            If c_bSilentMode = False Then c_fAudit.Show()
        End If
        ' Indents with leading spaces, e.g. "Insert" at level 2 becomes "  Insert".
        sText = sText.PadLeft(sText.Length + iIndentLevel, " "c)
        c_fAudit.AddAuditLine(enunImagetype, sText, oSqlCommandObj)
    End Sub

    Sub AddTextToAudit(ByVal iIndentLevel As Short, ByVal enunImagetype As Fenbenex.AllSystem.frmTrxAudit.AuditImageType, ByVal sText As String)
        If Not c_bDoAuditTrail Then Exit Sub
        If c_fAudit Is Nothing Then
            c_fAudit = New frmTrxAudit
            c_fAudit.lblListName.Text = c_sAuditTitle
            If c_bSilentMode = False Then c_fAudit.Show()
        End If
        sText = sText.PadLeft(sText.Length + iIndentLevel, " "c)
        c_fAudit.AddAuditLine(enunImagetype, sText)
    End Sub

    Private Sub GetRegistryValues()
        Try
            Dim catRegFunc As New RegistryFunctions

            ' Any failure is swallowed, leaving the flag at the value the constructor set.
            c_bDoAuditTrail = catRegFunc.RegValue(Microsoft.Win32.RegistryHive.CurrentUser, "SOFTWARE\Fenbenex\Agility", "ShowTrxAudit", False, False, "")
        Catch ex As Exception
            '-- Do Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each [FieldName] in sRawMessage with the trimmed value of that column from
    ''' drCurrentDataRow and returns the text through sRtnNewStatusMsg; the Integer result is zero
    ''' on every path.
    ''' </summary>
    Public Function BuildStatusMessage(ByVal sRawMessage As String, ByVal drCurrentDataRow As DataRow, ByRef sRtnNewStatusMsg As String) As Integer

        Dim iRtn As Integer
        Dim iLoopCount As Short = 0
        Dim bFound As Boolean = True
        Dim If_Start As Short = -1
        Dim If_End As Short = -1
        Dim sFieldName As String = ""
        Dim sFieldValue As String = ""

        sRtnNewStatusMsg = ""
        Try
            If sRawMessage.Trim = "" Then Return iRtn
            ' At most 26 passes. Only the first "[" is ever found, so a name that is not a column,
            ' or a "]" before the "[", makes every later pass hit the same spot; that placeholder
            ' and any after it stay unreplaced.
            Do While bFound = True And iLoopCount <= 25
                iLoopCount = iLoopCount + 1S
                If_Start = InStr(sRawMessage, "[")
                If If_Start > 0 Then
                    bFound = True
                Else
                    bFound = False
                End If

                If bFound = True Then
                    If_End = InStr(sRawMessage, "]")
                    If If_End > If_Start Then
                        ' InStr is 1-based and Substring 0-based: for "Qty [Amt] ok", If_Start=5
                        ' and If_End=9, so Substring(5, 3) gives "Amt".
                        sFieldName = sRawMessage.Substring(If_Start, If_End - (If_Start + 1))
                        If drCurrentDataRow.Table.Columns.Contains(sFieldName) Then
                            sFieldValue = drCurrentDataRow.Item(sFieldName).ToString
                            Try
                                ' For the same text with Amt=10, this gives "Qty " & "10" & " ok".
                                sRtnNewStatusMsg = sRawMessage.Substring(0, If_Start - 1) & sFieldValue.Trim & sRawMessage.Substring(If_End, sRawMessage.Length - If_End)
                                sRawMessage = sRtnNewStatusMsg
                            Catch ex As Exception
                            End Try

                        End If
                    End If
                End If
            Loop
        Catch ex As Exception
            ' Any outer failure, such as a Nothing row, blanks the result.
            sRtnNewStatusMsg = ""
        End Try
        Return iRtn
    End Function

    ''' <summary>
    ''' Here the registry alone decides whether auditing is on.
    ''' </summary>
    Public Sub New()
        '-- Call Registry method here
        GetRegistryValues()
    End Sub
    Public Sub New(ByVal sTitle As String, ByVal bSilentMode As Boolean, ByVal bCheckRegistrySetting As Boolean)
        If sTitle.Trim <> "" Then c_sAuditTitle = sTitle
        c_bSilentMode = bSilentMode
        ' Auditing starts on, so with bCheckRegistrySetting False it stays on; otherwise the
        ' registry value overrides it.
        c_bDoAuditTrail = True
        '-- Call Registry method here
        If bCheckRegistrySetting Then GetRegistryValues()
    End Sub
    ''' <summary>
    ''' The flag starts False and the registry value decides it; a blank title keeps the default
    ''' title.
    ''' </summary>
    Public Sub New(ByVal sTitle As String, ByVal bSilentMode As Boolean)
        If sTitle.Trim <> "" Then c_sAuditTitle = sTitle
        c_bSilentMode = bSilentMode
        '-- Call Registry method here
        GetRegistryValues()
    End Sub

End Class
