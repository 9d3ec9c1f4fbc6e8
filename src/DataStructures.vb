' Declares the COM-visible root class whose partial parts nest the data holder classes of these
' files. It also holds a routine that brings a settings DataSet up to a fixed shape, along with
' several small value classes. BuildAgilityDesignerXml adds only what is missing, so it works on
' an empty DataSet as well as a loaded one, and tables and columns that already exist keep their
' types and rows. PassingDateRange carries a code and two dates, DateFilterType turns a short code
' into a TrxEnums.DatePeriodType, and the remaining classes are plain public-field holders.
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Layout
<ComClass(DataStructures.ClassId, DataStructures.InterfaceId, DataStructures.EventsId)> _
Partial Public Class DataStructures
    Implements IDisposable

    ''' <summary>
    ''' These IDs bind the ComClass attribute above to fixed COM identities, and editing them
    ''' changes the identity COM clients see.
    ''' </summary>
    Public Const ClassId As String = "8354644a-f178-4982-a548-c6c0c3f30a67"
    Public Const InterfaceId As String = "b211f1a9-ea6e-4867-aeff-66596e84ad23"
    Public Const EventsId As String = "55407ef2-7b0b-47e2-99f5-3e5e8de71a41"

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the flag is updated. The disposing branch releases nothing, so a second call leaves
        ' the instance unchanged.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Adds the Settings, ProjectAgilityLastUsed, DesignerSettings and ProjectFormStudioLastUsed
    ''' tables and their columns when they are absent. Each name is checked before adding because
    ''' Tables.Add and Columns.Add throw on a duplicate name. A column added without a DataType is a
    ''' String column. Running the routine twice on the same DataSet leaves it as it was after the
    ''' first run.
    ''' </summary>
    Public Sub BuildAgilityDesignerXml(ByVal dsAgilityDesigner As DataSet)
        Dim dcNew As New DataColumn
        Dim dtDataTable As New DataTable

        If dsAgilityDesigner.Tables.Contains("Settings") = False Then
            dsAgilityDesigner.Tables.Add("Settings")
        End If
        With dsAgilityDesigner.Tables("Settings")
            If dsAgilityDesigner.Tables("Settings").Columns.Contains("ProjectTabUsed") = False Then
                dcNew = .Columns.Add("ProjectTabUsed")
                ' The type is set straight after the column is created, before any value is stored
                ' in it, and the 0 default is then converted to Int16.
                dcNew.DataType = System.Type.GetType("System.Int16") : dcNew.DefaultValue = 0
            End If
            ' MaintenanceFilter gets no DataType, so it holds strings.
            If dsAgilityDesigner.Tables("Settings").Columns.Contains("MaintenanceFilter") = False Then
                dcNew = .Columns.Add("MaintenanceFilter")
            End If
        End With

        ' ProjectAgilityLastUsed and ProjectFormStudioLastUsed get the same four columns. Only
        ' UseDate is typed; Company, ProjectID and Name are strings.
        If dsAgilityDesigner.Tables.Contains("ProjectAgilityLastUsed") = False Then
            dsAgilityDesigner.Tables.Add("ProjectAgilityLastUsed")
        End If
        With dsAgilityDesigner.Tables("ProjectAgilityLastUsed")
            If dsAgilityDesigner.Tables("ProjectAgilityLastUsed").Columns.Contains("Company") = False Then
                dcNew = .Columns.Add("Company")
            End If
            If dsAgilityDesigner.Tables("ProjectAgilityLastUsed").Columns.Contains("ProjectID") = False Then
                dcNew = .Columns.Add("ProjectID")
            End If
            If dsAgilityDesigner.Tables("ProjectAgilityLastUsed").Columns.Contains("Name") = False Then
                dcNew = .Columns.Add("Name")
            End If
            If dsAgilityDesigner.Tables("ProjectAgilityLastUsed").Columns.Contains("UseDate") = False Then
                dcNew = .Columns.Add("UseDate")
                dcNew.DataType = System.Type.GetType("System.DateTime")
            End If
        End With

        ' Unlike the other tables, DesignerSettings gets its columns only when the table itself is
        ' new. An existing DesignerSettings table that lacks some of these columns is left as it
        ' is.
        If dsAgilityDesigner.Tables.Contains("DesignerSettings") = False Then
            dsAgilityDesigner.Tables.Add("DesignerSettings")
            With dsAgilityDesigner.Tables("DesignerSettings")
                ' The defaults give the value columns 0, an empty string or a Boolean rather than
                ' DBNull in new rows. DateValue has no default and stays DBNull.
                dcNew = .Columns.Add("SettingName") : dcNew.DataType = Type.GetType("System.String")
                dcNew = .Columns.Add("ValueType") : dcNew.DataType = Type.GetType("System.Int16") : dcNew.DefaultValue = 0
                dcNew = .Columns.Add("StringValue") : dcNew.DataType = Type.GetType("System.String") : dcNew.DefaultValue = ""
                dcNew = .Columns.Add("IntValue") : dcNew.DataType = Type.GetType("System.Int32") : dcNew.DefaultValue = 0
                dcNew = .Columns.Add("DecimalValue") : dcNew.DataType = Type.GetType("System.Double") : dcNew.DefaultValue = 0
                dcNew = .Columns.Add("DateValue") : dcNew.DataType = Type.GetType("System.DateTime")
                ' The -1 default is converted to the column's Boolean type, so new rows start with
                ' BooleanValue set to True.
                dcNew = .Columns.Add("BooleanValue") : dcNew.DataType = Type.GetType("System.Boolean") : dcNew.DefaultValue = -1
            End With
        End If
        If dsAgilityDesigner.Tables.Contains("ProjectFormStudioLastUsed") = False Then
            dsAgilityDesigner.Tables.Add("ProjectFormStudioLastUsed")
        End If
        With dsAgilityDesigner.Tables("ProjectFormStudioLastUsed")
            If dsAgilityDesigner.Tables("ProjectFormStudioLastUsed").Columns.Contains("Company") = False Then
                dcNew = .Columns.Add("Company")
            End If
            If dsAgilityDesigner.Tables("ProjectFormStudioLastUsed").Columns.Contains("ProjectID") = False Then
                dcNew = .Columns.Add("ProjectID")
            End If
            If dsAgilityDesigner.Tables("ProjectFormStudioLastUsed").Columns.Contains("Name") = False Then
                dcNew = .Columns.Add("Name")
            End If
            If dsAgilityDesigner.Tables("ProjectFormStudioLastUsed").Columns.Contains("UseDate") = False Then
                dcNew = .Columns.Add("UseDate")
                dcNew.DataType = System.Type.GetType("System.DateTime")
            End If
        End With

    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' SuppressFinalize takes this instance off the finalization queue, since Dispose has
        ' already run.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Carries a type code with a start and an end date. PulledStartDate is a flag for the caller
    ''' to set; nothing in this class reads it.
    ''' </summary>
    Public Class PassingDateRange
        Private c_bPulledStartDate As Boolean = False
        Private c_sTypeCode As String = ""
        ''' <summary>
        ''' Both dates start at #1/1/1753# when the parameterless constructor is used, the same
        ''' default every date field in these classes starts with.
        ''' </summary>
        Private c_dtStartDate As DateTime = #1/1/1753#
        Private c_dtEndDate As DateTime = #1/1/1753#

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The values are stored without checks, so an end date earlier than the start date is
        ''' accepted.
        ''' </summary>
        Public Sub New(ByVal sTypeCode As String, _
                       ByVal dtStartDate As DateTime, _
                       ByVal dtEndDate As DateTime)

            c_sTypeCode = sTypeCode
            c_dtStartDate = dtStartDate
            c_dtEndDate = dtEndDate
        End Sub

        Public Property PulledStartDate() As Boolean
            Get
                Return c_bPulledStartDate
            End Get
            Set(ByVal value As Boolean)
                c_bPulledStartDate = value
            End Set
        End Property

        Public Property TypeCode() As String
            Get
                Return c_sTypeCode
            End Get
            Set(ByVal value As String)
                c_sTypeCode = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the type code, so an instance shown as text displays its code, and an instance
        ''' made with the parameterless constructor shows an empty string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return c_sTypeCode
        End Function

        Public Property StartDate() As DateTime
            Get
                Return c_dtStartDate
            End Get
            Set(ByVal value As DateTime)
                c_dtStartDate = value
            End Set
        End Property

        Public Property EndDate() As DateTime
            Get
                Return c_dtEndDate
            End Get
            Set(ByVal value As DateTime)
                c_dtEndDate = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Pairs a short type code with a description. DateRangeType is worked out from the code on
    ''' every read, so changing TypeCode also changes the period type.
    ''' </summary>
    Public Class DateFilterType
        Private c_sTypeCode As String = ""
        Private c_sTypeDescription As String = ""
        Private c_eDateRangeType As TrxEnums.DatePeriodType = TrxEnums.DatePeriodType.AllDates

        Public Sub New()

        End Sub

        Public Sub New(ByVal sTypeCode As String, _
                       ByVal sDescription As String)

            c_sTypeCode = sTypeCode
            c_sTypeDescription = sDescription
        End Sub

        ''' <summary>
        ''' Returns the description, whereas PassingDateRange.ToString returns its code.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return c_sTypeDescription
        End Function

        ''' <summary>
        ''' Maps each known code to its period: "TMNM" gives ThisMonthNextMonth and "1CFQ" gives
        ''' FirstCalQtr. Codes are not trimmed, so " TM" falls through to AllDates, as do the empty
        ''' default code, a Nothing code and any code not listed.
        ''' </summary>
        Public ReadOnly Property DateRangeType() As TrxEnums.DatePeriodType
            Get
                Select Case c_sTypeCode
                    Case "LMTMNM"
                        Return TrxEnums.DatePeriodType.LastMonthThisMonthNextMonth
                    Case "LW"
                        Return TrxEnums.DatePeriodType.LastWeek
                    Case "LWTWNW"
                        Return TrxEnums.DatePeriodType.LastWeekThisWeekNextWeek
                    Case "NM"
                        Return TrxEnums.DatePeriodType.NextMonth
                    Case "NW"
                        Return TrxEnums.DatePeriodType.NextWeek
                    Case "TM"
                        Return TrxEnums.DatePeriodType.ThisMonth
                    Case "TMNM"
                        Return TrxEnums.DatePeriodType.ThisMonthNextMonth
                    Case "TW"
                        Return TrxEnums.DatePeriodType.ThisWeek
                    Case "TWNW"
                        Return TrxEnums.DatePeriodType.ThisWeekNextWeek
                    Case "T"
                        Return TrxEnums.DatePeriodType.Today
                    Case "Y"
                        Return TrxEnums.DatePeriodType.Yesterday
                    Case "DR"
                        Return TrxEnums.DatePeriodType.DateRange
                    Case "GET"
                        Return TrxEnums.DatePeriodType.GreaterEqualToday
                    Case "GT"
                        Return TrxEnums.DatePeriodType.GreaterToday
                    Case "LET"
                        Return TrxEnums.DatePeriodType.LessEqualToday
                    Case "LT"
                        Return TrxEnums.DatePeriodType.LessToday
                    Case "1CFQ"
                        Return TrxEnums.DatePeriodType.FirstCalQtr
                    Case "2CFQ"
                        Return TrxEnums.DatePeriodType.SecondCalQtr
                    Case "3CFQ"
                        Return TrxEnums.DatePeriodType.ThirdCalQtr
                    Case "4CFQ"
                        Return TrxEnums.DatePeriodType.FourthCalQtr
                    Case "LM"
                        Return TrxEnums.DatePeriodType.LastMonth
                    Case "LY"
                        Return TrxEnums.DatePeriodType.LastYear
                    Case Else
                        Return TrxEnums.DatePeriodType.AllDates
                End Select
            End Get
        End Property

        Public Property TypeCode() As String
            Get
                Return c_sTypeCode
            End Get
            Set(ByVal value As String)
                c_sTypeCode = value
            End Set
        End Property

        Public Property TypeDescription() As String
            Get
                Return c_sTypeDescription
            End Get
            Set(ByVal value As String)
                c_sTypeDescription = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Plain public fields with no validation. Strings start as Nothing and Booleans as False.
    ''' </summary>
    Public Class ToolbarButton
        Public ButtonGuid As String
        Public Enabled As Boolean
        Public ButtonLocation As String
        Public BypassSQL As Boolean

        ''' <summary>
        ''' Each of these lines declares two fields: ButtonType and Caption are strings, and
        ''' AllowNoRowSelected and AllowEmptyGrid are Booleans.
        ''' </summary>
        Public ButtonType, Caption As String
        Public AllowNoRowSelected, AllowEmptyGrid As Boolean


    End Class
    ''' <summary>
    ''' IsDefault is typed String, so it holds text rather than a Boolean.
    ''' </summary>
    Public Class RibbonbarPage
        Public PageGuid As String
        Public IsDefault As String
    End Class

    ''' <summary>
    ''' Plain holder with a view GUID string, a layout string and two Boolean flags, all public and
    ''' unvalidated.
    ''' </summary>
    Public Class cOpenForms
        Public ViewGuid As String
        Public CurrentLayout As String
        Public Focused As Boolean
        Public ExecuteFilter As Boolean
    End Class

    ''' <summary>
    ''' Plain public fields. Quantity is a Double, while Par_Seq_no, Par_lev_no and Org_level are
    ''' Int16, so assigning a value above 32767 to any of them throws OverflowException.
    ''' </summary>
    Public Class cPOPOrderToCreate
        Public ItemNo As String
        Public Quantity As Double
        Public Loc As String
        Public Par_ord_no As String
        Public Par_ord_type As String
        Public Par_Seq_no As Int16
        Public Par_lev_no As Int16
        Public Org_ord_no As String
        Public Org_item_no As String
        Public Org_level As Int16
    End Class
End Class
