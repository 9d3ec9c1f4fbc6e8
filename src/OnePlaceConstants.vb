''' <summary>
''' One Place Constants
''' </summary>
''' <remarks></remarks>
Public Class OnePlaceConstants
    ''' <summary>
    ''' Base layout Name
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BASE_LAYOUT_NAME As String = "[Default]"

    'Font Constants
    ''' <summary>
    ''' font for AutoCAD
    ''' </summary>
    ''' <remarks></remarks>
    Public Const FONT_TAHOMA As String = "Tahoma"
    ''' <summary>
    ''' Font for NiceLabel
    ''' </summary>
    ''' <remarks></remarks>
    Public Const FONT_HELVETICA As String = "Helvetica"
    ''' <summary>
    ''' Default font for Microsoft apps (e.g., Word/Excel)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const FONT_CALIBRI As String = "Calibri"

    ''' <summary>
    ''' Agility Designer Settings
    ''' </summary>
    ''' <remarks></remarks>
    Public Const AGILITY_DESIGNER_SETTINGS As String = "AgilityDesinger.xml"
    ''' <summary>
    ''' Name of Explorer Menu File
    ''' </summary>
    ''' <remarks></remarks>
    Public Const AGILITY_EXPLORER_MENU As String = "AgilityExplorerMenu5.xml"

    ''' <summary>
    ''' Link value source constant
    ''' </summary>
    ''' <remarks></remarks>
    Public Const LINK_VALUE_SOURCE_VIEW As String = "VIEW"
    ''' <summary>
    ''' Along with LINK_VALUE_SOURCE_VIEW, these four codes name where a linked value comes from.
    ''' Code compares against the string values, not the constant names, so changing a value changes
    ''' what matches.
    ''' </summary>
    Public Const LINK_VALUE_SOURCE_VARIABLE As String = "VAR"
    Public Const LINK_VALUE_SOURCE_FIELD As String = "FIELD"
    Public Const LINK_VALUE_SOURCE_NA As String = "NA"

    ''' <summary>
    ''' Button type constant
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BUTTON_TYPE_VIEW As String = "V"
    ''' <summary>
    ''' Button types are single letters, and each letter is distinct within this group, so one
    ''' character is enough to tell the types apart.
    ''' </summary>
    Public Const BUTTON_TYPE_TRX As String = "T"
    Public Const BUTTON_TYPE_PLUGIN As String = "X"
    Public Const BUTTON_TYPE_URL As String = "U"
    Public Const BUTTON_TYPE_EXACT As String = "E"

    ''' <summary>
    ''' Button location constants
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BUTTON_LOC_HYPERLINK As String = "H"
    ''' <summary>
    ''' Location letters reuse letters from other groups: "T" is also BUTTON_TYPE_TRX, and "B" is
    ''' also REFRESH_STYLE_BOTTOM. A code therefore has meaning only together with the group it is
    ''' read against.
    ''' </summary>
    Public Const BUTTON_LOC_TOOLBAR_TOP As String = "T"
    Public Const BUTTON_LOC_LINKBAR As String = "L"
    Public Const BUTTON_LOC_NAVBAR As String = "N"
    Public Const BUTTON_LOC_DIALOG As String = "D"
    Public Const BUTTON_LOC_GRIDROW As String = "R"
    Public Const BUTTON_LOC_RIBBON As String = "B"

    ''' <summary>
    ''' Rule type constants
    ''' </summary>
    ''' <remarks></remarks>
    Public Const RULE_VISIBLE As String = "VISISBLE"
    ''' <summary>
    ''' Unlike the button codes, rule types are whole uppercase words.
    ''' </summary>
    Public Const RULE_ENABLED As String = "ENABLED"
    Public Const RULE_REQUIRED As String = "REQUIRED"
    Public Const RULE_DECIMAL As String = "DECIMAL"
    Public Const RULE_CONDITION As String = "CONDITION"

    ''' <summary>
    ''' Refresh constants
    ''' </summary>
    ''' <remarks></remarks>
    Public Const REFRESH_STYLE_TOP As String = "T"
    ''' <summary>
    ''' Refresh styles use the same one-letter scheme as buttons, with "T", "B" and "L" for top,
    ''' bottom and last.
    ''' </summary>
    Public Const REFRESH_STYLE_BOTTOM As String = "B"
    Public Const REFRESH_STYLE_LAST As String = "L"

    ''' <summary>
    ''' Common Constants
    ''' </summary>
    ''' <remarks></remarks>
    'Object Types

    Public Const TABLE_REAL_NAME As String = "TableRealName"

    ''' <summary>
    ''' Most object type values match their constant names. CALENDAR ("CAL"), EXTERNAL_CONTROL
    ''' ("EXTERNAL"), OBJECT_TRX ("OBJ_TRX") and OBJECT_EVENT ("OBJ_EVENT") do not, so a lookup by
    ''' stored value must use these strings.
    ''' </summary>
    Public Const DIALOG As String = "DIALOG"
    Public Const PIVOT As String = "PIVOT"
    Public Const PIVOT_GRAPH As String = "PIVOT_GRAPH"
    Public Const GRID As String = "GRID"
    Public Const GRID_DIALOG As String = "GRID_DIALOG"
    Public Const HEADER_DETAIL As String = "HEADER_DETAIL"
    Public Const PANEL As String = "PANEL"
    Public Const GRID_PROCESS As String = "GRID_PROCESS"
    Public Const POP_GANTT As String = "POP_GANTT"
    Public Const GRAPH As String = "GRAPH"
    Public Const SEARCH As String = "SEARCH"
    Public Const FORM As String = "FORM"
    Public Const CALENDAR As String = "CAL"        'Used for Gantt, if needing a view for calendar
    Public Const CRYSTAL As String = "CRYSTAL"
    Public Const DASHBOARD As String = "DASHBOARD"
    Public Const EXPLORER As String = "EXPLORER"
    Public Const GAUGE As String = "GAUGE"
    ''' <summary>
    ''' "EXTERNAL" is also the value of TRX_TYPE_EXTERNAL, so a bare string comparison cannot tell
    ''' an external control from an external transaction type.
    ''' </summary>
    Public Const EXTERNAL_CONTROL As String = "EXTERNAL"
    Public Const OBJECT_TRX As String = "OBJ_TRX"
    Public Const DATA_QUERY As String = "DATA_QUERY"
    Public Const STORED_PROC As String = "STORED_PROC"
    Public Const BUTTON As String = "BUTTON"
    Public Const SUMMARY As String = "SUMMARY"
    Public Const OUTLOOK As String = "OUTLOOK"
    Public Const WINFORM As String = "WINFORM"
    Public Const NICELABEL As String = "NICELABEL"
    Public Const PICKPACK As String = "PICKPACK"
    Public Const OBJECT_EVENT As String = "OBJ_EVENT"
    Public Const SQL_SCRIPT As String = "SQL_SCRIPT"
    Public Const OE_LINE_GRID As String = "OE_LINE_GRID"
    Public Const GANTT As String = "GANTT"
    Public Const ANALYTIC_DASHBOARD As String = "ANALYTIC_DASHBOARD"

    ''' <summary>
    ''' Trx Type Constants
    ''' </summary>
    ''' <remarks></remarks>
    Public Const TRX_TYPE_IM_ISSUE As String = "IM-ISSUE"
    ''' <summary>
    ''' Transaction type values join a module prefix and an action with hyphens, for example "IM-"
    ''' plus "RECEIPT" gives "IM-RECEIPT".
    ''' </summary>
    Public Const TRX_TYPE_IM_RECEIPT As String = "IM-RECEIPT"
    Public Const TRX_TYPE_IM_TRANS As String = "IM-TRANS"

    Public Const TRX_TYPE_POP_PRODUCTION As String = "POP-PRODUCTION"
    Public Const TRX_TYPE_POP_MAT_ISSUE As String = "POP-MAT-ISSUE"
    Public Const TRX_TYPE_POP_MAT_RETURN As String = "POP-MAT-RETURN"
    ''' <summary>
    ''' The release code is shortened to "POP-REL", while the other production codes spell out the
    ''' action in full.
    ''' </summary>
    Public Const TRX_TYPE_POP_RELEASE As String = "POP-REL"
    Public Const TRX_TYPE_POP_CREATE As String = "POP-CREATE"
    Public Const TRX_TYPE_POP_CREATE_I As String = "POP-CREATE-I"
    Public Const TRX_TYPE_POP_CLOSE As String = "POP-CLOSE"
    Public Const TRX_TYPE_POP_REPRINT As String = "POP-REPRINT"

    Public Const TRX_TYPE_OE_LINE_CHANGE = "OE-LINE-CHANGE"
    Public Const TRX_TYPE_PO_RECEIPT = "PO-RECEIPT"
    ''' <summary>
    ''' These order fields start with "@!", while the return type markers below start with "@"
    ''' alone, which keeps the two sets of tokens apart.
    ''' </summary>
    Public Const OE_TRX_ORD_TYPE As String = "@!ORDER_TYPE"
    Public Const OE_TRX_ORD_NO As String = "@!ORDER_NO"
    Public Const OE_TRX_ORD_ITEM_NO As String = "@!ITEM_NO"
    Public Const TRX_TYPE_OE_CONFIRM_SHIP As String = "OE-CONFIRM-SHIP"
    Public Const TRX_TYPE_OE_CONFIRM_BILL As String = "OE-CONFIRM-BILL"
    Public Const TRX_TYPE_OE_SELECT_BILLING As String = "OE-SELECT-BILLING"
    Public Const TRX_TYPE_OE_UNCONFIRM_SHIP As String = "OE-UNCONFIRM-SHIP"
    Public Const TRX_TYPE_OE_FILL_BO As String = "OE-FILLBO"
    Public Const TRX_TYPE_SF_REPORT As String = "SF-REPORT"
    Public Const TRX_TYPE_SF_MAT_ISSUE As String = "SF-MAT-ISSUE"
    Public Const TRX_TYPE_SF_MAT_RETURN As String = "SF-MAT-RETURN"
    ''' <summary>
    ''' This shares its value with EXTERNAL_CONTROL in the object types above.
    ''' </summary>
    Public Const TRX_TYPE_EXTERNAL As String = "EXTERNAL"

    ''' <summary>
    ''' Return type markers all begin with "@" and otherwise match their constant names in
    ''' uppercase.
    ''' </summary>
    Public Const RTN_TYPE_ERR_MSG As String = "@ERR_MSG"
    Public Const RTN_TYPE_ORDER_NO As String = "@ORDER_NO"
    Public Const RTN_TYPE_COUNT As String = "@COUNT"
    Public Const RTN_TYPE_BOOLEAN As String = "@BOOLEAN"
    Public Const RTN_TYPE_TEXT As String = "@TEXT"
    Public Const RTN_TYPE_NUMBER As String = "@NUMBER"
    Public Const RTN_TYPE_RECEIVER As String = "@RECEIVER"
    Public Const RTN_TYPE_PACKAGE As String = "@PACKAGE"
    Public Const RTN_TYPE_POST_TRX_MSG As String = "@POST_TRX_MSG"

    ''' <summary>
    ''' This "N/A" is a different string from LINK_VALUE_SOURCE_NA, which is "NA", so the two do not
    ''' compare equal.
    ''' </summary>
    Public Const NA As String = "N/A"
    ''' <summary>
    ''' Transaction screen mode
    ''' </summary>
    ''' <remarks></remarks>

    Public Const TRX_SCR_MODE_NONE As String = ""
    ''' <summary>
    ''' The short screen modes are digit strings, with "-1" for loading and an empty string for
    ''' none. Each has a matching _FULL label below; for example, "3" pairs with "Change".
    ''' </summary>
    Public Const TRX_SCR_MODE_ADD As String = "1"
    Public Const TRX_SCR_MODE_DELETE As String = "2"
    Public Const TRX_SCR_MODE_CHANGE As String = "3"
    Public Const TRX_SCR_MODE_LOADING As String = "-1"

    ''' <summary>
    ''' These are display labels. ADD_FULL_REPETITIVE and EXECUTING_TRX have no short-code partner
    ''' above, so they cannot be reached by mapping from a digit code.
    ''' </summary>
    Public Const TRX_SCR_MODE_NONE_FULL As String = ""
    Public Const TRX_SCR_MODE_ADD_FULL As String = "Add"
    Public Const TRX_SCR_MODE_ADD_FULL_REPETITIVE As String = "Add(Repetitive)"
    Public Const TRX_SCR_MODE_DELETE_FULL As String = "Delete"
    Public Const TRX_SCR_MODE_CHANGE_FULL As String = "Change"
    Public Const TRX_SCR_MODE_LOADING_FULL As String = "Loading"
    Public Const TRX_SCR_MODE_EXECUTING_TRX As String = "Executing Transaction"

    ''' <summary>
    ''' Transaction Grid Events
    ''' </summary>
    ''' <remarks></remarks>
    Public Const TRX_GRID_EVENT_BEFORE_ADD As String = "BEFORE_ADD"
    ''' <summary>
    ''' Add events come in before, during and after forms; CHANGE has only the single form.
    ''' </summary>
    Public Const TRX_GRID_EVENT_ADD As String = "ADD"
    Public Const TRX_GRID_EVENT_AFTER_ADD As String = "AFTER_ADD"
    Public Const TRX_GRID_EVENT_CHANGE As String = "CHANGE"

    ''' <summary>
    ''' Delete events mirror the add events, with before, during and after values.
    ''' </summary>
    Public Const TRX_GRID_EVENT_BEFORE_DELETE As String = "BEFORE_DELETE"
    Public Const TRX_GRID_EVENT_DELETE As String = "DELETE"
    Public Const TRX_GRID_EVENT_AFTER_DELETE As String = "AFTER_DELETE"
    Public Const TRX_GRID_EVENT_FIELD_GOT_FOCUS As String = "GOT_DELETE"
    Public Const TRX_GRID_EVENT_FIELD_LOST_FOCUS As String = "LOST_DELETE"
    Public Const TRX_GRID_EVENT_AFTER_ITEM_VALIDATED As String = "AFTER_ITEM_NO_VALIDATED"
    ''' <summary>
    ''' The header event value carries an "OE_" prefix that no other grid event value in this group
    ''' has.
    ''' </summary>
    Public Const TRX_GRID_EVENT_HEADER As String = "OE_HEADER"

End Class
