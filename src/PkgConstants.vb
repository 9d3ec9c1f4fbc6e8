''' <summary>
''' Holds the fixed codes and texts shared across the packing and shipping code, exposed as a COM
''' class through the three GUIDs below. There is no logic or state here, only constants: numeric
''' payment, service and carrier-type codes, one-letter status codes, command strings for the
''' package tree, and user-facing error messages. Callers store or compare these values, so changing
''' a value changes what existing stored codes mean. Several numeric sets reuse the same small
''' numbers; read each value in the context of its own set.
''' </summary>
<ComClass(PkgConstants.ClassId, PkgConstants.InterfaceId, PkgConstants.EventsId)> _
Public Class PkgConstants

#Region "   Guids"
    ''' <summary>
    ''' Com class guids
    ''' </summary>
    ''' <remarks>
    ''' If a member function is added to the interface, both the InterfaceID and the EventsID should be changed,
    ''' This will enable the old interface to coexist with the new interface.
    ''' Use the middle text from the tools then guid generator
    ''' </remarks>
    Public Const ClassId As String = "9c363fc8-3b37-403c-837d-0c1e201c1052"
    ''' <summary>
    ''' ComClass takes these three values in the order class, interface, events, so swapping two of
    ''' them registers the class under the wrong identity.
    ''' </summary>
    Public Const InterfaceId As String = "39869396-5317-46b2-80b0-db444d6f06b7"
    ''' <summary>
    ''' ComClass receives an events identifier even though the class declares no events.
    ''' </summary>
    Public Const EventsId As String = "b104293f-992a-48f9-ab71-ab1d762fb022"
#End Region

#Region "   Constants"
    ''' <summary>
    ''' Payment codes are numbered per carrier and overlap: 0 is UPS prepaid, FedEx sender and USPS
    ''' prepaid. Read a code together with its carrier type. The values 10 and 11 mean the same
    ''' thing for all three carriers. -1 stands for no code.
    ''' </summary>
    Public Const PAYMENT_CODE_UPS_PREPAID As Short = 0
    ''' <summary>
    ''' UPS uses 0 through 3 and then jumps to 10; values 4 to 9 have no UPS payment meaning here.
    ''' </summary>
    Public Const PAYMENT_CODE_UPS_FREIGHT_COLLECT As Short = 1
    Public Const PAYMENT_CODE_UPS_CONSIGEE_BILLED As Short = 2
    Public Const PAYMENT_CODE_UPS_THIRD_PARTY As Short = 3
    Public Const PAYMENT_CODE_UPS_NO_FREIGHT As Short = 10
    Public Const PAYMENT_CODE_UPS_FREIGHT_PAY_CODE As Short = 11
    ''' <summary>
    ''' The value is -1 rather than 0 because 0 is a real payment code for every carrier, so 0
    ''' cannot mean that no code was chosen.
    ''' </summary>
    Public Const PAYMENT_CODE_UNDEFINED As Short = -1


    ''' <summary>
    ''' Listed out of numeric order: RECEIPIENT is 2 and THIRD_PARTY is 3. Only the values count.
    ''' </summary>
    Public Const PAYMENT_CODE_FEDEX_SENDER As Short = 0
    ''' <summary>
    ''' FedEx collect is 1, the same number as UPS freight collect, so the two compare equal if the
    ''' carrier type is ignored.
    ''' </summary>
    Public Const PAYMENT_CODE_FEDEX_COLLECT As Short = 1
    Public Const PAYMENT_CODE_FEDEX_THIRD_PARTY As Short = 3
    Public Const PAYMENT_CODE_FEDEX_RECEIPIENT As Short = 2
    Public Const PAYMENT_CODE_FEDEX_NO_FREIGHT As Short = 10
    Public Const PAYMENT_CODE_FEDEX_FREIGHT_PAY_CODE As Short = 11

    ''' <summary>
    ''' USPS defines only prepaid plus the shared 10 and 11; a USPS shipment carrying 1, 2 or 3 has
    ''' no USPS meaning here.
    ''' </summary>
    Public Const PAYMENT_CODE_USPS_PREPAID As Short = 0
    Public Const PAYMENT_CODE_USPS_NO_FREIGHT As Short = 10
    Public Const PAYMENT_CODE_USPS_FREIGHT_PAY_CODE As Short = 11


