' Stand-in for the ERP's DI API: the enumerations the add-on uses (values the add-on names, nothing more).
Namespace SAPbobsCOM

    Public Enum BoDataServerTypes
        dst_HANADB = 9
    End Enum

    ' Business objects the add-on asks for; document kinds carry the ERP's object type codes.
    Public Enum BoObjectTypes
        oInvoices = 13
        oCreditNotes = 14
        oDeliveryNotes = 15
        oReturns = 16
        oOrders = 17
        oQuotations = 23
        oDrafts = 112
        oDownPayments = 203
        oUserFields = 1001
        oUserTables = 1003
        oUserObjectsMD = 1004
        BoRecordset = 1005
        BoBridge = 1006
    End Enum

    Public Enum BoUTBTableType
        bott_NoObject = 0
        bott_MasterData = 1
        bott_MasterDataLines = 2
        bott_Document = 3
        bott_DocumentLines = 4
    End Enum

    Public Enum BoFieldTypes
        db_Alpha = 0
        db_Numeric = 1
        db_Date = 2
        db_Float = 3
    End Enum

    Public Enum BoFldSubTypes
        st_None = 0
        st_Percentage = 1
        st_Price = 2
        st_Quantity = 3
        st_Rate = 4
        st_Sum = 5
    End Enum

    Public Enum BoYesNoEnum
        tNO = 0
        tYES = 1
    End Enum

    Public Enum BoUDOObjType
        boud_MasterData = 1
    End Enum

    Public Enum BoMoneyPrecisionTypes
        mpPrice = 0
        mpMeasure = 1
        mpRate = 2
    End Enum

    ' A document's or document line's status (DocStatus / LineStatus "O" or "C").
    Public Enum BoStatus
        bost_Open = 0
        bost_Close = 1
    End Enum

    Public Enum BoFatherCardTypes
        cPayments_sum = 0
        cDelivery_sum = 1
    End Enum

    Public Enum GeneralServiceDataInterfaces
        gsGeneralData = 0
        gsGeneralDataParams = 1
    End Enum

End Namespace
