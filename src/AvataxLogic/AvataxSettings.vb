' The add-on's settings, read from the settings record "@VALRABEX_ATX_SETT" (Code "1")
' and the service layer settings "@VALRABEX_ATX_SLSETT".
Namespace Global.Valrabex.AvataxLogic

    ''' <summary>
    ''' The shared properties hold one copy of the settings for the whole run. Load overwrites them
    ''' from the records, and the initializers below apply only until a settings row is found.
    ''' </summary>
    Public Class AvataxSettings

        ''' <summary>How tax is put on the documents (U_taxMode; the stored values are in ModeValues).</summary>
        Public Enum AvataxModeType
            ''' <summary>
            ''' Load falls back to Disabled for a U_taxMode that ModeValues does not hold, including
            ''' an empty one.
            ''' </summary>
            Disabled
            Freight
            LineItem
            Tax3rdParty
            EventSpecific
        End Enum

        ''' <summary>U_taxMode value -> mode, in the order the settings screen offers them.</summary>
        Friend Shared ReadOnly ModeValues As New Dictionary(Of String, AvataxModeType)(StringComparer.OrdinalIgnoreCase) From {
            {"Disabled", AvataxModeType.Disabled}, {"Freight", AvataxModeType.Freight}, {"LineItem", AvataxModeType.LineItem},
            {"ExternalTax", AvataxModeType.Tax3rdParty}, {"EventSpecific", AvataxModeType.EventSpecific}}

        ' Connection
        Public Shared Property Account As String = ""
        Public Shared Property LicenseKey As String = ""
        Public Shared Property UserName As String = ""
        Public Shared Property Password As String = ""
        ''' <summary>
        ''' When True, AvataxClientGet logs in with UserName and Password. Otherwise it uses
        ''' Account, which must parse as an integer, and LicenseKey. Load sets it only when
        ''' U_byoption is "U".
        ''' </summary>
        Public Shared Property UseUserName As Boolean
        ''' <summary>
        ''' Load picks Production only for U_Environment "P"; any other value gives Sandbox.
        ''' </summary>
        Public Shared Property AvataxEnvironment As Avalara.AvaTax.RestClient.AvaTaxEnvironment = Avalara.AvaTax.RestClient.AvaTaxEnvironment.Sandbox
        Public Shared Property CompanyCode As String = ""
        ''' <summary>
        ''' Read through Val and CInt, so text without a leading number gives 0.
        ''' </summary>
        Public Shared Property CompanyId As Integer

        ' Calculation
        Public Shared Property AvataxMode As AvataxModeType = AvataxModeType.Disabled
        ''' <summary>
        ''' Address validation also writes this code to a business partner's address row, but only
        ''' when AddressValidationSetTaxCode is on and the code is not empty.
        ''' </summary>
        Public Shared Property AvataxTaxCode As String = ""
        Public Shared Property ExternalTaxCode As String = ""
        Public Shared Property ExemptTaxCode As String = ""
        ''' <summary>
        ''' DocGenDocumentBuilder compares an expense code's text with this value after trimming, to
        ''' leave out the tax freight.
        ''' </summary>
        Public Shared Property AvataxFreightCode As String = ""
        Public Shared Property LineItemCode As String = ""
        Public Shared Property DiscriminateTax As Boolean
        Public Shared Property SendFreightAsItemLines As Boolean
        Public Shared Property ItemPriceMode As String = "2"
        Public Shared Property ItemPriceList As String = ""
        Public Shared Property CalcInARDPenabled As Boolean
        Public Shared Property CalculateOnEnter As Boolean = True
        ''' <summary>
        ''' This is the inverse of U_reCalcAfterCalc: it is True unless the column holds "Y".
        ''' </summary>
        Public Shared Property DisableReCalcAfterCalc As Boolean = True
        Public Shared Property PostAsCommittedOrUncommitted As String = "C"
        Public Shared Property AddTaxToUdfReconcile As Boolean
        Public Shared Property CustomerCodeField As String = "CardCode"
        Public Shared Property ItemCodeField As String = "ItemCode"
        ''' <summary>
        ''' Load sets this from whether the query AvataxSettingsFreightsManaged returns any row.
        ''' That query runs even when no settings row exists.
        ''' </summary>
        Public Shared Property SAPManageFreights As Boolean = True
        Public Shared Property ShipEasyFreight As String = ""
        Public Shared Property VATEuropeEnabled As Boolean
        ''' <summary>ExternalTax mode: per jurisdiction type the ERP's tax authority (U_extaxsta… up to " -- ") and its type (U_extaxstat…).</summary>
        Public Shared Property ExternalTaxAuthorities As New Dictionary(Of Avalara.AvaTax.RestClient.JurisdictionType, KeyValuePair(Of String, Integer))
        ' Document forms' tax buttons: the calculate button's top (like item U_cbtopof, plus U_cbtopdi); no preview button (U_hidePrevTax)
        Public Shared Property CalcButtonTopItem As String = "2"
        ''' <summary>
        ''' Read through Val, so a blank or non-numeric U_cbtopdi gives 0.
        ''' </summary>
        Public Shared Property CalcButtonTopDistance As Integer
        Public Shared Property HidePreviewTaxButton As Boolean

        ' Address validation
        Public Shared Property HideAddressValidationButtons As Boolean
        Public Shared Property ValButtCaption As String = "Validate Address"
        ''' <summary>
        ''' The default is True, but once a settings row exists any U_advalsettax other than "Y"
        ''' turns it off.
        ''' </summary>
        Public Shared Property AddressValidationSetTaxCode As Boolean = True
        Public Shared Property UseAisAddress As Boolean

        ' Service layer
        Public Shared Property ServiceLayerEnabled As Boolean
        Public Shared Property ServiceLayerURI As String = ""
        Public Shared Property ServiceLayerUserName As String = ""
        Public Shared Property ServiceLayerPassword As String = ""

        ''' <summary>
        ''' Reads the settings. Before the settings tables exist (first start) the query fails: that
        ''' is logged and the current values stay.
        ''' </summary>
        Public Shared Sub Load()
            ' Declared outside the Try so the Finally can release whichever recordset is current
            ' when a query or read throws.
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                rs = Globals.RunQuery("AvataxSettingsGet")
                ' With no settings row, every connection, calculation and address property keeps
                ' its current value. The freight and service-layer queries still run.
                If rs.RecordCount > 0 Then
                    Account = F(rs, "U_Account")
                    LicenseKey = F(rs, "U_License")
                    UserName = F(rs, "U_Username")
                    Password = F(rs, "U_Password")
                    UseUserName = F(rs, "U_byoption") = "U"
                    AvataxEnvironment = If(F(rs, "U_Environment") = "P", Avalara.AvaTax.RestClient.AvaTaxEnvironment.Production, Avalara.AvaTax.RestClient.AvaTaxEnvironment.Sandbox)
                    CompanyCode = F(rs, "U_comcode")
                    CompanyId = CInt(Val(F(rs, "U_comid")))

                    Dim mode = F(rs, "U_taxMode")
                    ' ModeValues ignores case, so "lineitem" maps to LineItem.
                    AvataxMode = If(ModeValues.ContainsKey(mode), ModeValues(mode), AvataxModeType.Disabled)
                    AvataxTaxCode = F(rs, "U_fTxCod")
                    ExternalTaxCode = F(rs, "U_extax")
                    ExemptTaxCode = F(rs, "U_atextc")
                    AvataxFreightCode = F(rs, "U_freight")
                    LineItemCode = F(rs, "U_lineitem")
                    DiscriminateTax = F(rs, "U_taxdis") = "Y"
                    SendFreightAsItemLines = F(rs, "U_sdfreig") = "Y"
                    ' F returns "" for a blank or absent column. These text settings then become
                    ' "" instead of keeping their initializers; for example, ItemPriceMode loses
                    ' its "2".
                    ItemPriceMode = F(rs, "U_ipmode")
                    ItemPriceList = F(rs, "U_iplist")
                    CalcInARDPenabled = F(rs, "U_calcARDP") = "Y"
                    CalculateOnEnter = F(rs, "U_CalcOnEnter") = "Y"
                    DisableReCalcAfterCalc = F(rs, "U_reCalcAfterCalc") <> "Y"
                    PostAsCommittedOrUncommitted = F(rs, "U_postas")
                    AddTaxToUdfReconcile = F(rs, "U_addUDF") = "Y"
                    CustomerCodeField = F(rs, "U_custcode")
                    ItemCodeField = F(rs, "U_itmcodfld")
                    ShipEasyFreight = F(rs, "U_shEasyFreight")
                    VATEuropeEnabled = F(rs, "U_vateuroen") = "Y"
                    ' Cleared so the dictionary holds only the five jurisdictions read below.
                    ExternalTaxAuthorities.Clear()
                    Dim jurisdictions = {Avalara.AvaTax.RestClient.JurisdictionType.Country, Avalara.AvaTax.RestClient.JurisdictionType.State,
                        Avalara.AvaTax.RestClient.JurisdictionType.County, Avalara.AvaTax.RestClient.JurisdictionType.City, Avalara.AvaTax.RestClient.JurisdictionType.Special}
                    ' The two arrays pair by index, so they must keep the same order and length.
                    ' For example, i = 1 reads U_extaxsta and U_extaxstat for State.
                    Dim fields = {"ctr", "sta", "cou", "cty", "spc"}
                    For i = 0 To fields.Length - 1
                        ' Split keeps the text before the first " -- ": "X -- Name" gives "X", and
                        ' text without the separator is kept whole. The integer comes from the
                        ' column named with a trailing "t", read through Val.
                        ExternalTaxAuthorities(jurisdictions(i)) = New KeyValuePair(Of String, Integer)(F(rs, "U_extax" & fields(i)).Split({" -- "}, StringSplitOptions.None)(0), CInt(Val(F(rs, "U_extax" & fields(i) & "t"))))
                    Next
                    CalcButtonTopItem = F(rs, "U_cbtopof")
                    CalcButtonTopDistance = CInt(Val(F(rs, "U_cbtopdi")))
                    HidePreviewTaxButton = F(rs, "U_hidePrevTax") = "Y"

                    HideAddressValidationButtons = F(rs, "U_hideValidateButton") = "Y"
                    ValButtCaption = F(rs, "U_valButtCaption")
                    AddressValidationSetTaxCode = F(rs, "U_advalsettax") = "Y"
                    UseAisAddress = F(rs, "U_useAISadd") = "Y"
                End If
                ' Each recordset is released before the variable takes the next query's result.
                Globals.ReleaseObject(rs)

                rs = Globals.RunQuery("AvataxSettingsFreightsManaged")
                SAPManageFreights = rs.RecordCount > 0
                Globals.ReleaseObject(rs)

                rs = Globals.RunQuery("AvataxSettingsServiceLayerGet")
                ' Without a service-layer row, the four service-layer properties keep their
                ' current values.
                If rs.RecordCount > 0 Then
                    ServiceLayerEnabled = F(rs, "U_Enabled") = "Y"
                    ServiceLayerURI = F(rs, "U_URI")
                    ServiceLayerUserName = F(rs, "U_UserName")
                    ServiceLayerPassword = F(rs, "U_Password")
                End If
            Catch ex As Exception
                ' The exception is logged, not rethrown. Properties assigned before the failure
                ' keep their new values and the rest keep their old ones.
                Global.Avatax.Logger.Ex(ex, "AvataxSettings.Load", False)
            Finally
                Globals.ReleaseObject(rs)
            End Try
        End Sub

        ' A column's text in the current row; "" for a column that an older settings table lacks.
        Private Shared Function F(rs As SAPbobsCOM.Recordset, name As String) As String
            ' Any exception gives "". This covers a missing column and also a Nothing value, whose
            ' ToString throws.
            Try
                Return rs.Fields.Item(name).Value.ToString.Trim
            Catch
                Return ""
            End Try
        End Function

    End Class

End Namespace
