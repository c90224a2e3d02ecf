' Builds and drives the tax settings form in the SAP Business One client. A menu event either
' shows the form if it is already open, or loads it from XML, binds it to the single settings
' record with Code "1" and its child tables, and fills its matrices and combos from database
' queries and settings lookups. Item, combo and choose-from-list events then toggle which fields
' show for each tax mode, refill the jurisdiction combos for the chosen sales tax, switch folder
' panes, set state flags in bulk and validate before saving. The helpers look the form up by its
' ID on each call rather than holding a reference. Option Compare Text makes the string
' comparisons below case-insensitive, including those inside the query expressions.
Option Compare Text

Imports Valrabex.AvataxLogic
Imports Avatax.GlobalFunctions
Imports Avatax.AvataxCommonBiz
Partial Public Class frmAvataxSettings


    ''' <summary>
    ''' Handles the settings menu entry only after the click has completed. With permission, it
    ''' first tries to fetch the open form and just show it. Forms.Item throws when no such form
    ''' exists, and that Catch is the path that creates and fills the form. A failure while building
    ''' is logged rather than rethrown.
    ''' </summary>
    Public Sub MenuEvent_AvaTaxSettings(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Dim oForm As SAPbouiCOM.Form
        Dim oItem As SAPbouiCOM.Item
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim priceList As String = ""
        Dim objects As New List(Of SAPbouiCOM.ComboBox)


        If pVal.BeforeAction = False Then

            Try

                ' Users without the permission get a status bar error, and the form is neither
                ' shown nor created.
                If Valrabex.AvataxLogic.Data.CheckUserHasPermission("AvataxSettings") = False Then
                    SBO_Application.StatusBar.SetText("You don't have authorization for changing Avatax settings", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Exit Sub
                End If

                oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
                oForm.Visible = True
            Catch
                Try

                    ' Creates the form from its XML definition. If it still cannot be found
                    ' afterwards, the method returns without a message.
                    LoadXmlObject("VALRABEX_AvaTaxSettings")
                    'Create Data Source
                    Try
                        oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
                    Catch ex As Exception
                        Exit Sub
                    End Try
                    oForm.PaneLevel = 25
                    oForm.Visible = True
                    ' Redraw stays frozen until the build finishes, just after
                    ' SetComponentsStatus.
                    oForm.Freeze(True)

                    'Groups for options items
                    CType(oForm.Items.Item("opDocPrice").Specific, SAPbouiCOM.OptionBtn).GroupWith("opPList")
                    ' Each pair of option buttons becomes one group, so selecting one button of a
                    ' pair clears the other.
                    CType(oForm.Items.Item("opExSap").Specific, SAPbouiCOM.OptionBtn).GroupWith("opExAvaTax")

                    Dim oConds As SAPbouiCOM.Conditions
                    Dim oCond As SAPbouiCOM.Condition
                    oConds = New SAPbouiCOM.Conditions
                    ' All four data sources below are queried with Code = "1", so the header and
                    ' child tables 1 to 3 read that one settings record. The loaders below then
                    ' replace the child rows and stamp each new row with Code "1" as well.
                    oCond = oConds.Add()
                    oCond.Alias = "Code"
                    oCond.CondVal = "1"
                    oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").Query(oConds)
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET1").Query(oConds)
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET2").Query(oConds)
                    oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET3").Query(oConds)

                    ' Columns that are filled from the database are made read-only before the
                    ' matrices are loaded.
                    FormatMatrix()

                    ' Each loader clears its data source, refills it from a query and reloads its
                    ' matrix. LoadSalesTaxes also builds the jurisdiction combos from the header's
                    ' U_extax, so these calls must come after the Query calls above.
                    LoadExpenses()
                    LoadSeries()
                    LoadStates()
                    LoadBranches()
                    LoadSalesTaxes()

                    ' OK mode is set after the loaders have written into the data sources. Because
                    ' OK is the only supported mode, the form never enters Add or Find mode.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oForm.SupportedModes = SAPbouiCOM.BoAutoFormMode.afm_Ok

                    ' One additional expense list fills seven combos. Each combo is then set to
                    ' the value currently held in the loaded settings.
                    Dim comboAdditionalExpenses As New List(Of SAPbouiCOM.ComboBox)
                    oCombo = oForm.Items.Item("cmbAddEx").Specific
                    comboAdditionalExpenses.Add(oCombo)
                    oCombo = oForm.Items.Item("cmbCtrTax").Specific
                    comboAdditionalExpenses.Add(oCombo)
                    oCombo = oForm.Items.Item("cmbStaTax").Specific
                    comboAdditionalExpenses.Add(oCombo)
                    oCombo = oForm.Items.Item("cmbCtyTax").Specific
                    comboAdditionalExpenses.Add(oCombo)
                    oCombo = oForm.Items.Item("cmbCouTax").Specific
                    comboAdditionalExpenses.Add(oCombo)
                    oCombo = oForm.Items.Item("cmbSpcTax").Specific
                    comboAdditionalExpenses.Add(oCombo)
                    oCombo = oForm.Items.Item("cmShEsyFr").Specific
                    comboAdditionalExpenses.Add(oCombo)

                    ComboData.LoadAdditionalExpenses(comboAdditionalExpenses, False)
                    ComboData.SelectItemValue(oForm.Items.Item("cmbAddEx").Specific, Valrabex.AvataxLogic.AvataxSettings.AvataxFreightCode)
                    ' Each of the five jurisdiction combos selects the expense code currently
                    ' assigned to that jurisdiction type.
                    ComboData.SelectItemValue(oForm.Items.Item("cmbCtrTax").Specific, GetData.GetDiscriminateTaxFreightCode(Avalara.AvaTax.RestClient.JurisdictionType.Country))
                    ComboData.SelectItemValue(oForm.Items.Item("cmbStaTax").Specific, GetData.GetDiscriminateTaxFreightCode(Avalara.AvaTax.RestClient.JurisdictionType.State))
                    ComboData.SelectItemValue(oForm.Items.Item("cmbCtyTax").Specific, GetData.GetDiscriminateTaxFreightCode(Avalara.AvaTax.RestClient.JurisdictionType.City))
                    ComboData.SelectItemValue(oForm.Items.Item("cmbCouTax").Specific, GetData.GetDiscriminateTaxFreightCode(Avalara.AvaTax.RestClient.JurisdictionType.County))
                    ComboData.SelectItemValue(oForm.Items.Item("cmbSpcTax").Specific, GetData.GetDiscriminateTaxFreightCode(Avalara.AvaTax.RestClient.JurisdictionType.Special))

                    ComboData.SelectItemValue(oForm.Items.Item("cmShEsyFr").Specific, Valrabex.AvataxLogic.AvataxSettings.ShipEasyFreight)

                    oCombo = oForm.Items.Item("cmbMode").Specific
                    ' Only the option list is filled here. ModeSelect, further down, reads the
                    ' stored U_taxMode to decide which fields are visible.
                    Valrabex.AvataxLogic.ComboData.ComboFillAvataxModes(oCombo)

                    Dim comboPriceLists As New List(Of SAPbouiCOM.ComboBox)
                    oCombo = oForm.Items.Item("cmbplist").Specific
                    comboPriceLists.Add(oCombo)

                    ComboData.LoadPriceLists(comboPriceLists, False)
                    ' If priceList is non-empty after this call, that price list is preselected.
                    ' Otherwise the combo is left without a selection.
                    GetItemPriceMode(priceList)

                    If Not priceList = "" Then
                        ComboData.SelectItemValue(oForm.Items.Item("cmbplist").Specific, priceList)
                    End If
                    Dim comboPostAs As New List(Of SAPbouiCOM.ComboBox)
                    oCombo = oForm.Items.Item("cmbpostas").Specific
                    comboPostAs.Add(oCombo)
                    ' Only cmbpostas is preselected from the settings here. The customer code,
                    ' item code and ID field combos just receive their option lists.
                    ComboData.LoadCommittedUncommitted(oCombo)
                    ComboData.SelectItemValue(oForm.Items.Item("cmbpostas").Specific, Valrabex.AvataxLogic.AvataxSettings.PostAsCommittedOrUncommitted)

                    oCombo = oForm.Items.Item("cmbcuscod").Specific
                    comboPostAs.Add(oCombo)
                    ComboData.LoadCustomerCodeOptions(oCombo)

                    oCombo = oForm.Items.Item("cmbitmcod").Specific
                    comboPostAs.Add(oCombo)
                    ComboData.LoadItemCodeOptions(oCombo)

                    oCombo = oForm.Items.Item("cmbvatfld").Specific
                    comboPostAs.Add(oCombo)
                    ComboData.LoadBusinessPartnerIdFields(oCombo)

                    oCombo = oForm.Items.Item("cmbShEaLoD").Specific
                    Valrabex.AvataxLogic.ComboData.ComboFillDimensions(oCombo)

                    ' Folder tabs are marked so that switching tabs does not move the form into
                    ' Update mode and so does not enable a save.
                    oItem = oForm.Items.Item("foGen")
                    oItem.AffectsFormMode = False

                    oItem = oForm.Items.Item("foCal")
                    oItem.AffectsFormMode = False

                    oItem = oForm.Items.Item("foDis")
                    oItem.AffectsFormMode = False

                    oItem = oForm.Items.Item("foStates")
                    oItem.AffectsFormMode = False
                    oItem = oForm.Items.Item("foaddress")
                    oItem.AffectsFormMode = False
                    oItem = oForm.Items.Item("foCal2")
                    oItem.AffectsFormMode = False
                    oItem = oForm.Items.Item("foSeries")
                    oItem.AffectsFormMode = False
                    oItem = oForm.Items.Item("fointeg")
                    oItem.AffectsFormMode = False
                    oItem = oForm.Items.Item("fobranch")
                    oItem.AffectsFormMode = False

                    ' OK mode is set again after the combo selections. The field visibility for
                    ' the stored tax mode is then applied, and the General folder is clicked so
                    ' that pane 1 is shown first.
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    ModeSelect("VALRABEX_ATX_SETT")
                    oForm.PaneLevel = 1
                    oItem = oForm.Items.Item("foGen")
                    oItem.Click(SAPbouiCOM.BoCellClickType.ct_Regular)

                    Localizations()
                    ' When SAPManageFreights is False, both freight flags are forced to "N". Their
                    ' checkboxes and the freight matrix are disabled, so the flags cannot be
                    ' turned back on from this form.
                    If Valrabex.AvataxLogic.AvataxSettings.SAPManageFreights = False Then
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_sdfreig", 0, "N")
                        oForm.Items.Item("chkFreight").Enabled = False
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_fgtbox", 0, "N")
                        oForm.Items.Item("chktotfgt").Enabled = False
                        oForm.Items.Item("mtxfreight").Enabled = False
                    End If

                    'bold titles
                    oForm.Items.Item("47").TextStyle = 1
                    oForm.Items.Item("16").TextStyle = 1
                    oForm.Items.Item("73").TextStyle = 1
                    oForm.Items.Item("22").TextStyle = 1
                    ' These two labels get style 2 instead of the style 1 used for the other
                    ' titles.
                    oForm.Items.Item("ttsrvtax").TextStyle = 2
                    oForm.Items.Item("Item_18").TextStyle = 2

                    oForm.Items.Item("51").TextStyle = 1
                    oForm.Items.Item("69").TextStyle = 1
                    oForm.Items.Item("Item_95").TextStyle = 1
                    oForm.Items.Item("Item_8").TextStyle = 1
                    oForm.Items.Item("84").TextStyle = 1
                    oForm.Items.Item("87").TextStyle = 1
                    ' These underlined labels act as commands. Event_ItemPressed handles them by
                    ' ticking or clearing the calc flag on every state row.
                    oForm.Items.Item("chkallstt").TextStyle = SAPbouiCOM.BoTextStyle.ts_UNDERLINE
                    oForm.Items.Item("cleallstt").TextStyle = SAPbouiCOM.BoTextStyle.ts_UNDERLINE

                    oForm.Items.Item("11").TextStyle = 1
                    oForm.Items.Item("27").TextStyle = 1
                    oForm.Items.Item("110").TextStyle = 1

                    oForm.Items.Item("itmbhv").TextStyle = 1
                    oForm.Items.Item("itmlblardp").TextStyle = 1
                    oForm.Items.Item("1000003").TextStyle = 1
                    oForm.Items.Item("lbldrsh").TextStyle = 1
                    oForm.Items.Item("156").TextStyle = 1
                    oForm.Items.Item("164").TextStyle = 1

                    oForm.Items.Item("lblcfee").TextStyle = 1
                    oForm.Items.Item("Item_75").TextStyle = 1
                    oForm.Items.Item("Item_79").TextStyle = 1
                    oForm.Items.Item("Item_90").TextStyle = 1
                    oForm.Items.Item("lblcfee").TextStyle = 1
                    ' The underlined blue label acts as a link. Its press is handled in
                    ' Event_ItemPressed.
                    oForm.Items.Item("hlpcfee").TextStyle = SAPbouiCOM.BoTextStyle.ts_UNDERLINE
                    oForm.Items.Item("hlpcfee").ForeColor = RGB(0, 0, 255)


                    oForm.Items.Item("101").TextStyle = 1
                    oForm.Items.Item("1101").TextStyle = 1
                    ' A second link label. Its press also opens the browser, from
                    ' Event_ItemPressed.
                    oForm.Items.Item("hlpstudf").TextStyle = SAPbouiCOM.BoTextStyle.ts_UNDERLINE
                    oForm.Items.Item("hlpstudf").ForeColor = RGB(0, 0, 255)

                    oForm.Items.Item("1000005").TextStyle = 1

                    oForm.Items.Item("168").TextStyle = 1
                    oForm.Items.Item("lblOthInt").TextStyle = 1
                    oForm.Items.Item("Item_14").TextStyle = 1

                    oForm.Items.Item("Item_31").TextStyle = 1
                    oForm.Items.Item("Item_48").TextStyle = 1
                    oForm.Items.Item("Item_70").TextStyle = 1
                    oForm.Items.Item("Item_87").TextStyle = 1

                    ' Enables the controls that depend on the loaded U_sndicfdludf value before
                    ' the form is unfrozen.
                    SetComponentsStatus()
                    oForm.Freeze(False)

                Catch ex As Exception
                    Logger.Ex(ex, "", True)
                End Try
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Locks the code and name columns of the freight matrix and the object and series columns of
    ''' the series matrix. Any other columns stay editable.
    ''' </summary>
    Private Sub FormatMatrix()
        Try
            Dim oForm As SAPbouiCOM.Form
            Dim oMatrix As SAPbouiCOM.Matrix
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
            oMatrix = oForm.Items.Item("mtxfreight").Specific
            oMatrix.Columns.Item("code").Editable = False
            oMatrix.Columns.Item("name").Editable = False

            oMatrix = oForm.Items.Item("mtxseries").Specific
            oMatrix.Columns.Item("objcode").Editable = False
            oMatrix.Columns.Item("objname").Editable = False
            oMatrix.Columns.Item("series").Editable = False
            oMatrix.Columns.Item("seriesNa").Editable = False

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds child table 1 from query frmAvataxSettings01: one row per expense, with its code,
    ''' name and U_Use flag. It then pushes the rows into the freight matrix. The recordset is
    ''' released in Finally even when the query fails.
    ''' </summary>
    Private Sub LoadExpenses()
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDs As SAPbouiCOM.DBDataSource
        Dim oRecSet As SAPbobsCOM.Recordset = Nothing

        Dim cont As Integer
        Dim lineCount As Integer = 0

        Try
            'Select SAP form
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")

            oDs = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET1")

            ' Size is read once, when the loop starts, so removing record 0 that many times
            ' empties the data source. Removing at a rising index would skip every other row.
            For cont = 0 To oDs.Size - 1
                oDs.RemoveRecord(0)
            Next

            oRecSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecSet.DoQuery(DbRes.GetString("frmAvataxSettings01"))
            oRecSet.MoveFirst()
            ' Each record is inserted at position 0 with a Lineid counting down from RecordCount.
            ' With three records A, B, C: A gets 3, B is inserted above it with 2, and C above
            ' that with 1. The rows then read C1, B2, A3, which is reverse query order with Lineid
            ' rising from the top.
            lineCount = oRecSet.RecordCount + 1
            While Not oRecSet.EoF
                lineCount = lineCount - 1
                oDs.InsertRecord(0)
                ' Code, Lineid and Object are the child row keys that tie each row to settings
                ' record "1".
                oDs.SetValue("Code", 0, "1")
                oDs.SetValue("Lineid", 0, lineCount)
                oDs.SetValue("Object", 0, "VALRABEX_ATX_SETT")
                oDs.SetValue("U_Expns", 0, oRecSet.Fields.Item("ExpnsCode").Value)
                oDs.SetValue("U_Name", 0, oRecSet.Fields.Item("ExpnsName").Value)
                oDs.SetValue("U_Use", 0, oRecSet.Fields.Item("U_Use").Value)
                oRecSet.MoveNext()
            End While

            oMatrix = oForm.Items.Item("mtxfreight").Specific
            ' Values written to the data source only appear in the grid after this reload.
            oMatrix.LoadFromDataSource()


        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            Util_ReleaseObject(oRecSet)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same rebuild pattern as LoadExpenses, for child table 2. Each row holds an object
    ''' code and name, a series code and name, and the U_Calc flag, and the rows are shown in the
    ''' series matrix.
    ''' </summary>
    Private Sub LoadSeries()
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDs As SAPbouiCOM.DBDataSource
        Dim oRecSet As SAPbobsCOM.Recordset = Nothing

        Dim cont As Integer
        Dim lineCount As Integer = 0

        Try
            'Select SAP form
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")

            oDs = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET2")

            For cont = 0 To oDs.Size - 1
                oDs.RemoveRecord(0)
            Next

            oRecSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecSet.DoQuery(DbRes.GetString("frmAvataxSettings02"))
            oRecSet.MoveFirst()
            lineCount = oRecSet.RecordCount + 1
            While Not oRecSet.EoF
                lineCount = lineCount - 1
                oDs.InsertRecord(0)
                oDs.SetValue("Code", 0, "1")
                oDs.SetValue("Lineid", 0, lineCount)
                oDs.SetValue("Object", 0, "VALRABEX_ATX_SETT")
                oDs.SetValue("U_ObjCode", 0, oRecSet.Fields.Item("ObjectCode").Value)
                oDs.SetValue("U_ObjName", 0, oRecSet.Fields.Item("ObjectName").Value)
                oDs.SetValue("U_Series", 0, oRecSet.Fields.Item("Series").Value)
                oDs.SetValue("U_SeriesNa", 0, oRecSet.Fields.Item("SeriesName").Value)
                oDs.SetValue("U_Calc", 0, oRecSet.Fields.Item("U_Calc").Value)
                oRecSet.MoveNext()
            End While

            oMatrix = oForm.Items.Item("mtxseries").Specific
            oMatrix.LoadFromDataSource()

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            Util_ReleaseObject(oRecSet)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same rebuild pattern, for child table 3. Each row holds a country, a state code, a
    ''' name and U_Calc. The chkallstt and cleallstt presses later rewrite U_Calc on these rows.
    ''' </summary>
    Private Sub LoadStates()
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDs As SAPbouiCOM.DBDataSource
        Dim oRecSet As SAPbobsCOM.Recordset = Nothing

        Dim cont As Integer
        Dim lineCount As Integer = 0

        Try
            'Select SAP form
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")

            oDs = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET3")

            For cont = 0 To oDs.Size - 1
                oDs.RemoveRecord(0)
            Next

            oRecSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecSet.DoQuery(DbRes.GetString("frmAvataxSettings03"))
            oRecSet.MoveFirst()
            lineCount = oRecSet.RecordCount + 1
            While Not oRecSet.EoF
                lineCount = lineCount - 1
                oDs.InsertRecord(0)
                oDs.SetValue("Code", 0, "1")
                oDs.SetValue("Lineid", 0, lineCount)
                oDs.SetValue("Object", 0, "VALRABEX_ATX_SETT")
                oDs.SetValue("U_CtryC", 0, oRecSet.Fields.Item("U_CtryC").Value)
                oDs.SetValue("U_StatC", 0, oRecSet.Fields.Item("U_StatC").Value)
                oDs.SetValue("U_Name", 0, oRecSet.Fields.Item("U_Name").Value)
                oDs.SetValue("U_Calc", 0, oRecSet.Fields.Item("U_Calc").Value)

                oRecSet.MoveNext()
            End While


            oMatrix = oForm.Items.Item("mtxstates").Specific
            oMatrix.LoadFromDataSource()


        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            Util_ReleaseObject(oRecSet)
        End Try
    End Sub

    ''' <summary>
    ''' Fills child table 4 for the branch matrix only when the company uses branches. Otherwise it
    ''' disables the branch checkbox and matrix and forces U_frbybr to "N", so the branch rules in
    ''' ValidateBeforeSave cannot trigger, and leaves the table untouched. The recordset is created
    ''' before that check and is released in Finally on both paths.
    ''' </summary>
    Private Sub LoadBranches()
        Dim oForm As SAPbouiCOM.Form
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim oDs As SAPbouiCOM.DBDataSource
        Dim oRecSet As SAPbobsCOM.Recordset = Nothing

        Dim cont As Integer
        Dim lineCount As Integer = 0

        Try
            'Select SAP form
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
            oRecSet = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If CompanyUseBranches() = False Then
                oForm.Items.Item("chkFrBr").Enabled = False
                oForm.Items.Item("mtxbranch").Enabled = False
                oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_frbybr", 0, "N")
                Exit Sub
            End If
            oForm.Items.Item("chkFrBr").Enabled = True
            oForm.Items.Item("mtxbranch").Enabled = True
            ' Unlike tables 1 to 3, table 4 is not queried in the menu handler. Its rows come only
            ' from this clear-and-refill.
            oDs = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET4")

            For cont = 0 To oDs.Size - 1
                oDs.RemoveRecord(0)
            Next


            oRecSet.DoQuery(DbRes.GetString("avataxSettingsBranches"))
            oRecSet.MoveFirst()
            lineCount = oRecSet.RecordCount + 1
            While Not oRecSet.EoF
                lineCount = lineCount - 1
                oDs.InsertRecord(0)
                oDs.SetValue("Code", 0, "1")
                oDs.SetValue("Lineid", 0, lineCount)
                oDs.SetValue("Object", 0, "VALRABEX_ATX_SETT")
                oDs.SetValue("U_BPLId", 0, oRecSet.Fields.Item("BPLId").Value)
                oDs.SetValue("U_BPLName", 0, oRecSet.Fields.Item("BPLName").Value)
                oDs.SetValue("U_ExpnsName", 0, oRecSet.Fields.Item("U_ExpnsName").Value)
                oRecSet.MoveNext()
            End While


            oMatrix = oForm.Items.Item("mtxbranch").Specific
            oMatrix.LoadFromDataSource()


        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            Util_ReleaseObject(oRecSet)
        End Try
    End Sub
    ''' <summary>
    ''' Fills cmbSalTax with the code and name of each sales tax from SalesTaxesCodesGet, clearing
    ''' old entries first. If that lookup fails, the error is logged and the jurisdiction combos are
    ''' not refreshed. Otherwise it finishes by rebuilding those combos for the stored sales tax.
    ''' </summary>
    Private Sub LoadSalesTaxes()
        Dim oForm As SAPbouiCOM.Form
        Dim cbSalTax As SAPbouiCOM.ComboBox
        Try
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
            Dim funcResult = Valrabex.AvataxLogic.Data.SalesTaxesCodesGet()
            If funcResult.succeed = False Then
                Logger.ErrorMsg(funcResult.error)
                Exit Sub
            End If

            ' returnObject is cast to the sales tax list only after succeed has been checked.
            Dim salesTaxes = CType(funcResult.returnObject, List(Of Valrabex.AvataxLogic.Models.SalesTaxModel))
            cbSalTax = oForm.Items.Item("cmbSalTax").Specific
            ComboData.ClearValidValues(cbSalTax.ValidValues)
            For Each salesTax In salesTaxes
                cbSalTax.ValidValues.Add(salesTax.Code, salesTax.Name)
            Next

            LoadExternalTaxJurisdictions()
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Refills the five jurisdiction combos with the authorities of the sales tax stored in
    ''' U_extax. A blank U_extax returns before anything is cleared, so the combos keep their old
    ''' entries. A code with no match clears the combos and leaves them empty. Every combo gets the
    ''' same full list, so any authority can be picked in any of the five.
    ''' </summary>
    Private Sub LoadExternalTaxJurisdictions()
        Dim oForm As SAPbouiCOM.Form
        Dim aCbsJurTypes As New List(Of SAPbouiCOM.ComboBox)
        Dim funcResult As Valrabex.Common.FunctionResult
        Dim allSalesTaxes As List(Of Valrabex.AvataxLogic.Models.SalesTaxModel)
        Dim objSTaxSelected As Valrabex.AvataxLogic.Models.SalesTaxModel
        Try
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
            ' Trim lets a value made only of spaces count as blank.
            If oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").GetValue("U_extax", 0).Trim = "" Then Exit Sub

            funcResult = Valrabex.AvataxLogic.Data.SalesTaxesGetAll()
            If funcResult.succeed = False Then
                Logger.ErrorMsg(funcResult.error)
                Exit Sub
            End If
            allSalesTaxes = CType(funcResult.returnObject, List(Of Valrabex.AvataxLogic.Models.SalesTaxModel))

            aCbsJurTypes.Add(oForm.Items.Item("cmbExtCtr").Specific)
            aCbsJurTypes.Add(oForm.Items.Item("cmbExtSta").Specific)
            aCbsJurTypes.Add(oForm.Items.Item("cmbExtCty").Specific)
            aCbsJurTypes.Add(oForm.Items.Item("cmbExtCit").Specific)
            aCbsJurTypes.Add(oForm.Items.Item("cmbExtSpe").Specific)
            For Each cbJurType In aCbsJurTypes
                ComboData.ClearValidValues(cbJurType.ValidValues)
            Next

            ' The tax is found by comparing each code with the header value, and the first match
            ' wins.
            objSTaxSelected = (From x In allSalesTaxes
                               Where x.Code = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").GetValue("U_extax", 0).Trim
                               Select x).FirstOrDefault

            If objSTaxSelected IsNot Nothing Then
                For Each staAuth In objSTaxSelected.STA
                    For Each cbJuris In aCbsJurTypes
                        ' The value is Code & " -- " & TypeName and the description is Code & "-"
                        ' & TypeName. With Code "X1" and TypeName "State", the stored value is "X1
                        ' -- State" and the list shows "X1-State". SetTaxJurisdictionType splits
                        ' the stored value on " -- " to find the authority again.
                        cbJuris.ValidValues.Add(staAuth.Code & " -- " & staAuth.TypeName, staAuth.Code & "-" & staAuth.TypeName)
                    Next
                Next
            End If

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a jurisdiction combo changes. It finds the authority whose code and type name
    ''' match that combo's stored value and writes the authority's Type into the paired field ending
    ''' in t: cmbExtSta stores into U_extaxsta, so its type goes to U_extaxstat. The sales tax list
    ''' is fetched again on each call, and the tax is chosen from U_extax.
    ''' </summary>
    Private Sub SetTaxJurisdictionType(comboId As String)
        Dim oForm As SAPbouiCOM.Form
        Dim oDs As SAPbouiCOM.DBDataSource
        Dim funcResult As Valrabex.Common.FunctionResult
        Dim allSalesTaxes As List(Of Valrabex.AvataxLogic.Models.SalesTaxModel)
        Dim objSTaxSelected As Valrabex.AvataxLogic.Models.SalesTaxModel
        Dim splittedValues(-1) As String
        Dim authority As Valrabex.AvataxLogic.Models.SalesTaxAuthorityModel
        Try
            oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
            oDs = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT")

            funcResult = Valrabex.AvataxLogic.Data.SalesTaxesGetAll()
            If funcResult.succeed = False Then
                Logger.ErrorMsg(funcResult.error)
                Exit Sub
            End If
            allSalesTaxes = CType(funcResult.returnObject, List(Of Valrabex.AvataxLogic.Models.SalesTaxModel))
            objSTaxSelected = (From x In allSalesTaxes
                               Where x.Code = oDs.GetValue("U_extax", 0).Trim
                               Select x).FirstOrDefault

            Select Case comboId
                Case "cmbExtCtr"
                    ' Split on the whole separator with a count of 2: "X1 -- State" gives "X1" and
                    ' "State". A blank value, or one without the separator, gives one part, and
                    ' nothing is written. Any further " -- " stays in the second part, which must
                    ' then equal TypeName.
                    splittedValues = oDs.GetValue("U_extaxctr", 0).Trim.Split(New String() {" -- "}, 2, StringSplitOptions.None)
                    If splittedValues.Length = 2 Then
                        ' Both the code and the type name must match. Under Option Compare Text
                        ' the comparison ignores case.
                        authority = (From x In objSTaxSelected.STA
                                  Where x.Code = splittedValues(0) And x.TypeName = splittedValues(1)
                                  Select x).FirstOrDefault
                        ' Type is stored as its ToString text, next to the combo's own value.
                        oDs.SetValue("U_extaxctrt", 0, authority.Type.ToString)
                    End If
                Case "cmbExtSta"
                    splittedValues = oDs.GetValue("U_extaxsta", 0).Trim.Split(New String() {" -- "}, 2, StringSplitOptions.None)
                    If splittedValues.Length = 2 Then
                        authority = (From x In objSTaxSelected.STA
                                  Where x.Code = splittedValues(0) And x.TypeName = splittedValues(1)
                                  Select x).FirstOrDefault
                        oDs.SetValue("U_extaxstat", 0, authority.Type.ToString)
                    End If
                ' cmbExtCty is the county combo (the form binds it to U_extaxcou) and cmbExtCit below
                ' the city one (U_extaxcty).
                Case "cmbExtCty"
                    splittedValues = oDs.GetValue("U_extaxcou", 0).Trim.Split(New String() {" -- "}, 2, StringSplitOptions.None)
                    If splittedValues.Length = 2 Then
                        authority = (From x In objSTaxSelected.STA
                                  Where x.Code = splittedValues(0) And x.TypeName = splittedValues(1)
                                  Select x).FirstOrDefault
                        ' The county type goes to U_extaxcout, the counterpart of U_extaxcou.
                        oDs.SetValue("U_extaxcout", 0, authority.Type.ToString)
                    End If
                Case "cmbExtCit"
                    splittedValues = oDs.GetValue("U_extaxcty", 0).Trim.Split(New String() {" -- "}, 2, StringSplitOptions.None)
                    If splittedValues.Length = 2 Then
                        authority = (From x In objSTaxSelected.STA
                                  Where x.Code = splittedValues(0) And x.TypeName = splittedValues(1)
                                  Select x).FirstOrDefault
                        oDs.SetValue("U_extaxctyt", 0, authority.Type.ToString)
                    End If
                Case "cmbExtSpe"
                    splittedValues = oDs.GetValue("U_extaxspc", 0).Trim.Split(New String() {" -- "}, 2, StringSplitOptions.None)
                    If splittedValues.Length = 2 Then
                        authority = (From x In objSTaxSelected.STA
                                  Where x.Code = splittedValues(0) And x.TypeName = splittedValues(1)
                                  Select x).FirstOrDefault
                        oDs.SetValue("U_extaxspct", 0, authority.Type.ToString)
                    End If
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Routes item events of the settings form to the press, choose-from-list and combo handlers.
    ''' Other event types are ignored, and any exception is logged instead of reaching the client.
    ''' </summary>
    Public Sub Main_Events_AvaTaxSettings(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Select Case pVal.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Event_ItemPressed(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    Event_ChooseFromList(FormUID, pVal, BubbleEvent)
                Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                    Event_ComboSelect(FormUID, pVal, BubbleEvent)
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    ''' <summary>
    ''' Reacts only once a combo selection has succeeded. The mode combo re-applies field
    ''' visibility, the sales tax combo refills the jurisdiction lists, and a jurisdiction combo
    ''' records its authority type.
    ''' </summary>
    Private Sub Event_ComboSelect(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Dim oForm = SBO_Application.Forms.Item(FormUID)
        Try
            If pVal.BeforeAction = False And pVal.ActionSuccess = True Then
                Select Case pVal.ItemUID
                    Case "cmbMode"
                        ModeSelect(FormUID)
                    Case "cmbSalTax"
                        LoadExternalTaxJurisdictions()
                    Case "cmbExtCtr", "cmbExtSta", "cmbExtCty", "cmbExtCit", "cmbExtSpe"
                        SetTaxJurisdictionType(pVal.ItemUID)
                End Select
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the field group for the stored U_taxMode and hides the others. ExternalTax shows
    ''' cmbSalTax and the five external jurisdiction combos. Freight shows cmbAddEx, chkDiscTax and
    ''' the five per-jurisdiction expense combos. LineItem shows the item code and description
    ''' fields. Any other value, including blank, hides all of them. The mode is read from the data
    ''' source, so callers must run after it holds the current value.
    ''' </summary>
    Private Sub ModeSelect(ByVal FormUID As String)
        Dim oForm As SAPbouiCOM.Form
        oForm = SBO_Application.Forms.Item(FormUID)
        Try
            oForm.Freeze(True)
            ' Matching ignores case, so "freight" and "FREIGHT" both select the Freight case.
            Select Case oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").GetValue("U_taxMode", 0).Trim.ToLower
                Case "ExternalTax".ToLower
                    oForm.Items.Item("lblItem").Visible = False
                    oForm.Items.Item("txtItem").Visible = False
                    oForm.Items.Item("lblDesc").Visible = False
                    oForm.Items.Item("txtDesc").Visible = False
                    oForm.Items.Item("lblfgtname").Visible = False
                    oForm.Items.Item("cmbAddEx").Visible = False
                    oForm.Items.Item("chkDiscTax").Visible = False
                    oForm.Items.Item("lblCtrTax").Visible = False
                    oForm.Items.Item("lblStaTax").Visible = False
                    oForm.Items.Item("lblCouTax").Visible = False
                    oForm.Items.Item("lblCtyTax").Visible = False
                    oForm.Items.Item("lblSpcTax").Visible = False
                    oForm.Items.Item("cmbCtrTax").Visible = False
                    oForm.Items.Item("cmbStaTax").Visible = False
                    oForm.Items.Item("cmbCouTax").Visible = False
                    oForm.Items.Item("cmbCtyTax").Visible = False
                    oForm.Items.Item("cmbSpcTax").Visible = False
                    oForm.Items.Item("lblSalTax").Visible = True
                    oForm.Items.Item("cmbSalTax").Visible = True
                    oForm.Items.Item("lblExtCtr").Visible = True
                    oForm.Items.Item("lblExtSta").Visible = True
                    oForm.Items.Item("lblExtCty").Visible = True
                    oForm.Items.Item("lblExtCit").Visible = True
                    oForm.Items.Item("lblExtSpe").Visible = True
                    oForm.Items.Item("cmbExtCtr").Visible = True
                    oForm.Items.Item("cmbExtSta").Visible = True
                    oForm.Items.Item("cmbExtCty").Visible = True
                    oForm.Items.Item("cmbExtCit").Visible = True
                    oForm.Items.Item("cmbExtSpe").Visible = True
                Case "Freight".ToLower
                    oForm.Items.Item("lblItem").Visible = False
                    oForm.Items.Item("txtItem").Visible = False
                    oForm.Items.Item("lblDesc").Visible = False
                    oForm.Items.Item("txtDesc").Visible = False
                    oForm.Items.Item("lblfgtname").Visible = True
                    oForm.Items.Item("cmbAddEx").Visible = True
                    oForm.Items.Item("chkDiscTax").Visible = True
                    oForm.Items.Item("lblCtrTax").Visible = True
                    oForm.Items.Item("lblStaTax").Visible = True
                    oForm.Items.Item("lblCouTax").Visible = True
                    oForm.Items.Item("lblCtyTax").Visible = True
                    oForm.Items.Item("lblSpcTax").Visible = True
                    oForm.Items.Item("cmbCtrTax").Visible = True
                    oForm.Items.Item("cmbStaTax").Visible = True
                    oForm.Items.Item("cmbCouTax").Visible = True
                    oForm.Items.Item("cmbCtyTax").Visible = True
                    oForm.Items.Item("cmbSpcTax").Visible = True
                    oForm.Items.Item("lblSalTax").Visible = False
                    oForm.Items.Item("cmbSalTax").Visible = False
                    oForm.Items.Item("lblExtCtr").Visible = False
                    oForm.Items.Item("lblExtSta").Visible = False
                    oForm.Items.Item("lblExtCty").Visible = False
                    oForm.Items.Item("lblExtCit").Visible = False
                    oForm.Items.Item("lblExtSpe").Visible = False
                    oForm.Items.Item("cmbExtCtr").Visible = False
                    oForm.Items.Item("cmbExtSta").Visible = False
                    oForm.Items.Item("cmbExtCty").Visible = False
                    oForm.Items.Item("cmbExtCit").Visible = False
                    oForm.Items.Item("cmbExtSpe").Visible = False
                Case "LineItem".ToLower
                    oForm.Items.Item("lblItem").Visible = True
                    oForm.Items.Item("txtItem").Visible = True
                    oForm.Items.Item("lblDesc").Visible = True
                    oForm.Items.Item("txtDesc").Visible = True
                    oForm.Items.Item("lblfgtname").Visible = False
                    oForm.Items.Item("cmbAddEx").Visible = False
                    oForm.Items.Item("chkDiscTax").Visible = False
                    oForm.Items.Item("lblCtrTax").Visible = False
                    oForm.Items.Item("lblStaTax").Visible = False
                    oForm.Items.Item("lblCouTax").Visible = False
                    oForm.Items.Item("lblCtyTax").Visible = False
                    oForm.Items.Item("lblSpcTax").Visible = False
                    oForm.Items.Item("cmbCtrTax").Visible = False
                    oForm.Items.Item("cmbStaTax").Visible = False
                    oForm.Items.Item("cmbCouTax").Visible = False
                    oForm.Items.Item("cmbCtyTax").Visible = False
                    oForm.Items.Item("cmbSpcTax").Visible = False
                    oForm.Items.Item("lblSalTax").Visible = False
                    oForm.Items.Item("cmbSalTax").Visible = False
                    oForm.Items.Item("lblExtCtr").Visible = False
                    oForm.Items.Item("lblExtSta").Visible = False
                    oForm.Items.Item("lblExtCty").Visible = False
                    oForm.Items.Item("lblExtCit").Visible = False
                    oForm.Items.Item("lblExtSpe").Visible = False
                    oForm.Items.Item("cmbExtCtr").Visible = False
                    oForm.Items.Item("cmbExtSta").Visible = False
                    oForm.Items.Item("cmbExtCty").Visible = False
                    oForm.Items.Item("cmbExtCit").Visible = False
                    oForm.Items.Item("cmbExtSpe").Visible = False
                Case Else
                    oForm.Items.Item("lblItem").Visible = False
                    oForm.Items.Item("txtItem").Visible = False
                    oForm.Items.Item("lblDesc").Visible = False
                    oForm.Items.Item("txtDesc").Visible = False
                    oForm.Items.Item("lblfgtname").Visible = False
                    oForm.Items.Item("cmbAddEx").Visible = False
                    oForm.Items.Item("chkDiscTax").Visible = False
                    oForm.Items.Item("lblCtrTax").Visible = False
                    oForm.Items.Item("lblStaTax").Visible = False
                    oForm.Items.Item("lblCouTax").Visible = False
                    oForm.Items.Item("lblCtyTax").Visible = False
                    oForm.Items.Item("lblSpcTax").Visible = False
                    oForm.Items.Item("cmbCtrTax").Visible = False
                    oForm.Items.Item("cmbStaTax").Visible = False
                    oForm.Items.Item("cmbCouTax").Visible = False
                    oForm.Items.Item("cmbCtyTax").Visible = False
                    oForm.Items.Item("cmbSpcTax").Visible = False
                    oForm.Items.Item("lblSalTax").Visible = False
                    oForm.Items.Item("cmbSalTax").Visible = False
                    oForm.Items.Item("lblExtCtr").Visible = False
                    oForm.Items.Item("lblExtSta").Visible = False
                    oForm.Items.Item("lblExtCty").Visible = False
                    oForm.Items.Item("lblExtCit").Visible = False
                    oForm.Items.Item("lblExtSpe").Visible = False
                    oForm.Items.Item("cmbExtCtr").Visible = False
                    oForm.Items.Item("cmbExtSta").Visible = False
                    oForm.Items.Item("cmbExtCty").Visible = False
                    oForm.Items.Item("cmbExtCit").Visible = False
                    oForm.Items.Item("cmbExtSpe").Visible = False
            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        Finally
            oForm.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs for both the before and the after phase of a press. After every press it re-applies
    ''' SetComponentsStatus, so a press that changes U_sndicfdludf updates the dependent controls at
    ''' once.
    ''' </summary>
    Private Sub Event_ItemPressed(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            Dim oForm = SBO_Application.Forms.Item(FormUID)

            If Not pVal.BeforeAction Then
                SetComponentsStatus()
            End If

            Select Case pVal.ItemUID
                ' Button 1 reloads the stored settings in both phases. ValidateBeforeSave runs
                ' only in the before phase and only in Update mode. A False result sets
                ' BubbleEvent to False, which cancels the save.
                Case "1"
                    Valrabex.AvataxLogic.AvataxSettings.Load()
                    If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                        If pVal.BeforeAction Then
                            If Not ValidateBeforeSave() Then
                                BubbleEvent = False
                            End If
                        End If
                    End If
                ' Link labels open their help page in the default browser through the shell, only
                ' after the press has completed.
                Case "hlpcfee"
                    If pVal.BeforeAction Then Exit Sub
                    Process.Start(New ProcessStartInfo With {.FileName = "https://www.taxaddon.example/en/releases/retail-delivery-fee", .UseShellExecute = True})
                Case "hlpstudf"
                    If pVal.BeforeAction Then Exit Sub
                    Process.Start(New ProcessStartInfo With {.FileName = "http://www.taxaddon.example/en/add-settings-category/article/shipto-address-custom-udfs", .UseShellExecute = True})
                ' Folder tabs switch the pane in the before phase. foGen shows 1, foDis 2, foCal
                ' 3, foCal2 4, foSeries 5, foStates 6, foaddress 7, fointeg 8 and fobranch 9.
                Case "foGen"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 1
                Case "foDis"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 2
                Case "foCal"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 3
                Case "foCal2"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 4
                Case "foSeries"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 5
                Case "foStates"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 6
                Case "foaddress"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 7
                Case "fointeg"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 8
                Case "fobranch"
                    If pVal.BeforeAction = False Then Exit Sub
                    oForm.PaneLevel = 9

                ' Sets U_Calc to "Y" on every state row and reloads the states matrix so the grid
                ' shows the change. It then forces Update mode so that button 1 saves the rows.
                Case "chkallstt"
                    If pVal.BeforeAction Then Exit Sub
                    oForm.Freeze(True)
                    oForm = SBO_Application.Forms.Item(FormUID)
                    Dim oDs As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET3")
                    For i = 0 To oDs.Size - 1
                        oDs.SetValue("U_Calc", i, "Y")
                    Next

                    oForm.Items.Item("mtxstates").Specific.LoadFromDataSource()
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    oForm.Freeze(False)

                ' Same as chkallstt, but sets U_Calc to "N" on every row.
                Case "cleallstt"
                    If pVal.BeforeAction Then Exit Sub
                    oForm.Freeze(True)
                    oForm = SBO_Application.Forms.Item(FormUID)
                    Dim oDs As SAPbouiCOM.DBDataSource = oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SET3")
                    For i = 0 To oDs.Size - 1
                        oDs.SetValue("U_Calc", i, "N")
                    Next
                    oForm.Items.Item("mtxstates").Specific.LoadFromDataSource()
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                    oForm.Freeze(False)

            End Select
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a choose-from-list closes. It copies columns of the first selected row into
    ''' header fields, then moves the form from OK to Update mode so that button 1 validates and
    ''' saves the change. A list closed without a selection has no SelectedObjects, and the handler
    ''' returns early.
    ''' </summary>
    Private Sub Event_ChooseFromList(FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pVal.BeforeAction = False Then
                Dim oForm = SBO_Application.Forms.Item(FormUID)
                Dim cflEvent As SAPbouiCOM.IChooseFromListEvent = pVal
                Dim sCFL_ID As String
                Dim oDT As SAPbouiCOM.DataTable

                sCFL_ID = cflEvent.ChooseFromListUID
                oForm.ChooseFromLists.Item(sCFL_ID)
                oDT = cflEvent.SelectedObjects
                If oDT Is Nothing Then Exit Sub
                Select Case sCFL_ID
                    Case "CFL_ITEM"
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_lineitem", 0, oDT.GetValue(0, 0))
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_lineitde", 0, oDT.GetValue(1, 0))
                    Case "CFL_TAX"
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_fTxCod", 0, oDT.GetValue(0, 0))
                    Case "CFL_TAXEX"
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_atextc", 0, oDT.GetValue(0, 0))
                    Case "CFL_ACCT"
                        ' Here column 1 goes to the account field and column 0 to the code field,
                        ' the reverse of the order used for the item fields.
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_jrnlTaxAcc", 0, oDT.GetValue(1, 0))
                        oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").SetValue("U_jrnlTaxCode", 0, oDT.GetValue(0, 0))
                End Select
                ' Values written to the data source by code do not switch the mode by themselves,
                ' so the switch is made explicitly.
                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then
                    oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                End If
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
    ''' <summary>
    ''' Returns False to cancel the save. The branch rules apply only when U_frbybr is "Y":
    ''' U_taxMode must then be Freight and U_taxdis must not be "Y". If an exception is caught, the
    ''' function falls through to its default False, so the save is blocked as well.
    ''' </summary>
    Private Function ValidateBeforeSave() As Boolean
        Try
            Dim oDs As SAPbouiCOM.DBDataSource = SBO_Application.Forms.Item("VALRABEX_ATX_SETT").DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT")

            ' Values are trimmed and upper-cased first, so "y" and "freight" match as well.
            If oDs.GetValue("U_frbybr", 0).Trim.ToUpper = "Y" Then
                If oDs.GetValue("U_taxMode", 0).Trim.ToUpper <> "FREIGHT" Then
                    SBO_Application.StatusBar.SetText("When additional expense by branch is enabled you must select Additional Expense mode at the calculation tab", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Return False
                End If
                If oDs.GetValue("U_taxdis", 0).Trim.ToUpper = "Y" Then
                    SBO_Application.StatusBar.SetText("When additional expense by branch is enabled you must disable discriminate taxes mode at the calculation tab", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Function
    ''' <summary>
    ''' Enables Item_101 only when U_sndicfdludf is "Y", and cmbitmcod only when it is "N". Any
    ''' other value, such as blank, disables both.
    ''' </summary>
    Private Sub SetComponentsStatus()
        Try
            Dim oForm = SBO_Application.Forms.Item("VALRABEX_ATX_SETT")
            oForm.Items.Item("Item_101").Enabled = (oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").GetValue("U_sndicfdludf", 0).Trim = "Y")
            oForm.Items.Item("cmbitmcod").Enabled = (oForm.DataSources.DBDataSources.Item("@VALRABEX_ATX_SETT").GetValue("U_sndicfdludf", 0).Trim = "N")
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub
End Class
