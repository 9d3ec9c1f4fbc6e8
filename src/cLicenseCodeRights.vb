' Holds license rights and user counts for the application's modules and fills them from the
' FenbeNexLicense table through ReadLicenseTable. The caller assigns SQLMacLockProcessor first.
' ReadLicenseTable then picks the schema prefix from that processor's system type and runs one
' query. It decrypts each row's Module text and turns matching item-code and module pairs into
' True flags and summed counts. When the internal password is given, it turns every flag on and
' only takes the user and web-license counts from the table. The read-only properties just expose
' the fields, so they stay False or 0 until ReadLicenseTable has run.
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient

''' <summary>
''' Nothing in this class sets a flag back to False, so calling ReadLicenseTable again on the same
''' instance can only add rights to the ones already granted.
''' </summary>
Public NotInheritable Class cLicenseCodeRights
    Private c_bPES_Agility_FenbeNex As Boolean = False
    Private c_bPES_Agility_Developer As Boolean = False
    Private c_bPES_Agility_Administrator As Boolean = False
    Private c_bPES_Agility_Analytics As Boolean = False
    Private c_bPES_PPST_HP As Boolean = False                           'Pick and Pack (Smar Terminal Handheld Product) (Handheld Program) '
    Private c_bPES_SDK_VFS As Boolean = False
    Private c_bPES_WMS_OE As Boolean = False
    Private c_bPES_WMS_PS As Boolean = False
    Private c_bPES_WMS_SL As Boolean = False
    Private c_bPESPIKPAK_ES As Boolean = False                          'Pick and Pack Module
    Private c_bPESPIKPAK_PROG As Boolean = False                        'Pick and Pack (Desktop program)
    Private c_bPESPOP_ES As Boolean = False                             'POP (Point of Production)
    Private c_bPESPOP_PROG As Boolean = False
    Private c_bPESSFWCR_ES As Boolean = False                           'Shop Floor Work Center Reporting Module
    Private c_bPESSFWCR_PROG As Boolean = False
    Private c_bWEB_LICENSE As Boolean = False
    ''' <summary>
    ''' Taken from the Quantity of a PES-WL row and stored, not summed.
    ''' </summary>
    Private c_iWebLicenseCount As Int16 = 0
    ''' <summary>
    ''' Int16 caps the summed quantities at 32767.
    ''' </summary>
    Private c_iNamedUserCount As Int16 = 0                                  'Named User Count
    Private c_bPES_SDK_DIS As Boolean = False                           'SDK
    Private c_bPES_SDK_POP As Boolean = False
    Private c_bPES_SDK_SFC As Boolean = False
    ''' <summary>
    ''' Schema prefix placed before FenbeNexLicense in the query; assigned at the start of every
    ''' ReadLicenseTable call.
    ''' </summary>
    Private c_sFenbeNexDB As String = ""
    ''' <summary>
    ''' Runs the license query. It must be assigned before ReadLicenseTable, whose first use of it
    ''' would otherwise throw and end in the Catch with -1.
    ''' </summary>
    Private c_oSQLMacLockProcessor As cSqlProcessor

    Public Property SQLMacLockProcessor As cSqlProcessor
        Get
            Return c_oSQLMacLockProcessor
        End Get
        Set(value As cSqlProcessor)
            c_oSQLMacLockProcessor = value
        End Set
    End Property

    ''' <summary>
    ''' Reset to 0 at each read before the quantities of the named-user rows are added, so it
    ''' reflects only the latest call.
    ''' </summary>
    Public ReadOnly Property NamedUserCount() As Int16
        Get
            Return c_iNamedUserCount
        End Get
    End Property

    ''' <summary>
    ''' Quantity of the last PES-WL row with a non-null Quantity, in the query's LicenseType,
    ''' ItemCode order.
    ''' </summary>
    Public ReadOnly Property WebLicenseCount() As Int16
        Get
            Return c_iWebLicenseCount
        End Get
    End Property

    ''' <summary>
    ''' True once a PES-WL row's decrypted Module contains WEB-LICENSE, or after the internal
    ''' password path.
    ''' </summary>
    Public ReadOnly Property WebLicense() As Boolean
        Get
            Return c_bWEB_LICENSE
        End Get
    End Property

    Public ReadOnly Property Distribution_SDK() As Boolean
        Get
            Return c_bPES_SDK_DIS
        End Get
    End Property

    Public ReadOnly Property POP_SDK() As Boolean
        Get
            Return c_bPES_SDK_POP
        End Get
    End Property

    Public ReadOnly Property SFC_SDK() As Boolean
        Get
            Return c_bPES_SDK_SFC
        End Get
    End Property

    ''' <summary>
    ''' Backed by the flag that the PES-Agility-FenbeNex item code sets when its Module decrypts to
    ''' AGILITY-FENBENEX.
    ''' </summary>
    Public ReadOnly Property AgilityMasterDeveloper() As Boolean
        Get
            Return c_bPES_Agility_FenbeNex
        End Get
    End Property

    Public ReadOnly Property AgilityDeveloper() As Boolean
        Get
            Return c_bPES_Agility_Developer
        End Get
    End Property

    ''' <summary>
    ''' Set by rows with item code PES-Agility-Designer, not by an Administrator item code.
    ''' </summary>
    Public ReadOnly Property AgilityAdministrator() As Boolean
        Get
            Return c_bPES_Agility_Administrator
        End Get
    End Property

    Public ReadOnly Property AgilityAnalytics() As Boolean
        Get
            Return c_bPES_Agility_Analytics
        End Get
    End Property

    Public ReadOnly Property AgilityHandheldPacking() As Boolean
        Get
            Return c_bPES_PPST_HP
        End Get
    End Property

    ''' <summary>
    ''' No row in the normal path sets this flag, so only the internal password path makes it True.
    ''' </summary>
    Public ReadOnly Property VisualFormStudioSDK() As Boolean
        Get
            Return c_bPES_SDK_VFS
        End Get
    End Property

    Public ReadOnly Property PickingAndShipping() As Boolean
        Get
            Return c_bPES_WMS_PS
        End Get
    End Property

    Public ReadOnly Property SerialLot() As Boolean
        Get
            Return c_bPES_WMS_SL
        End Get
    End Property

    Public ReadOnly Property PickPackForPP3_ES() As Boolean
        Get
            Return c_bPESPIKPAK_ES
        End Get
    End Property

    Public ReadOnly Property PickPackForPP3_PROG() As Boolean
        Get
            Return c_bPESPIKPAK_PROG
        End Get
    End Property

    Public ReadOnly Property POPModule_ES() As Boolean
        Get
            Return c_bPESPOP_ES
        End Get
    End Property

    Public ReadOnly Property POPModule_PROG() As Boolean
        Get
            Return c_bPESPOP_PROG
        End Get
    End Property

    Public ReadOnly Property ShopFloorWorkCenterReporting_ES() As Boolean
        Get
            Return c_bPESSFWCR_ES
        End Get
    End Property

    Public ReadOnly Property ShopFloorWorkCenterReporting_PROG() As Boolean
        Get
            Return c_bPESSFWCR_PROG
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when the table was read, whether or not it had rows, and -1 when anything throws.
    ''' On -1, sRtnErrMsg carries the exception text prefixed with the method name. A row whose item
    ''' code is not listed, or whose decrypted Module differs from the expected text, leaves every
    ''' flag as it was.
    ''' </summary>
    Public Function ReadLicenseTable(sBypassLicenseCheckPassword As String, ByRef sRtnErrMsg As String) As Int32
        Try
            Dim sSQL As String = ""
            Dim iRtn As Int32 = 0
            ' Example: on HANA the table becomes FENBENEX.FenbeNexLicense; any other system type
            ' gives [fenbenex].[dbo].FenbeNexLicense.
            If c_oSQLMacLockProcessor.SystemType = TrxEnums.SystemType.HANA Then
                c_sFenbeNexDB = "FENBENEX"
            Else
                c_sFenbeNexDB = "[fenbenex].[dbo]"
            End If

            ' Surrounding spaces and case are ignored, so " abc " matches an internal value of
            ' "ABC". A Nothing password throws here and ends in the Catch with -1.
            If sBypassLicenseCheckPassword.Trim.ToUpper = g_sFenbenexInternalPassword.ToUpper Then
                c_bPES_Agility_Analytics = True
                c_bPES_Agility_FenbeNex = True
                c_bPES_Agility_Developer = True
                c_bPES_Agility_Administrator = True
                c_bPES_PPST_HP = True
                c_bPES_SDK_VFS = True     'Spezified SDK Screens
                c_bPES_WMS_OE = True
                c_bPES_WMS_PS = True
                c_bPES_WMS_SL = True
                c_bPESPIKPAK_ES = True
                c_bPESPIKPAK_PROG = True
                c_bPESPOP_ES = True
                c_bPESPOP_PROG = True
                c_bPESSFWCR_ES = True
                c_bPESSFWCR_PROG = True
                c_bWEB_LICENSE = True
                c_bPES_SDK_DIS = True
                c_bPES_SDK_POP = True
                c_bPES_SDK_SFC = True
                ' Cleared before the query, so any message left afterwards comes from the
                ' ReturnValues call below.
                sRtnErrMsg = ""

                ' Same query as the normal path, but in this path its rows only feed the
                ' named-user and web-license counts.
                sSQL = "select Module, Contract, ItemCode , ItemDescription as Description, Quantity from " & c_sFenbeNexDB & ".FenbeNexLicense order by LicenseType, ItemCode"
                Using oCmd As New SqlCommand(sSQL)
                    Dim oDataTable As New DataTable
                    Dim bHasRows As Boolean = False
                    ' The returned iRtn is not examined; only bHasRows and the filled table decide
                    ' what happens next.
                    iRtn = c_oSQLMacLockProcessor.ReturnValues(oCmd, False, oDataTable, bHasRows, sRtnErrMsg)
                    ' Both counts restart at 0 on each call, so repeated reads do not pile up
                    ' quantities.
                    c_iWebLicenseCount = 0
                    Dim sContract As String = ""
                    Dim sItemCode As String = ""
                    Dim oTrxCommon As New TrxCommon
                    Dim sModule As String = ""
                    c_iNamedUserCount = 0
                    If bHasRows Then
                        For Each oDR As DataRow In oDataTable.Rows
                            ' Null columns become empty strings, so the comparisons below never
                            ' see DBNull.
                            sContract = If(IsDBNull(oDR.Item("Contract")), "", oDR.Item("Contract").ToString.Trim)
                            sItemCode = If(IsDBNull(oDR.Item("ItemCode")), "", oDR.Item("ItemCode").ToString.Trim)
                            sModule = If(IsDBNull(oDR.Item("Module")), "", oDR.Item("Module").ToString.Trim)
                            sModule = sModule.Trim
                            ' Empty and INFO modules stay as plain text. Every other Module value
                            ' is decrypted, then trimmed and upper-cased to match the upper-case
                            ' literals below.
                            If sModule.Trim <> "" And sModule.Trim.ToUpper <> "INFO" Then
                                sModule = oTrxCommon.Decrypt(sModule)
                                sModule = sModule.ToUpper.Trim
                            End If

                            ' The item code is upper-cased, and so is every Case literal, so a
                            ' mixed-case literal such as "PES-Agility-FenbeNex" still matches.
                            Select Case sItemCode.ToUpper
                                ' This path adds the CU item codes, with or without -SAP, while
                                ' the normal path adds the NU codes. Each non-null Quantity is
                                ' added; for example, rows with 5 and 10 give 15.
                                Case "PES-CU1".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        ' A running total past 32767 does not fit the Int16 field.
                                        ' With VB's default overflow checking the conversion
                                        ' throws, and the Catch returns -1.
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-CU2".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-CU3".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-CU4".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-CU1-SAP".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-CU2-SAP".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-CU3-SAP".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-CU4-SAP".ToUpper
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                    End If
                                Case "PES-WL".ToUpper
                                    ' InStr gives the 1-based position or 0, and any non-zero
                                    ' value counts as True. For example, a decrypted
                                    ' "XWEB-LICENSE" gives 2 and grants the web license.
                                    If InStr(sModule, "WEB-LICENSE".ToUpper) Then
                                        c_bWEB_LICENSE = True
                                    End If
                                    If Not IsDBNull(oDR.Item("Quantity")) Then
                                        ' Assigned rather than added, so when several PES-WL rows
                                        ' exist the last one read wins. A row with a null Quantity
                                        ' does not overwrite an earlier value.
                                        c_iWebLicenseCount = CType(oDR.Item("Quantity"), Int32)
                                    End If
                            End Select
                        Next
                    End If
                End Using
                ' Returns 0 here, so the module checks of the normal path below never run for the
                ' internal password.
                ReadLicenseTable = 0
                Exit Function
            End If
            ' Normal path: rights come only from rows whose item code and decrypted Module pair up
            ' as listed below.
            sSQL = "select Module, Contract, ItemCode , ItemDescription as Description, Quantity from " & c_sFenbeNexDB & ".FenbeNexLicense order by LicenseType, ItemCode"
            Using oCmd As New SqlCommand(sSQL)
                Dim oDataTable As New DataTable
                Dim bHasRows As Boolean = False
                ' As in the password path, iRtn is not checked; an empty or failed read simply
                ' leaves bHasRows False.
                iRtn = c_oSQLMacLockProcessor.ReturnValues(oCmd, False, oDataTable, bHasRows, sRtnErrMsg)
                c_iWebLicenseCount = 0
                Dim sContract As String = ""
                Dim sItemCode As String = ""
                Dim oTrxCommon As New TrxCommon
                Dim sModule As String = ""
                c_iNamedUserCount = 0
                If bHasRows Then
                    For Each oDR As DataRow In oDataTable.Rows
                        sContract = If(IsDBNull(oDR.Item("Contract")), "", oDR.Item("Contract").ToString.Trim)
                        sItemCode = If(IsDBNull(oDR.Item("ItemCode")), "", oDR.Item("ItemCode").ToString.Trim)
                        sModule = If(IsDBNull(oDR.Item("Module")), "", oDR.Item("Module").ToString.Trim)
                        sModule = sModule.Trim
                        ' Uses the same rule as the password path: empty and INFO modules are not
                        ' decrypted, so they can never equal any of the module texts compared
                        ' below.
                        If sModule.Trim <> "" And sModule.Trim.ToUpper <> "INFO" Then
                            sModule = oTrxCommon.Decrypt(sModule)
                            sModule = sModule.ToUpper.Trim
                        End If

                        ' A Case block ends before the next Case, with no fall-through. A row with
                        ' the right item code but a different Module therefore grants nothing.
                        Select Case sItemCode.ToUpper
                            ' The NU item codes, with or without -SAP, all add into the one
                            ' named-user total. For example, NU1 with 3 and NU2-SAP with 2 give 5.
                            Case "PES-NU1".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-NU2".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-NU3".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-NU4".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-NU1-SAP".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-NU2-SAP".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-NU3-SAP".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-NU4-SAP".ToUpper
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iNamedUserCount += CType(oDR.Item("Quantity"), Int32)
                                End If
                            ' Example: item code pes-sdk-dis with a Module that decrypts to
                            ' "distributionsdk " is trimmed and upper-cased to DISTRIBUTIONSDK,
                            ' which sets Distribution_SDK.
                            Case "PES-SDK-DIS".ToUpper
                                If sModule = "DistributionSDK".ToUpper Then
                                    c_bPES_SDK_DIS = True
                                End If
                            Case "PES-SDK-POP".ToUpper
                                If sModule = "POPSDK".ToUpper Then
                                    c_bPES_SDK_POP = True
                                End If
                            Case "PES-SDK-SFC".ToUpper
                                If sModule = "SFCSDK".ToUpper Then
                                    c_bPES_SDK_SFC = True
                                End If
                            ' The same web-license handling as the password path: a partial match
                            ' on Module sets the flag, and the quantity comes from the last row
                            ' read.
                            Case "PES-WL".ToUpper
                                If InStr(sModule, "WEB-LICENSE".ToUpper) Then
                                    c_bWEB_LICENSE = True
                                End If
                                If Not IsDBNull(oDR.Item("Quantity")) Then
                                    c_iWebLicenseCount = CType(oDR.Item("Quantity"), Int32)
                                End If
                            Case "PES-Agility-FenbeNex".ToUpper
                                If sModule = "AGILITY-FENBENEX".ToUpper Then
                                    c_bPES_Agility_FenbeNex = True
                                End If
                            Case "PES-Agility-Developer".ToUpper
                                If sModule = "AGILITY-DEVELOPER".ToUpper Then
                                    c_bPES_Agility_Developer = True
                                End If
                            ' The Designer item code feeds the Administrator flag, which
                            ' AgilityAdministrator exposes.
                            Case "PES-Agility-Designer".ToUpper
                                If sModule = "AGILITY-ADMINISTRATOR".ToUpper Then
                                    c_bPES_Agility_Administrator = True
                                End If
                            Case "PES-Agility-Analytics".ToUpper
                                ' The literal is upper-cased before comparing, so the decrypted
                                ' Module must read AGILITY-ANALYTICS.
                                If sModule = "Agility-Analytics".ToUpper Then
                                    c_bPES_Agility_Analytics = True
                                End If
                            Case "PES-PPST-HP".ToUpper
                                If sModule = "PickPackHH".ToUpper Then
                                    c_bPES_PPST_HP = True
                                End If
                            ' This row is matched but sets nothing, so VisualFormStudioSDK keeps
                            ' its current value.
                            Case "PES-SDK-VFS".ToUpper
                            Case "PES-WMS-PS".ToUpper
                                If sModule = "Shipping".ToUpper Then
                                    c_bPES_WMS_PS = True
                                End If
                            Case "PES-WMS-SL".ToUpper
                                If sModule = "SerLot".ToUpper Then
                                    c_bPES_WMS_SL = True
                                End If
                            ' Both PickPack item codes need Module PICKPACK, and each flag comes
                            ' from its own row. One PESPIKPAK-ES row therefore does not grant the
                            ' PROG right.
                            Case "PESPIKPAK-ES".ToUpper
                                If sModule = "PickPack".ToUpper Then
                                    c_bPESPIKPAK_ES = True
                                End If
                            Case "PESPIKPAK-PROG".ToUpper
                                If sModule = "PickPack".ToUpper Then
                                    c_bPESPIKPAK_PROG = True
                                End If
                            ' The item codes contain a space and parentheses and must match them
                            ' exactly after trimming. The ES and Prog rows each need their own row
                            ' with Module POP.
                            Case "PESPOP (ES)".ToUpper
                                If sModule = "POP".ToUpper Then
                                    c_bPESPOP_ES = True
                                End If
                            Case "PESPOP (Prog)".ToUpper
                                If sModule = "POP".ToUpper Then
                                    c_bPESPOP_PROG = True
                                End If
                            ' The SFC item codes follow the same pattern: each needs its own row
                            ' whose Module decrypts to SFC.
                            Case "PESSFWCR (ES)".ToUpper
                                If sModule = "SFC".ToUpper Then
                                    c_bPESSFWCR_ES = True
                                End If
                            Case "PESSFWCR (Prog)".ToUpper
                                If sModule = "SFC".ToUpper Then
                                    c_bPESSFWCR_PROG = True
                                End If
                        End Select
                    Next
                End If
            End Using
            ' Reached whether or not rows came back. An empty table leaves both counts at 0 and
            ' the flags as they were.
            Return 0

        Catch ex As Exception
            ' Reached for any exception: a Nothing processor or password, one raised by Decrypt, a
            ' non-numeric Quantity, or a count overflow. Flags set before the failure stay set.
            sRtnErrMsg = "ReadLicenseTable:" & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Nothing to initialise, since every field starts from its declared default; the SQL processor
    ''' still has to be assigned afterwards.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
