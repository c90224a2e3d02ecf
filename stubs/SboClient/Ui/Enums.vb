' Client stand-in (UI API): the enumerations the add-on uses (values are the stand-in's own).
Namespace SAPbouiCOM

    Public Enum BoAppEventTypes
        aet_ShutDown
        aet_CompanyChanged
        aet_LanguageChanged
        aet_ServerTerminition
    End Enum

    Public Enum BoEventTypes
        et_ITEM_PRESSED
        et_KEY_DOWN
        et_COMBO_SELECT
        et_VALIDATE
        et_MATRIX_LINK_PRESSED
        et_FORM_LOAD
        et_FORM_UNLOAD
        et_FORM_CLOSE
        et_FORM_RESIZE
        et_MENU_CLICK
        et_PRINT_LAYOUT_KEY
        et_CHOOSE_FROM_LIST
        et_FORM_DATA_ADD
        et_FORM_DATA_UPDATE
        et_FORM_DATA_LOAD
    End Enum

    Public Enum BoStatusBarMessageType
        smt_Warning
        smt_Error
        smt_Success
    End Enum

    Public Enum BoMessageTime
        bmt_Short
        bmt_Medium
    End Enum

    Public Enum BoFormMode
        fm_OK_MODE
        fm_UPDATE_MODE
        fm_ADD_MODE
        fm_PRINT_MODE
    End Enum

    Public Enum BoAutoFormMode
        afm_Ok = 1
    End Enum

    ' Also the item type of the batch XML (`type`="it_EDIT" or its number here), see FormXml.vb.
    Public Enum BoFormItemTypes
        it_BUTTON
        it_EDIT
        it_COMBO_BOX
        it_CHECK_BOX
        it_OPTION_BUTTON
        it_STATIC
        it_FOLDER
        it_LINKED_BUTTON
        it_GRID
        it_MATRIX
    End Enum

    ' Item.TextStyle is an Integer of style bits (the add-on sets 1, 2 and ts_UNDERLINE).
    Public Enum BoTextStyle
        ts_UNDERLINE = 4
    End Enum

    Public Enum BoCellClickType
        ct_Regular
    End Enum

    Public Enum BoConditionOperation
        co_EQUAL
    End Enum

    Public Enum BoDataType
        dt_SHORT_TEXT
    End Enum

    Public Enum BoFieldsType
        ft_AlphaNumeric
        ft_Text
        ft_Integer
        ft_Float
        ft_Date
    End Enum

    Public Enum BoGridColumnType
        gct_EditText
        gct_CheckBox
    End Enum

    Public Enum BoMatrixSelect
        ms_Auto
        ms_Single
    End Enum

    Public Enum BoOrderType
        ot_RowOrder
    End Enum

    Public Enum BoSearchKey
        psk_Index
        psk_ByValue
    End Enum

End Namespace