#Region "   Carrier Services"


    ''' <summary>
    ''' Service codes form one numbering shared by all carriers, so each value names exactly one
    ''' service. 0-12 and 37-42 are UPS, 13-30, 58, 80 and 81 are FedEx, and 43-59 (except 58) are
    ''' USPS. A new service needs a value not used here.
    ''' </summary>
    Public Const SERVICE_Next_Day_Air_UPS As Short = 0
    ''' <summary>
    ''' A test such as Case 0 To 12 picks out exactly this UPS block. For example, 6 is UPS Ground,
    ''' while FedEx Ground is 21.
    ''' </summary>
    Public Const SERVICE_Next_Day_Air_Early_AM_UPS As Short = 1
    Public Const SERVICE_Next_Day_Air_Saver_UPS As Short = 2
    Public Const SERVICE_2_Day_Air_UPS As Short = 3
    Public Const SERVICE_2_Day_Air_AM_UPS As Short = 4
    Public Const SERVICE_3_Day_Select_UPS As Short = 5
    Public Const SERVICE_Ground_UPS As Short = 6
    Public Const SERVICE_Worldwide_Express_Plus_UPS As Short = 7
    Public Const SERVICE_Worldwide_Express_UPS As Short = 8
    Public Const SERVICE_Worldwide_Saver_UPS As Short = 9
    Public Const SERVICE_Worldwide_Expedited_UPS As Short = 10
    Public Const SERVICE_Intl_Economy_UPS As Short = 11
    Public Const SERVICE_Standard_UPS As Short = 12

    ''' <summary>
    ''' FedEx takes the contiguous run 13 to 30. Its other services, 58, 80 and 81, sit outside that
    ''' run, so a range test on 13 To 30 misses them.
    ''' </summary>
    Public Const SERVICE_First_Overnight_FedEx As Short = 13
    Public Const SERVICE_Priority_Overnight_FedEx As Short = 14
    Public Const SERVICE_Standard_Overnight_FedEx As Short = 15
    Public Const SERVICE_2Day_FedEx As Short = 16
    Public Const SERVICE_Express_Saver_FedEx As Short = 17

    Public Const SERVICE_1_Day_Freight_FedEx As Short = 18
    Public Const SERVICE_2_day_Freight_FedEx As Short = 19
    Public Const SERVICE_3_day_Freight_FedEx As Short = 20
    Public Const SERVICE_Ground_FedEx As Short = 21
    Public Const SERVICE_Home_Delivery_FedEx As Short = 22
    Public Const SERVICE_Extra_Hours_FedEx As Short = 23
    Public Const SERVICE_International_First_FedEx As Short = 24
    Public Const SERVICE_International_Priority_FedEx As Short = 25
    Public Const SERVICE_International_Economy_FedEx As Short = 26
    Public Const SERVICE_Extra_Hours2_FedEx As Short = 27
    Public Const SERVICE_International_Priority_Freight_FedEx As Short = 28
    Public Const SERVICE_International_Economy_Freight_FedEx As Short = 29
    Public Const SERVICE_International_Ground_FedEx As Short = 30
    ''' <summary>
    ''' 58 lies inside the span 43 to 59 that otherwise holds USPS services, so a range test on that
    ''' span would also catch this FedEx service.
    ''' </summary>
    Public Const SERVICE_SmartPost_FedEx As Short = 58

    ''' <summary>
    ''' 80 and 81 are far above every other service value; nothing in this class uses 31 to 36 or 60
    ''' to 79.
    ''' </summary>
    Public Const SERVICE_Priority_Freight_FedEx As Short = 80
    Public Const SERVICE_Economy_Freight_FedEx As Short = 81

    ''' <summary>
    ''' These are separate codes from the 0-12 block. Standard2_UPS (41) and Standard_UPS (12) are
    ''' different values, as are 3_Day_Select2_UPS (42) and 3_Day_Select_UPS (5).
    ''' </summary>
    Public Const SERVICE_Expedited_UPS As Short = 37
    ''' <summary>
    ''' This second UPS block runs 37 to 42 without gaps, right after the unused 31 to 36.
    ''' </summary>
    Public Const SERVICE_Express_Saver_UPS As Short = 38
    Public Const SERVICE_Express_UPS As Short = 39
    Public Const SERVICE_Express_Plus_UPS As Short = 40
    Public Const SERVICE_Standard2_UPS As Short = 41
    Public Const SERVICE_3_Day_Select2_UPS As Short = 42

    ''' <summary>
    ''' The USPS values have gaps: 48, 50, 51, 52, 56 and 57 are unused here, and 58 belongs to
    ''' FedEx.
    ''' </summary>
    Public Const SERVICE_First_Class_USPS As Short = 43
    Public Const SERVICE_Priority_USPS As Short = 44
    Public Const SERVICE_Media_Mail_USPS As Short = 45
    Public Const SERVICE_Parcel_Post_USPS As Short = 46
    Public Const SERVICE_Express_USPS As Short = 47
    Public Const SERVICE_Library_Mail_USPS As Short = 49
    Public Const SERVICE_Intl_Express_USPS As Short = 53
    Public Const SERVICE_IntlPriority_USPS As Short = 54
    Public Const SERVICE_Intl_First_Class_USPS As Short = 55
    ''' <summary>
    ''' 59 is the highest USPS service value and sits just above the FedEx value 58.
    ''' </summary>
    Public Const SERVICE_Parcel_Select_USPS As Short = 59

#End Region

#Region "   Transaction Line Status"
    ''' <summary>
    ''' Two-letter codes for which package the screen moves to after a click.
    ''' </summary>
    Public Const AFTER_CLICK_NO_ACTION As String = "NA"
    ''' <summary>
    ''' NA leaves the current selection in place, while the other four name a target: a new package,
    ''' the first, the current or the last one.
    ''' </summary>
    Public Const AFTER_CLICK_NEW_PACKAGE As String = "NP"
    Public Const AFTER_CLICK_FIRST_PACAKGE As String = "FP"
    Public Const AFTER_CLICK_CURRENT_PACKAGE As String = "CP"
    Public Const AFTER_CLICK_LAST_PACKAGE As String = "LP"

    ''' <summary>
    ''' Carrier type numbers are a separate set from the service and payment codes, even though the
    ''' same small numbers recur. USPS has four types: 3, 4, 5 and 17.
    ''' </summary>
    Public Const UPSCarrierType As Short = 0
    ''' <summary>
    ''' The numbers 0 to 3 also appear as payment and service codes, so a bare 0 could be UPS
    ''' carrier type, UPS or USPS prepaid, or UPS Next Day Air.
    ''' </summary>
    Public Const FedExCarrierType As Short = 1
    Public Const DHLCarrierType As Short = 2
    Public Const USPSCarrierType As Short = 3

    ''' <summary>
    ''' These two numbers are USPS carrier types as well, next to 3, so a test for USPS by carrier
    ''' type must check 3, 4, 5 and 17, not 3 alone.
    ''' </summary>
    Public Const USPS_ENDICIA_CarrierType As Short = 4
    Public Const USPS_STAMPS_CarrierType As Short = 5

    ''' <summary>
    ''' 17 stands apart from 0 to 5; nothing in this class uses 6 to 16 as a carrier type.
    ''' </summary>
    Public Const USPS_DISCOUNT_CarrierType As Short = 17

#End Region

#Region "   Status"
    'shipment header statuses
    Public Const STATUS_SHP_NEW As String = "N"
    ''' <summary>
    ''' Shipment headers and packages share the letters N, H, C and S, so a status read at one level
    ''' compares directly with the other.
    ''' </summary>
    Public Const STATUS_SHP_HOLD As String = "H"
    Public Const STATUS_SHP_CONFIRM_SHIPPED As String = "C"
    Public Const STATUS_SHP_SHIPPED As String = "S"

    'shipment package headers
    Public Const STATUS_PKG_NEW As String = "N"
    ''' <summary>
    ''' Matches the shipment header letters one for one, which lets a package status be copied to or
    ''' from its shipment unchanged.
    ''' </summary>
    Public Const STATUS_PKG_HOLD As String = "H"
    Public Const STATUS_PKG_CONFIRM_SHIPPED As String = "C"
    Public Const STATUS_PKG_SHIPPED As String = "S"

    'shipment package lines
    Public Const STATUS_LIN_PACKED As String = "P"
    ''' <summary>
    ''' Lines start at P for packed instead of N, then share H, C and S with the package and
    ''' shipment levels.
    ''' </summary>
    Public Const STATUS_LIN_HOLD As String = "H"
    Public Const STATUS_LIN_CONFIRM_SHIPPED As String = "C"
    Public Const STATUS_LIN_SHIPPED As String = "S"

#End Region

    'Carriers
    Public Const CARRIER_LTL As String = "LTL"
    ''' <summary>
    ''' These are text carrier names, separate from the numeric carrier types above; LTL has a name
    ''' here but no carrier type number.
    ''' </summary>
    Public Const CARRIER_UPS As String = "UPS"
    Public Const CARRIER_FEDEX As String = "FEDEX"
    Public Const CARRIER_POSTAL As String = "USPS"


    'Package Tree Constants
    Public Const PKGTREE_DELETE_ITEM As String = "DELETE_ITEM"
    ''' <summary>
    ''' Command keys for the package tree. The constant names differ from their text, so
    ''' PKGTREE_REPLICATE holds REPLICATE_PKG, and any match is made on the text.
    ''' </summary>
    Public Const PKGTREE_DELETE_PKG As String = "DELETE_PKG"
    Public Const PKGTREE_ADD_PKG As String = "ADD_PKG"
    Public Const PKGTREE_ADD_PKG_INNER As String = "ADD_PKG_INNER"
    ''' <summary>
    ''' The expand and collapse keys drop the PKGTREE_ prefix from their names but belong to the
    ''' same command set.
    ''' </summary>
    Public Const TREE_EXPAND As String = "TREE_EXPAND"
    Public Const TREE_COLLAPSE As String = "TREE_COLLAPSE"
    Public Const PKGTREE_PRINT_PKG As String = "PRINT_PKG"
    Public Const PKGTREE_REPLICATE As String = "REPLICATE_PKG"
    Public Const PKGTREE_BACKOUT As String = "BACKOUT_SHIPMENT"
    Public Const PKGTREE_PRINT_PKG_DOCS As String = "PRINT_PKG_DOCUMENTS"

    'Error Messages
    Public Const PKG_NONE_BINNED As String = "You can not add a binned item to a non-binned package"
    ''' <summary>
    ''' This message and the one before it cover opposite mismatches: a binned item going into a
    ''' package without a bin, and the reverse.
    ''' </summary>
    Public Const PKG_BINNED As String = "You can not add a non-binned item to a binned package"
    ''' <summary>
    ''' Covers a package that holds nothing yet but already has a bin, where the bin alone decides
    ''' that the package is binned.
    ''' </summary>
    Public Const PKG_BINNED_EMPTY As String = "This empty package was defined with a bin, you can not add a non-binned item to a binned package"
    Public Const PKG_TYPES_NO_MATCH As String = "Package types must be of the same kind on this level"
    ''' <summary>
    ''' No As clause, so the type comes from the string literal.
    ''' </summary>
    Public Const INVALID_PKG_STATUS = "Attempt to set package to invalid status"
    Public Const LINE_ITEM_NOT_FOUND As String = "Line was not found on passed in order"
    ''' <summary>
    ''' The message names PLT and CTN as the only allowed package types.
    ''' </summary>
    Public Const INVALID_PKG_TYPE As String = "Invalid package type, must be PLT or CTN"
    Public Const SHIPMENT_NOT_FOUND As String = "Shipment number not found"
    Public Const SHIPMENT_STATUS_NO_CHANGE As String = "Shipment status does not allow changes"
    Public Const NO_PACKAGE_NUMBER_CREATED As String = "No package number returned during add"
    Public Const ITEM_NOT_ON_ORDER_LINE As String = "This item is not on the passed in order/line record"
    Public Const COMP_ITEM_NOT_ON_ORDER_LINE As String = "This component item is not on the passed in captured bill order/line record"
    Public Const INVALID_STATUS_PACKING As String = "Invalid order status, must be printed or shipped orders"
    Public Const INVALID_ORDER_ADDRESS As String = "This order is to be shipped to a different address than the orders already added to this shipment."
    ''' <summary>
    ''' The _PKG variants repeat the shipment-level checks at package level; only the last word of
    ''' the message differs.
    ''' </summary>
    Public Const INVALID_ORDER_ADDRESS_PKG As String = "This order is to be shipped to a different address than the orders already on this package."
    Public Const INVALID_PO_NUMBER As String = "The purchase order on this order does not match other purchase orders on this shipment."
    ''' <summary>
    ''' Package-level counterpart of the purchase order check above it.
    ''' </summary>
    Public Const INVALID_PO_NUMBER_PKG As String = "The purchase order on this order does not match other purchase orders on this package."
    ''' <summary>
    ''' These three distribution center messages cover a DC shipment with a non-DC order, two DC
    ''' addresses that differ, and a DC order added to a non-DC shipment.
    ''' </summary>
    Public Const INVALID_ORDER_ADDRESS_DC As String = "This shipment is defined as a distribution center shipment but this order is not defined as a distribution center order."
    Public Const INVALID_ORDER_ADDRESS_DC_NOMATCH As String = "This distribution center address of this shipment does not match the distribution center address of this order."
    Public Const INVALID_ORDER_ADDRESS_NOT_DC As String = "This order is for a distribution center shipment but the other orders are not."
    ''' <summary>
    ''' The first two EDI messages name which side is EDI; the third states the rule without saying
    ''' which.
    ''' </summary>
    Public Const INVALID_ORDER_SHP_EDI_ORDER_NOT_EDI As String = "Other orders on this shipment are defined as EDI orders, this order is not."
    Public Const INVALID_ORDER_SHP_NOT_EDI_ORDER_EDI As String = "Other orders on this shipment are NOT defined as EDI orders, this order is an EDI order."
    Public Const INVALID_ORDER_ALL_ORDERS_EDI As String = "Orders on the shipment must be all EDI or all non-EDI, add failed"
    ''' <summary>
    ''' vbCrLf splits the message over two lines when displayed.
    ''' </summary>
    Public Const INVALID_ORDER_PO_EDI_RULE_CUST_NO_MATCH As String = "The first customer added to this shipment has the ASN by purchase order rule turned on." & vbCrLf & "The means that all orders on this shipment must be for the same customer."
    ''' <summary>
    ''' The line continuation keeps this a single constant; joining literals with the vbCrLf
    ''' constant is still a compile-time constant expression.
    ''' </summary>
    Public Const INVALID_ORDER_PO_EDI_RULE_CUST_NO_MATCH_PKG As String = "The first customer added to this package has the ASN by purchase order rule turned on." & vbCrLf & _
    "The means that all orders on this package must be for the same customer."
    ''' <summary>
    ''' This message breaks into three display lines at its two vbCrLf joins.
    ''' </summary>
    Public Const INVALID_ORDER_PO_EDI_RULE_PO_MUST_MATCH_PKG As String = "The first customer added to this package has the ASN by purchase order rule turned on." & vbCrLf & _
        "The means that all purchase orders on this package must match." & vbCrLf & "You are attempting to add an order with a purchase order that does not match existing purchase orders."
    Public Const INVALID_ORDER_STATUS_INVOICED As String = "This order has already been invoiced, can not be added"
    ''' <summary>
    ''' Applies when an outer pack and an inner pack are nested inside each other.
    ''' </summary>
    Public Const PARENT_CHILD_BOTH_EDI As String = "Invalid EDI package types.  Outer pack and inner pack can not both be EDI packages"
    Public Const ORDER_NOT_PICKED_STATUS As String = "Order is not eligible to packing, has not been picked"
    Public Const INVALID_PACK_LOCATION As String = "Location passed in does not match location on order"
    Public Const ORDER_SHIP_NO_DELETE As String = "This shipment has already shipped, can not be deleted, use Backout function"
    Public Const ORDER_ON_OTHER_SHIPMENT As String = "This order is unposted and already on another shipment.  You can not add it to this shipment."
    Public Const PARENT_PKGID_NOT_FOUND As String = "Parent PkgID not found"
    ''' <summary>
    ''' The PkgID and PkgNo messages differ only in which identifier of the parent was looked up.
    ''' </summary>
    Public Const PARENT_PKGNO_NOT_FOUND As String = "Parent PkgNo not found"
    Public Const PKGNO_NOT_FOUND As String = "Package number not found"
    Public Const PKGLINE_ID_BLANK As String = "Package line ID can not be blank"
    Public Const INVALID_PKG_NO As String = "Must provide a valid package number"
    Public Const MUST_BE_FLOAT As String = "This method can only be used on a floating package"
    ''' <summary>
    ''' Carries almost the same meaning as MUST_BE_FLOAT; both reject a package that is not
    ''' floating.
    ''' </summary>
    Public Const NOT_A_FLOATING_PKG As String = "This method is only for floating packages"
    Public Const INVALID_SHIPMENT_NO As String = "Invalid shipment number"
    Public Const PASSED_BIN_MUST_MATCH_PKG_BIN As String = "The passed in bin must match existing package bin"
    Public Const PASSED_LOC_MUST_MATCH_PKG_LOC As String = "The passed in location must match existing package location"
    Public Const UPDATE_FAILED_NO_ERROR As String = "Update failed, no error returned."
    ''' <summary>
    ''' The message lists R, P, S and O as the allowed source values.
    ''' </summary>
    Public Const INVALID_SOURCE As String = "Org_source value is invalid, must be R, P, S or O"
    ''' <summary>
    ''' Applies when a source value is given together with an order number that is empty.
    ''' </summary>
    Public Const ORDER_NO_BLANK_IF_SOURCE As String = "Order number can not be blank if passing a Source value"
    Public Const PKG_SERIAL_LOT_NOT_MATCH_NEW_ITEM As String = "Existing serial/lot type of items in package do not match serial/lot type of new item"
    Public Const PARENT_PKG_NOT_FOUND As String = "Parent package not found"
    Public Const PARENT_PKG_NOT_PASSED_IN As String = "Parent package not passed into object"
    Public Const PKGLINE_ITEM_LOC_NOT_MATCH_ORDER_LINE As String = "An Item and/or location in wsPkgLin table does not match with passed in order and line"
    ''' <summary>
    ''' The two zero messages tell apart a total quantity of 0 and a per-package quantity of 0.
    ''' </summary>
    Public Const NOTHING_TO_PACK_ZERO As String = "Nothing to pack, 0 quantity passed in"
    Public Const NOTHING_TO_PACK_PKG_QTY_ZERO As String = "Nothing to pack, qty per package passed in is 0"
    ''' <summary>
    ''' Only holds for a package whose lines all carry a single item number.
    ''' </summary>
    Public Const METHOD_FOR_PACKAGES_ONE_ITEM As String = "This method can only be used if package contains only 1 item number"
    Public Const NO_PACKAGES_FOUND As String = "No packages found for this shipment"
    ''' <summary>
    ''' NO_PACKAGES_FOUND covers a shipment with no package records; this message covers packages
    ''' that exist but have no line records.
    ''' </summary>
    Public Const NO_PACKAGES_LINES_FOUND As String = "No packages line records found for this shipment"
    ''' <summary>
    ''' The most general of the empty-shipment messages, with no level named.
    ''' </summary>
    Public Const NOTHING_TO_SHIP As String = "Nothing to ship"

#End Region


End Class
