''' <summary>
''' Holds the enums shared across the program and a StringValue attribute that ties many enum
''' members to a short code or token. GetStringValue uses reflection to read a member's code.
''' GetEnumName turns an integer, or an optional second integer to try next, into a member name.
''' Some enums set their numbers explicitly and others count up from 0 or from their first value, so
''' the comments below give the numbers a cast would produce. The class also implements IDisposable,
''' but it holds no resources; disposing it only sets a flag.
''' </summary>
Public Class TrxEnums
    Implements IDisposable

#Region " GUIDS "
    Public Const ClassId As String = "42b46d5d-4c67-4438-9155-891c734f854e"
    Public Const InterfaceId As String = "5b712ec6-6786-48c1-93ee-30949c327c91"
    Public Const EventsId As String = "fa6682d4-3dfe-4eee-a6f2-65e957287e19"
#End Region

#Region " StringValue Def "
    ''' <summary>
    ''' Use this class to create a StringValue attribute
    ''' </summary>
    ''' <remarks></remarks>
    Public Class StringValue
        Inherits System.Attribute

        ''' <summary>
        ''' Set once by the constructor and exposed read-only through Value, so an attribute
        ''' instance does not change after it is attached to a member.
        ''' </summary>
        Private c_sValue As String

        ''' <summary>
        ''' Receives the literal written in &lt;StringValue(...)&gt; on the enum member and stores
        ''' it as given, including the empty string that a few members use.
        ''' </summary>
        Public Sub New(ByVal svalue As String)
            c_sValue = svalue
        End Sub

        Public ReadOnly Property Value() As String
            Get
                Return c_sValue
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Use this function to get the StringValue attribute of an enum value
    ''' </summary>
    ''' <param name="value">enum value</param>
    ''' <returns>string</returns>
    ''' <remarks>
    ''' Returns the first StringValue attribute found, or an empty string if there is none
    ''' </remarks>
    Public Shared Function GetStringValue(ByVal value As [Enum]) As String

        ' Stays empty when the member has no StringValue. Callers therefore cannot tell a missing
        ' attribute from one declared with "", as on Package.NONE,
        ' InventoryTagCountStatus.NotCounted and OrderLineType.NonStockedItem.
        Dim stringValue As String = String.Empty
        ' Get the type
        Dim type As Type = value.[GetType]()

        ' Get fieldinfo for this type
        Dim fieldInfo As System.Reflection.FieldInfo = type.GetField(value.ToString())

        ' Get the stringvalue attributes
        Dim attribs As TrxEnums.StringValue() = _
        DirectCast(fieldInfo.GetCustomAttributes( _
        GetType(TrxEnums.StringValue), False), TrxEnums.StringValue())

        ' Return the first if there was a match.
        If attribs.Length > 0 Then
            ' Index 0 is the only entry possible, because StringValue declares no AttributeUsage
            ' and the default allows one instance per member. Example: InventoryCostMethod.Last
            ' gives ToString "Last", GetField finds that field, and "R" is returned.
            stringValue = attribs(0).Value
        End If
        ' Precondition: value must be a single declared member, because the field is looked up by
        ' the name ToString produces. A number with no named member turns into digits, which name
        ' no field.
        Return stringValue
    End Function

    ''' <summary>
    ''' Use this function to get Enum Name given both the value of enum integer
    ''' </summary>
    ''' <param name="iEnumValue"></param>
    ''' <param name="iAltEnumValue"></param>
    ''' <param name="enumType"></param>
    ''' <returns>string</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function GetEnumName(ByVal enumType As Type, ByVal iEnumValue As Integer, ByVal iAltEnumValue As Integer?) As String

        ' Returned as an empty string when iEnumValue is not defined and no alternate was passed;
        ' no exception is raised in that case.
        Dim enumName As String = String.Empty
        ' Checked first so that IsDefined and GetName below always receive an enum type. Those
        ' calls also take the value as Integer, which matches every enum in this class because
        ' none declares another underlying type.
        If Not enumType.IsEnum Then
            Throw New ArgumentException("Type must be an enumeration")

        Else
            ' the type is an enum. Check if the underlying enum has the value 
            If [Enum].IsDefined(enumType, iEnumValue) Then
                ' The primary value wins whenever it is defined, and any alternate is then
                ' ignored. Example: GetEnumName(GetType(DocumentType), 15, 99) returns
                ' "StageTransfer".
                enumName = [Enum].GetName(enumType, iEnumValue)
            Else
                ' check the alternate enum value as this enum may be defined with >= 1000 values
                If iAltEnumValue.HasValue Then
                    ' HasValue is True here, so the Nullable boxes as its Integer. Example:
                    ' GetEnumName(GetType(DocumentType), 1099, 99) misses 1099 and returns
                    ' "ResetPopAllocations" from the alternate.
                    If [Enum].IsDefined(enumType, iAltEnumValue) Then
                        enumName = [Enum].GetName(enumType, iAltEnumValue)
                    Else
                        ' Thrown only when both numbers were tried and neither is defined. With no
                        ' alternate, the method returns an empty string instead of throwing.
                        Throw New ArgumentException("No valid enumeration values found")
                    End If
                End If
            End If
        End If
        Return enumName
    End Function
#End Region

#Region " Enum Collections "
    ''' <summary>
    ''' Use this enum to know which database you're referring to.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum DatabaseType
        ''' <summary>
        ''' No explicit values, so the members number from 0 in declaration order: CompanyData = 0,
        ''' Maclock = 1, Fenbenex = 2. Inserting a member above another renumbers it and changes
        ''' what any stored integer means.
        ''' </summary>
        CompanyData
        Maclock
        Fenbenex
    End Enum

    ''' <summary>
    ''' Login System Type
    ''' </summary>
    Public Enum SystemType
        ''' <summary>
        ''' Numbered from 0 in declaration order, so a zero-initialised SystemType reads as Macola.
        ''' </summary>
        Macola
        SAP
        HANA
    End Enum

    Public Enum SAPDBType
        ''' <summary>
        ''' HANADB is 0 and the others follow in order up to MSSQL2016 = 6. Because the default of
        ''' an enum is 0, Nothing or an unset field reads as HANADB, not Undefined.
        ''' </summary>
        HANADB
        MSSQL
        MSSQL2005
        MSSQL2008
        MSSQL2012
        MSSQL2014
        MSSQL2016
        ''' <summary>
        ''' Not yet known. -1, so the members above keep their numbers (HANADB stays 0).
        ''' </summary>
        Undefined = -1
    End Enum

    ''' <summary>
    ''' The result of TrxCommon's Integer functions.
    ''' </summary>
    Public Enum ReturnCode
        ''' <summary>
        ''' Because Successful is 0, an Integer that was never assigned compares equal to
        ''' Successful.
        ''' </summary>
        Successful = 0
        Failure = -1
    End Enum

    Public Enum Action
        ''' <summary>
        ''' Numbered from 0 (None, Soft, Hard), so the default value is None.
        ''' </summary>
        None
        Soft
        Hard
    End Enum

    ''' <summary>
    ''' this enumerated type determines the controls used for data entry (grid cell editors, Controls etc.) or the tyoe of controls selected from the
    ''' General Maintenance screen changes some TextBoxes to ComboBoxes etc.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ControlTypesEnum
        ''' <summary>
        ''' None is 0 and is therefore what an unset field holds; the remaining members count up to
        ''' CheckEdit = 6.
        ''' </summary>
        None
        TextBox
        ComboBox
        DateEdit
        TextBoxSearch
        NumberTextBox
        CheckEdit
    End Enum


    Public Enum ActivityStatus
        ''' <summary>
        ''' The square brackets only escape the identifiers and leave the names unchanged. Values
        ''' run from Inactive = 0 to Planning = 4, so a zero-initialised field reads as Inactive.
        ''' </summary>
        [Inactive]
        [Active]
        [Forecasted]
        [Obsolete]
        [Planning]
    End Enum

    Public Enum AccountSegment
        ''' <summary>
        ''' Numbering starts at 1, so 0, the default of any unset field, is not a defined member.
        ''' </summary>
        Account = 1
        CostUnit = 2
        CostCenter = 3
    End Enum

    Public Enum BinStatus
        ''' <summary>
        ''' The only member; GetStringValue(BinStatus.Active) returns "A".
        ''' </summary>
        <StringValue("A")> Active = 1
    End Enum

    Public Enum BurdenType
        Standard = 1
        Current = 2
        Projected = 3
    End Enum

    Public Enum CarrierName
        enumUPS = 1
        enumFedEx = 2
        enumDHL = 3
        enumUSPS = 4
    End Enum

    Public Enum ConfirmShipBillPost
        <StringValue("B")> ConfirmBill = 1
        <StringValue("P")> ConfirmPick = 2
        <StringValue("S")> ConfirmShip = 3

    End Enum

    Public Enum CycleCountPKGPostAction
        ''' <summary>
        ''' NoChange has the same code "C" as CycleCountPostAction.NoChange but the number 1 instead
        ''' of 3. A numeric cast between the two enums therefore does not keep the member; only the
        ''' code does.
        ''' </summary>
        <StringValue("C")> NoChange = 1
    End Enum

    Public Enum CycleCountPostAction
        <StringValue("A")> Add = 1
        <StringValue("D")> Delete = 2
        <StringValue("C")> NoChange = 3
    End Enum

    Public Enum DatePeriodType
        ''' <summary>
        ''' Explicit values 1 to 23 with none skipped. LastMonth and LastYear are 22 and 23, after
        ''' the quarter members, so numeric order does not follow time order.
        ''' </summary>
        Today = 1
        Yesterday = 2
        ThisWeek = 3
        LastWeek = 4
        NextWeek = 5
        ThisMonth = 6
        NextMonth = 7
        ThisWeekNextWeek = 8
        ThisMonthNextMonth = 9
        LastWeekThisWeekNextWeek = 10
        LastMonthThisMonthNextMonth = 11
        AllDates = 12
        DateRange = 13
        GreaterEqualToday = 14
        GreaterToday = 15
        LessEqualToday = 16
        LessToday = 17
        FirstCalQtr = 18
        SecondCalQtr = 19
        ThirdCalQtr = 20
        FourthCalQtr = 21
        LastMonth = 22
        LastYear = 23
    End Enum

    Public Enum DateRangeFilterType
        ''' <summary>
        ''' Numbered from 0 in declaration order, so an unset value reads as MovingRange.
        ''' </summary>
        MovingRange
        Period
        FixedRange
    End Enum

    Public Enum DispositionReasonType
        ReceivingInspection = 1
        MaterialReview = 2
    End Enum

    Public Enum DispositionType
        ''' <summary>
        ''' None = 0 is the default value of this enum.
        ''' </summary>
        None = 0
        Accepted = 1
        Destroyed = 2
        Returned = 3
        Scrapped = 4
        Review = 5
        Reworked = 6
    End Enum

    Public Enum DateGetType
        <StringValue("@@TODAY")> Today = 1
        <StringValue("@@TODAY_PLUS_WEEKDAY")> TodayPlusWeekday = 2
        <StringValue("@@FIRST_OF_MONTH")> FirstOfMonth = 3
        <StringValue("@@LAST_OF_MONTH")> LastDayOfMonth = 4
        <StringValue("@@FIRST_WEEKDAY_THIS_WEEK")> FirstWeekdayThisWeek = 5
        <StringValue("@@LAST_WEEKDAY_THIS_WEEK")> LastWeekdayThisWeek = 6
        <StringValue("@@FIRST_WEEKDAY_THIS_MONTH")> FirstWeekdayThisMonth = 7
        <StringValue("@@LAST_WEEKDAY_THIS_MONTH")> LastWeekdayThisMonth = 8
        <StringValue("@@FIRST_OF_YEAR")> FirstOfYear = 9
        <StringValue("@@LAST_OF_YEAR")> LastOfYear = 10
        <StringValue("@@FIRSTOFNEXTYEAR")> FirstOfNextYear = 11
    End Enum
    Public Enum DocumentSource
        NA = 1
        CustomerOrder = 2
        Internal = 3
        Manufacturing = 4
        PurchaseOrder = 5
        CreditMemo = 6

    End Enum

    Public Enum DocumentSubType
        ''' <summary>
        ''' Numbered from 0, running from None = 0 to InTransitApprovalChange = 13 in the order
        ''' listed.
        ''' </summary>
        None
        Reject
        Staging
        UnconfirmShip
        SelectForBilling
        Change
        ConfirmBill
        ReceivingDisposition
        MaterialReview
        RMA
        POPPicking
        CreditMemo
        InTransit
        InTransitApprovalChange

    End Enum

    Public Enum DocumentType
        Issue = 1
        Receipt = 2
        Transfer = 3
        Allocation = 4
        OnOrdered = 5
        BeginningBalance = 6
        BinAdjustment = 7
        CostAdjustment = 8
        PhysicalCycleCount = 9
        QuantityAdjustment = 10
        ReportedProduction = 11
        LotSerialAdjustment = 12
        WipIssue = 13
        ''' <summary>
        ''' Explicit values decide the numbers, so StageTransfer stays 15 although it is listed
        ''' before ClearAllocations at 14. Values 1 to 16 are all used, and ResetPopAllocations
        ''' jumps to 99.
        ''' </summary>
        StageTransfer = 15
        ClearAllocations = 14
        SelectForBilling = 16
        ResetPopAllocations = 99
    End Enum

    Public Enum EndItemCodesEnum
        esFeatureItem = 1
        esKitItem = 2
        esOther = 3

    End Enum

    Public Enum FilterType
        ''' <summary>
        ''' Numbered from 0, so an unset value reads as StartsWith.
        ''' </summary>
        StartsWith
        Contains
        NotContains
        NotStartsWith
    End Enum

    Public Enum ImOrdBldType
        ''' <summary>
        ''' Numbering starts at 2, so neither 0 nor 1 is a member, and a numeric match against
        ''' Source holds only for ShopFloor (2) and OrderEntry (3).
        ''' </summary>
        <StringValue("S")> ShopFloor = 2
        <StringValue("O")> OrderEntry = 3
        <StringValue("P")> Pop = 4
        <StringValue("C")> CreditMemo = 5
        <StringValue("Q")> Quote = 6
    End Enum

    Public Enum InTransitStatus
        <StringValue("P")> Pending = 1
        <StringValue("A")> Approved = 2
        <StringValue("S")> Shipped = 3
        <StringValue("R")> Received = 4
        <StringValue("C")> Closed = 5
    End Enum

    Public Enum InTransitTransferRoute
        ToTempLocation = 1
        FromTempLocation = 2
        UnShipTempLocation = 3
        UnReceiveToLocation = 4
    End Enum

    Public Enum InventoryCostMethod
        ''' <summary>
        ''' The codes are not always the member's initial: Last maps to "R" and LIFO to "L". Code
        ''' lookups must go through GetStringValue.
        ''' </summary>
        <StringValue("A")> Average = 1
        <StringValue("R")> Last = 2
        <StringValue("S")> Standard = 3
        <StringValue("L")> LIFO = 4
        <StringValue("F")> FIFO = 5
    End Enum

    Public Enum InventoryTagCountStatus
        <StringValue("C")> Counted = 1
        ''' <summary>
        ''' The empty code makes GetStringValue return the same result it gives for a member with no
        ''' attribute.
        ''' </summary>
        <StringValue("")> NotCounted = 2
    End Enum

    Public Enum InventoryTagType
        <StringValue("P")> Physical = 1
        <StringValue("C")> Cycle = 2
    End Enum

    Public Enum ItemCommissionMethod
        <StringValue("A")> Amount = 1
        <StringValue("C")> PercentOfCost = 2
        <StringValue("M")> PercentOfMargin = 3
        <StringValue("P")> PercentOfPrice = 4
    End Enum

    Public Enum KitFeaturePriceOptionsEnum
        esRollupPrice = 1
        esRollupIncludeParent = 2
        esRolledOptionCost = 3
        esNoRollupUseItemLoc = 4
    End Enum

    Public Enum LandedCostType
        ''' <summary>
        ''' ItemVendor is 0 and is therefore the default value of this enum.
        ''' </summary>
        ItemVendor = 0
        InventoryItem = 1
        ItemLocation = 2
        Setup = 3
        Transit = 4
        Vendor = 5
    End Enum

    Public Enum MacolaVersion
        ''' <summary>
        ''' Undetermined is 0, so a version that has not been set reads as Undetermined.
        ''' </summary>
        Undetermined
        Version7x
        VersionES
    End Enum

    Public Enum OECalculateCommissionMethod
        <StringValue("I")> ItemPctAmt = 1
        <StringValue("M")> SaleAmtMinusCostAmt = 2
        <StringValue("S")> TotalSaleAmt = 3
    End Enum

    Public Enum ObjectTrxType
        esPopBackfill = 1
        esPopCreate = 2
        esSfCreateGeneratedOrder = 3
        esPopReleased = 4
        esPoCreate = 5
        ''' <summary>
        ''' esNoTrx is set apart at 99, leaving 6 to 98 free.
        ''' </summary>
        esNoTrx = 99
    End Enum

    Public Enum OeOrderStatus
        Released = 1
        Hold = 2
    End Enum

    Public Enum OeOrderTypeEnum
        <StringValue("O")> Order = 1
        <StringValue("B")> Blanket = 2
        <StringValue("C")> CreditMemo = 3
        <StringValue("I")> Invoice = 4
        <StringValue("M")> Master = 5
        <StringValue("Q")> Quote = 6
    End Enum

    Public Enum OrderLineType
        <StringValue("I")> InventoryItem = 1
        ''' <summary>
        ''' The empty code is indistinguishable from a missing attribute when read through
        ''' GetStringValue.
        ''' </summary>
        <StringValue("")> NonStockedItem = 2
        <StringValue("S")> ServiceItem = 3
    End Enum

    Public Enum PDSStatus
        <StringValue("O")> Order = 1
        <StringValue("S")> Billed = 2
        <StringValue("I")> Invoiced = 3
        <StringValue("P")> Posted = 4
        <StringValue("H")> Hold = 5

    End Enum

    Public Enum POPOrderStatus
        <StringValue("U")> Unreleased = 1
        <StringValue("R")> Released = 2
        <StringValue("P")> Printed = 3
        <StringValue("C")> Closed = 4
        <StringValue("I")> ProductionStarted = 5
        <StringValue("D")> Disassembly = 6
    End Enum

    Public Enum PopBackfillMode
        ''' <summary>
        ''' Numbered from 0, so an unset mode reads as BackfillOnly.
        ''' </summary>
        BackfillOnly
        NoBackfill
        OptionalBackfill
    End Enum

    Public Enum PopCompleteMethodEnum

        ''' <summary>
        ''' Undefined = -1 leaves 0 for AlwaysCompleteOrderWhenReporting, so a zero-initialised
        ''' value reads as that method rather than as Undefined.
        ''' </summary>
        Undefined = -1
        AlwaysCompleteOrderWhenReporting = 0
        CompleteWhenOrderIsFullyReported = 1
        AllowUserToDecideWhenToComplete = 2
        NeverCompleteOrderWhenReporting = 3
    End Enum

    Public Enum PopComponentIssueCloseWarning
        None = 0    ' No Warning
        ''' <summary>
        ''' Members after None count up from 0: OverIssueSoft = 1, OverIssueHard = 2,
        ''' OverIssueAndNoReturnsSoft = 3, OverIssueAndNoReturnsHard = 4.
        ''' </summary>
        OverIssueSoft   ' Soft warning
        OverIssueHard   ' Hard Warning
        OverIssueAndNoReturnsSoft   ' Soft Warning
        OverIssueAndNoReturnsHard   ' Hard Warning
    End Enum

    Public Enum PopComponentIssueWarning
        None = 0
        ''' <summary>
        ''' Implicit values run from CheckIfPartialIssuedHard = 1 to CheckIfFullyIssuedSoft = 4.
        ''' Here Hard comes before Soft, the reverse of the order in PopComponentIssueCloseWarning.
        ''' </summary>
        CheckIfPartialIssuedHard
        CheckIfPartialIssuedSoft
        CheckIfFullyIssuedHard
        CheckIfFullyIssuedSoft
    End Enum

    Public Enum PopDefaultQuantity
        None = 0
        QtyRemaining = 1
        FixedValue = 2
        QuantityPerCube = 3
    End Enum

    Public Enum PopOverProductionWarning
        None = 0
        Hard = 1
        Soft = 2
    End Enum

    Public Enum PPCsTrxType
        ConfirmShip = 0
        UnConfirmShip = 1
    End Enum

    Public Enum Package
        ''' <summary>
        ''' NONE is 1 and the rest count up, from AP = 2 to MC = 13. NONE's empty code reads the
        ''' same as an untagged member.
        ''' </summary>
        <StringValue("")> NONE = 1
        <StringValue("AP")> AP
        <StringValue("AR")> AR
        <StringValue("BB")> BB
        <StringValue("CM")> CM
        <StringValue("AD")> AD
        <StringValue("GL")> GL
        <StringValue("IM")> IM
        <StringValue("OE")> OE
        <StringValue("PO")> PO
        <StringValue("PR")> PR
        <StringValue("PP")> PP
        <StringValue("MC")> MC
    End Enum

    Public Enum PaperOrientationEnum
        ''' <summary>
        ''' The explicit values, not the listing order, decide the number a cast produces, so
        ''' Landscape stays 2 although it is listed before Portrait.
        ''' </summary>
        DefaultPaperOrientation = 0 'System.Drawing.Printing.PaperOrientation.Default
        Landscape = 2 'System.Drawing.Printing.PaperOrientation.Landscape
        Portrait = 1 'System.Drawing.Printing.PaperOrientation.Portrait
    End Enum

    ''' <summary>
    ''' here the values represent the corresponding Macola Journal from which the collect.enum numeric value is assigned.
    ''' We can get the Macola Journal number (page) from the corresponding collect.enum from WSYS
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum PeriodJournalKey
        ''' <summary>
        ''' The first member is 1 and each later member adds one, so Match_journal is 21. For most
        ''' members through Match_journal, the code is the member name in mixed case.
        ''' </summary>
        <StringValue("ES_PO_Receiving_Trx_Processing")> ES_PO_RECEIVING_TRX_PROCESSING = 1
        <StringValue("ES_IM_Trx_Processing")> ES_IM_TRX_PROCESSING
        <StringValue("ES_IM_Physical_Count_Proc")> ES_IM_PHYSICAL_COUNT_PROC
        <StringValue("ES_Order_Entry_Sales_Journal")> ES_ORDER_ENTRY_SALES_JOURNAL
        <StringValue("ES_OE_Processing_Sales_Journal")> ES_OE_PROCESSING_SALES_JOURNAL
        <StringValue("ES_POP_Production_Trx_Posting")> ES_POP_PRODUCTION_TRX_POSTING
        <StringValue("ES_POP_Work_Order_Processing")> ES_POP_WORK_ORDER_PROCESSING
        <StringValue("ES_AP_Check_Register")> ES_AP_Check_Register
        <StringValue("ES_AP_Check_Voiding_Register")> ES_AP_Check_Voiding_Register
        <StringValue("ES_AP_Open_Item_Adjust_Reg")> ES_AP_Open_Item_Adjust_Reg
        <StringValue("ES_AP_Trx_Register")> ES_AP_Trx_Register
        <StringValue("ES_AR_Cash_Receipts_Journal")> ES_AR_Cash_Receipts_Journal
        <StringValue("ES_AR_Finance_Charges_Journal")> ES_AR_Finance_Charges_Journal
        <StringValue("ES_AR_Sales_Journal")> ES_AR_Sales_Journal
        <StringValue("ES_AR_Service_Journal")> ES_AR_Service_Journal
        <StringValue("ES_Cost_Activity_Trx_Journal")> ES_Cost_Activity_Trx_Journal
        <StringValue("ES_IM_Physical_Count_Process")> ES_IM_Physical_Count_Process
        <StringValue("ES_Order_Entry_Cash_Journal")> ES_Order_Entry_Cash_Journal
        <StringValue("ES_Payroll_Manual_Register")> ES_Payroll_Manual_Register
        <StringValue("ES_Payroll_Register")> ES_Payroll_Register
        <StringValue("Match_journal")> Match_journal
        ''' <summary>
        ''' From here the codes are single characters, "1" to "9" and then "A" to "D", while the
        ''' numbers continue from 22 to 34. For example, PROG_GL_PRD_KEY has the number 22 and the
        ''' code "1".
        ''' </summary>
        <StringValue("1")> PROG_GL_PRD_KEY
        <StringValue("2")> PROG_AR_PRD_KEY
        <StringValue("3")> PROG_AP_PRD_KEY
        <StringValue("4")> PROG_PR_PRD_KEY
        <StringValue("5")> PROG_AD_PRD_KEY
        <StringValue("6")> PROG_BB_PRD_KEY
        <StringValue("7")> PROG_CM_PRD_KEY
        <StringValue("8")> PROG_IM_PRD_KEY
        <StringValue("9")> PROG_OE_PRD_KEY
        <StringValue("A")> PROG_PO_PRD_KEY
        <StringValue("B")> PROG_BM_PRD_KEY
        <StringValue("C")> PROG_JE_PRD_KEY
        <StringValue("D")> PROG_MC_PRD_KEY
    End Enum

    ''' <summary>
    ''' use this enum to process package line/trx tables
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum PkgLinTrxAction

        ''' <summary>
        ''' Members 5 to 13 share both number and code with PkgTrxAction. Add = 4 and Transfer = 14,
        ''' however, collide with PkgTrxAction.Build and PutOnHold, so numeric casts between the two
        ''' are only valid in the 5 to 13 range.
        ''' </summary>
        <StringValue("Add")> Add = 4
        <StringValue("Move")> Move = 5
        <StringValue("IssPop")> PopIssue = 6
        <StringValue("IssSF")> SFIssue = 7
        <StringValue("Ship")> Ship = 8
        <StringValue("StgShip")> StageShipping = 9
        <StringValue("StgPro")> StageProduction = 10
        <StringValue("IssPart")> IssuePartial = 11
        <StringValue("LetDownW")> LetDownWhole = 12
        <StringValue("LetDownP")> LetDownPartial = 13
        <StringValue("Transfer")> Transfer = 14
        <StringValue("Removed")> Removed = 15
        <StringValue("QtyChg")> QtyChanged = 16
        <StringValue("CountAdj")> CountAdj = 20
    End Enum

    Public Enum PkgLinTrxType
        ''' <summary>
        ''' Same numbers and codes as PkgSlTrxType. PkgLsTrxType has no UnconfirmShipped, so from
        ''' Add onward its numbers are one lower for the same code.
        ''' </summary>
        <StringValue("T")> Transfer = 1
        <StringValue("I")> Issue = 2
        <StringValue("R")> Returned = 3
        <StringValue("S")> Ship = 4
        <StringValue("U")> UnconfirmShipped = 5
        <StringValue("A")> Add = 6
        <StringValue("D")> Delete = 7
        <StringValue("Q")> QtyAdjustment = 8
    End Enum

    Public Enum PkgLsTrxType
        ''' <summary>
        ''' Without an UnconfirmShipped member, Add is 5, Delete is 6 and QtyAdjustment is 7. This
        ''' differs from PkgLinTrxType, so convert between them by code, not by number.
        ''' </summary>
        <StringValue("T")> Transfer = 1
        <StringValue("I")> Issue = 2
        <StringValue("R")> Returned = 3
        <StringValue("S")> Ship = 4
        <StringValue("A")> Add = 5
        <StringValue("D")> Delete = 6
        <StringValue("Q")> QtyAdjustment = 7
    End Enum

    Public Enum PkgSlTrxType
        <StringValue("T")> Transfer = 1
        <StringValue("I")> Issue = 2
        <StringValue("R")> Returned = 3
        <StringValue("S")> Ship = 4
        <StringValue("U")> UnconfirmShipped = 5
        <StringValue("A")> Add = 6
        <StringValue("D")> Delete = 7
        <StringValue("Q")> QtyAdjustment = 8
    End Enum

    Public Enum PkgTrxAction
        ''' <summary>
        ''' Starts at 0, unlike the other package enums, so an unset value reads as Create.
        ''' </summary>
        <StringValue("Create")> Create = 0
        <StringValue("Split")> Split = 1
        <StringValue("Destroy")> Destroy = 2
        <StringValue("Consolid")> Consolidate = 3
        <StringValue("Build")> Build = 4
        <StringValue("Move")> Move = 5
        <StringValue("IssPop")> PopIssue = 6
        <StringValue("IssSF")> SFIssue = 7
        <StringValue("Ship")> Ship = 8
        <StringValue("StgShip")> StageShipping = 9
        <StringValue("StgPro")> StageProduction = 10
        <StringValue("IssPart")> IssuePartial = 11
        <StringValue("LetDownW")> LetDownWhole = 12
        <StringValue("LetDownP")> LetDownPartial = 13
        <StringValue("OnHold")> PutOnHold = 14
        <StringValue("OffHold")> ReleaseFromHold = 15
        <StringValue("BinChg")> BinChange = 16
        <StringValue("LineAdd")> LineAdd = 17
        <StringValue("LineRmvd")> LineRmvd = 18
        <StringValue("QtyAdj")> QtyAdj = 19
    End Enum

    Public Enum PkgTrxType
        ''' <summary>
        ''' Shares 1 to 7 and their codes with PkgLinTrxType, but 8 is BinAssignment ("B") here
        ''' instead of QtyAdjustment ("Q").
        ''' </summary>
        <StringValue("T")> Transfer = 1
        <StringValue("I")> Issue = 2
        <StringValue("R")> Returned = 3
        <StringValue("S")> Ship = 4
        <StringValue("U")> UnconfirmShipped = 5
        <StringValue("A")> Add = 6
        <StringValue("D")> Delete = 7
        <StringValue("B")> BinAssignment = 8
        <StringValue("L")> LineChange = 9
        <StringValue("P")> ParentAssignment = 10
    End Enum

    Public Enum PreloadTrxType
        ''' <summary>
        ''' Every code equals its member name, so GetStringValue and ToString return the same text
        ''' for this enum.
        ''' </summary>
        <StringValue("IMISSUE")> IMISSUE = 1
        <StringValue("IMRECEIPT")> IMRECEIPT = 2
        <StringValue("IMTRANSFER")> IMTRANSFER = 3
        <StringValue("ITRECEIVE")> ITRECEIVE = 4
        <StringValue("ITSHIP")> ITSHIP = 5
        <StringValue("OESHIP")> OESHIP = 6
        <StringValue("PKGPACKPALLET")> PKGPACKPALLET = 7
        <StringValue("PORECEIPT")> PORECEIPT = 8
        <StringValue("PPISSUE")> PPISSUE = 9
        <StringValue("PPPROD")> PPPROD = 10
        <StringValue("PPRETURN")> PPRETURN = 11
        <StringValue("SFACTIVITY")> SFACTIVITY = 12
        <StringValue("SFISSUE")> SFISSUE = 13
        <StringValue("SFRETURN")> SFRETURN = 14
    End Enum

    Public Enum PriceAmtOrQtyEnum
        esQuantity = 1
        esAmount = 2

    End Enum
    Public Enum PriceBasisEnum
        esDiscount = 1
        esFlatAmountDiscount = 2
        esMarkup = 3
        esPrice = 4
    End Enum

    Public Enum PriceCodeCostTypeEnum
        esStandard = 1
        esAverage = 2
        esLast = 3

    End Enum

    Public Enum PriceCodeUseEnum
        esNone = 1
        esBest = 2
        esPriority = 3
    End Enum

    Public Enum PriceMethodEnum
        esWholeOrder = 1
        esLineItem = 2
        esProdCat = 3
    End Enum

    Public Enum QuoteCurrentCostPrice
        <StringValue("B")> Both = 1
        <StringValue("C")> Cost = 2
        <StringValue("N")> Neither = 3
        <StringValue("P")> Price = 4

    End Enum

    Public Enum ReCalcForWholeOrderPricing
        ''' <summary>
        ''' No explicit values, so NoRecalc = 0, ProductCategory = 1 and WholeOrderQty = 2, and an
        ''' unset value reads as NoRecalc.
        ''' </summary>
        <StringValue("N")> NoRecalc
        <StringValue("P")> ProductCategory
        <StringValue("W")> WholeOrderQty

    End Enum

    Public Enum ScreenStyle
        Standard = 0
        Agility = 1
    End Enum

    Public Enum SelectBillingMode
        CalculateOnly = 1
        LineItemSelect = 2
        FinalPost = 3
        HeaderUpdate = 4
    End Enum

    Public Enum SerialLotStatus
        <StringValue("A")> Available = 1
        <StringValue("H")> ManualHold = 2
    End Enum

    Public Enum SerialLotBuildType
        StaticGlobal = 1
        LookupTableColumn = 2
        DateValue = 3
        TimeValue = 4
        SeqGlobal = 5
        PocketEsFields = 6
        Year = 7
        Month = 8
        Day = 9
        JulianDate = 10
        MacolaImSetup = 11
        Manual = 12
        JulianDay = 13
        DayOfWeekMonday = 14
        DayOfWeekSunday = 15
    End Enum

    Public Enum SerialLotDefinitionType
        ''' <summary>
        ''' Undefined is 0, so an unset definition type reads as Undefined.
        ''' </summary>
        Undefined = 0
        IMSetup = 1
        Manual = 2
        FenbenexBuild = 3
    End Enum

    Public Enum SerialLotIssuePackages
        ''' <summary>
        ''' Pickpack = 1 here, while SerialLotPackages uses 1 for PurchaseOrder; only 2 to 4 match
        ''' by number between the two enums.
        ''' </summary>
        Pickpack = 1
        InventoryMaintenance = 2
        ShopFloor = 3
        POP = 4
    End Enum
    Public Enum SerialLotPackages
        PurchaseOrder = 1
        InventoryMaintenance = 2
        ShopFloor = 3
        POP = 4
    End Enum
    Public Enum SerialOrLot
        <StringValue("S")> Serial = 1
        <StringValue("L")> Lot = 2
        <StringValue("N")> Neither = 3
    End Enum

    Public Enum SortOrder
        ''' <summary>
        ''' Ascending is 0 and is therefore the default sort order.
        ''' </summary>
        Ascending = 0
        Descending = 1
    End Enum

    Public Enum Source
        ''' <summary>
        ''' The numbers 1 to 5 match those in TrxSourceIssue and TrxSourceReceipt, so casting
        ''' between them keeps the member name. The codes "IM", "SF", "OE", "PP" and "PO" come only
        ''' from the attribute.
        ''' </summary>
        <StringValue("IM")> Inventory = 1
        <StringValue("SF")> ShopFloor = 2
        <StringValue("OE")> OrderEntry = 3
        <StringValue("PP")> POP = 4
        <StringValue("PO")> PurchaseOrder = 5
    End Enum
    Public Enum TaxApplyMinMaxTo
        Item = 1
        TotalSalesPurch = 2
    End Enum

    Public Enum TaxCalculateBasis
        SalesPurchAmt = 1
        SalesPurchAmtPlusTax = 2

    End Enum

    Public Enum TaxMethod
        PercentOfSalesPurchAmt = 1
        PercentOfCostAmount = 2
        AmountPerUnit = 3
    End Enum

    Public Enum TaxOptions
        TaxableTax = 1
        TaxFreight = 2
        TaxMiscellanousCharges = 3

    End Enum

    Public Enum TimeCardType
        Holiday = 1
        Sick = 2
        Vacation = 3
        Work = 4

    End Enum

    Public Enum TransactionAction
        ''' <summary>
        ''' No member has the value 2; NoTransaction is 3.
        ''' </summary>
        Commit = 0
        Rollback = 1
        NoTransaction = 3
    End Enum

    Public Enum TrxSourceAllocation
        Inventory = 1
        ''' <summary>
        ''' Values are explicit, so OrderEntry stays 3 and ShopFloor stays 2 despite the listing
        ''' order. Both match the numbering of Source.
        ''' </summary>
        OrderEntry = 3
        ShopFloor = 2
        POP = 4
    End Enum

    Public Enum TrxSourceBinAdjust
        Inventory = 1
    End Enum

    Public Enum TrxSourceIssue
        Inventory = 1
        ShopFloor = 2
        OrderEntry = 3
        POP = 4
        PurchaseOrder = 5
    End Enum

    Public Enum TrxSourceOnOrder
        ''' <summary>
        ''' Has no member at 3, so OrderEntry from the other source enums has no counterpart here.
        ''' </summary>
        Inventory = 1
        ShopFloor = 2
        POP = 4
        PurchaseOrder = 5
    End Enum

    Public Enum TrxSourceReceipt
        Inventory = 1
        ShopFloor = 2
        OrderEntry = 3
        POP = 4
        PurchaseOrder = 5
    End Enum

    Public Enum TrxSourceSLAdjust
        Inventory = 1
    End Enum

    Public Enum TrxSourceTransfer
        Inventory = 1
    End Enum

    Public Enum FenbenexApplication
        ''' <summary>
        ''' Other is 0 and is therefore what an unset application value holds.
        ''' </summary>
        Other
        Agility
        AgilityDesigner
        FormStudio
        AgilityMobile
    End Enum

    Public Enum FenbenexLicenseCode
        ''' <summary>
        ''' Distribution is 1 and the rest count up in the order listed, ending at Agility_Analytics
        ''' = 13; reordering them changes every later number.
        ''' </summary>
        Distribution = 1
        Distribution_SDK
        SerialLot
        PickPack
        SFC
        SFC_SDK
        POP
        POP_SDK
        Agility_Fenbenex
        Agility_Developer
        Agility_Administrator
        Agility_EndUser
        Agility_Analytics
    End Enum

    Public Enum FenbenexPackage
        ''' <summary>
        ''' Unknown is 0 and the rest count up from Pickpack = 1 to PocketES = 8.
        ''' </summary>
        Unknown = 0
        Pickpack
        PopDesktop
        Agility
        ShopfloorDesktop
        PickTickets
        AgilityDesigner
        FormStudio
        PocketES
    End Enum

#End Region

#Region " Dispose Methods "
    ''' <summary>
    ''' Guards Dispose(Boolean) so that its body runs at most once per instance.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch is empty because the class holds no managed resources to release.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' Set outside the check, so a second Dispose call simply finds it already True and does
        ' nothing further.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Called after Dispose(True) so the garbage collector does not schedule finalization for
        ' an object that has already been cleaned up.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
