Imports System.Runtime.InteropServices
Imports System.ComponentModel
''' <summary>
''' COM clients bind to these class, interface and events identifiers, so changing any of the three
''' constants breaks existing registrations. Every public member only reads; values change only
''' through the Friend setters below, which are visible only within this assembly.
''' </summary>
<ComClass(cPopSettings.ClassId, cPopSettings.InterfaceId, cPopSettings.EventsId)> _
Public Class cPopSettings

    Implements IDisposable

    Public Const ClassId As String = "96803daf-0fda-492b-9084-966799f13fc2"
    Public Const InterfaceId As String = "6a1f4f92-d2c4-47f9-aadb-d596f93b90aa"
    Public Const EventsId As String = "59b762a6-37ed-493e-b186-a81b8edfbd5d"

    '-------------------------------------------------------------------------------
    ' Class members
    '-------------------------------------------------------------------------------
    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' These initial values hold until a setter runs: every warning and quantity option starts at
    ''' None, receipt into an existing lot starts allowed and backflush starts off.
    ''' </summary>
    Private c_eDefaultQtyOption As TrxEnums.PopDefaultQuantity = TrxEnums.PopDefaultQuantity.None
    Private c_eCompIssueProdWarning As TrxEnums.PopComponentIssueWarning = TrxEnums.PopComponentIssueWarning.None
    Private c_eCompOverIssueProdWarning As TrxEnums.PopComponentIssueCloseWarning = TrxEnums.PopComponentIssueCloseWarning.None
    Private c_eOverProductionWarning As TrxEnums.PopOverProductionWarning = TrxEnums.PopOverProductionWarning.None
    Private c_bAllowReceiptIntoExistingLot As Boolean = True
    Private c_bIssueBackflushAtProduction As Boolean = False

    '-------------------------------------------------------------------------------
    ' Methods Used by class
    '-------------------------------------------------------------------------------
    Friend Sub New()
        ' Note, this is marked Friend and creates are only possible from the 
        '   cTrxPrefs class

    End Sub
    ''' <summary>
    ''' Getters never check disposedValue, so every setting stays readable after Dispose.
    ''' </summary>
    Public ReadOnly Property IssueBackflushAtProduction() As Boolean
        Get
            Return c_bIssueBackflushAtProduction
        End Get
    End Property
    ''' <summary>
    ''' Note, this should only set via cTrxPrefs.  The public get method allows the users to access the values.
    ''' </summary>
    ''' <param name="eValue"></param>
    ''' <remarks></remarks>
    Friend Sub SetIssueBackflushAtProductionValue(ByVal eValue As Boolean)
        c_bIssueBackflushAtProduction = eValue
    End Sub

    Public ReadOnly Property AllowReceiptIntoExistingLot() As Boolean
        Get
            Return c_bAllowReceiptIntoExistingLot
        End Get
    End Property
    ''' <summary>
    ''' Note, this should only set via cTrxPrefs.  The public get method allows the users to access the values.
    ''' </summary>
    ''' <param name="eValue"></param>
    ''' <remarks></remarks>
    Friend Sub SetAllowReceiptIntoExistingLotValue(ByVal eValue As Boolean)
        c_bAllowReceiptIntoExistingLot = eValue
    End Sub

    Public ReadOnly Property DefaultQtyOptions() As TrxEnums.PopDefaultQuantity
        Get
            Return c_eDefaultQtyOption
        End Get
    End Property
    ''' <summary>
    ''' Note, this should only set via cTrxPrefs.  The public get method allows the users to access the values.
    ''' </summary>
    ''' <param name="eValue"></param>
    ''' <remarks></remarks>
    Friend Sub SetDefaultQtyOptionValue(ByVal eValue As TrxEnums.PopDefaultQuantity)
        ' Setters store the value without checks, so a number outside the enum's named members is
        ' kept and returned as is.
        c_eDefaultQtyOption = eValue
    End Sub
    Public ReadOnly Property CompIssueProdWarning() As TrxEnums.PopComponentIssueWarning
        Get
            Return c_eCompIssueProdWarning
        End Get
    End Property
    ''' <summary>
    ''' Note, this should only set via cTrxPrefs.  The public get method allows the users to access the values.
    ''' </summary>
    ''' <param name="eValue"></param>
    ''' <remarks></remarks>
    Friend Sub SetCompIssueProdWarningValue(ByVal eValue As TrxEnums.PopComponentIssueWarning)
        c_eCompIssueProdWarning = eValue
    End Sub

    Public ReadOnly Property CompOverIssueProdWarning() As TrxEnums.PopComponentIssueCloseWarning
        Get
            Return c_eCompOverIssueProdWarning
        End Get
    End Property
    ''' <summary>
    ''' Note, this should only set via cTrxPrefs.  The public get method allows the users to access the values.
    ''' </summary>
    ''' <param name="eValue"></param>
    ''' <remarks></remarks>
    Friend Sub SetCompOverIssueProdWarningValue(ByVal eValue As TrxEnums.PopComponentIssueCloseWarning)
        c_eCompOverIssueProdWarning = eValue
    End Sub

    Public ReadOnly Property OverProductionWarning() As TrxEnums.PopOverProductionWarning
        Get
            Return c_eOverProductionWarning
        End Get
    End Property
    ''' <summary>
    ''' Note, this should only set via cTrxPrefs.  The public get method allows the users to access the values.
    ''' </summary>
    ''' <param name="eValue"></param>
    ''' <remarks></remarks>
    Friend Sub SetOverProductionWarningValue(ByVal eValue As TrxEnums.PopOverProductionWarning)
        c_eOverProductionWarning = eValue
    End Sub


    ''' <summary>
    ''' Nothing is released here; cleanup added inside the disposing branch runs only on the first
    ''' call, because disposedValue is True afterwards.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        '-------------------------------------------------------------------------------
        ' Dispose Logic, do not change
        '-------------------------------------------------------------------------------
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Overloads Sub Dispose() Implements IDisposable.Dispose
        '-------------------------------------------------------------------------------
        ' Dispose Logic, do not change
        '-------------------------------------------------------------------------------
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Stops a finalizer, if a derived class adds one, from running cleanup again after an
        ' explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
End Class
