' Stand-in for SAP Business One's DI API (SAPbobsCOM): the enums that src/ uses, with only the
' members it uses.
Namespace SAPbobsCOM

    Public Enum BoDataServerTypes
        dst_MSSQL
        dst_MSSQL2005
        dst_MSSQL2008
        dst_MSSQL2012
        dst_MSSQL2014
        dst_MSSQL2016
        dst_HANADB
    End Enum

    Public Enum BoSuppLangs
        ln_English
    End Enum

    Public Enum BoWfTransOpt
        wf_RollBack
        wf_Commit
    End Enum

    Public Enum BoObjectTypes
        BoRecordset
    End Enum

    Public Enum BoFieldTypes
        db_Alpha
        db_Memo
        db_Numeric
        db_Date
        db_Float
    End Enum

    Public Enum GeneralServiceDataInterfaces
        gsGeneralData
    End Enum

End Namespace
