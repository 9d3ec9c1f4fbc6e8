' Groups the pick-and-pack enumerations as nested types of one class, so callers write names such
' as PickPackEnums.CarrierTypesEnum. Every member has an explicit integer value, which fixes the
' number that is stored or compared.
Imports System.Drawing.Drawing2D
Imports DevExpress.XtraBars.Docking2010.Views.WindowsUI
Imports DevExpress.XtraPivotGrid.Customization
Imports Fenbenex.AllPrint.AllPrintSettingEnums
Public Class PickPackEnums

    ' Pick and Pack Enumerations
    Public Enum CarrierTypesEnum
        UPS = 0
        FedEx = 1
        DHL = 2
        USPS = 3
        USPSstamps = 5  ''NOTE:  USPSstamps is 5 due to ShipVia table in Add Section code.  4 is taken.
    End Enum

    ' Define Enums
    Public Enum packageTypes
        Carton = 0
        Pallet = 1
    End Enum
    Public Enum StdPackCubeUsageEnum
        DoNotUse = 0
        CartonContents = 1
        PalletContents = 2
        QtyDefault = 3
        QtyDefaultPlusAdvanceCarton = 4
        QtyDefaultPlusAdvancePallet = 5
    End Enum

    Public Enum PartialShipOrderEnum
        None = 0
        Hard = 1
        Soft = 2
    End Enum

    ''' <summary>
    ''' With no access modifier, an Enum nested in a class defaults to Public, the same as the Enums
    ''' marked Public.
    ''' </summary>
    Enum InsuranceTypeEnum
        Standard = 0
        TotalOrderLinePrice = 1
        TotalOrderLineCost = 2
    End Enum


    Enum AutoShipEnum
        NoAutoShip = 0
        AutoShipWithWeight = 1
        AutoShipWithWeightAndSize = 2
    End Enum

    Public Enum FreightOptionEnum
        ''' <summary>
        ''' Numbering starts at 1, so an unassigned variable of this type holds 0, which matches no
        ''' named member.
        ''' </summary>
        FreightPrompt = 1
        FreightNever = 2
        FreightAlways = 3
    End Enum

End Class
