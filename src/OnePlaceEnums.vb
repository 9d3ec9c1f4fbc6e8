''' <summary>
''' Enumerations of the OnePlace screens. The project imports this class, so its enums are also
''' used by their bare names (classLicensing uses UserSecurityLevel).
''' </summary>
Public Class OnePlaceEnums

    ''' <summary>
    ''' The values are the ones stored in wsusers.SecurityLvl (a smallint), which frmEmulateUser
    ''' lists and classLicensing compares with SecurityLvl >= 50. Undefined is -1, so no stored
    ''' level reads as Undefined.
    ''' </summary>
    Public Enum UserSecurityLevel
        Undefined = -1
        ViewOnly = 0
        Administrator = 50
        Developer = 80
        FenbenexDeveloper = 99
    End Enum

    ''' <summary>
    ''' The view types that TrxCommon.ReturnViewType and ReturnViewTypeString map to and from
    ''' their codes (GRID, PIVOT ...).
    ''' </summary>
    Public Enum ViewTypesEnum
        AnalyticDashboard
        SqlScript
        ObjectEvent
        NiceLabel
        WinForm
        OutlookGroup
        Button
        Summary
        StoredProcedure
        DataQuery
        ObjectTransaction
        ExternalControl
        Explorer
        Gauge
        Dashboard
        Dialog
        Pivot
        PivotAndGraph
        Grid
        GridAndDialog
        HeaderDetail
        Panel
        ProcessGrid
        PopGantt
        Graph
        Search
        Form
        Calendar
        Crystal
        Gantt
    End Enum

End Class
