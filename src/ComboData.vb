' Fills SAP Business One UI combo boxes with value/description pairs, either from fixed lists or
' from recordset rows whose SQL text comes from DbRes resource strings. Every loader is a shared
' sub that catches exceptions and passes them to Ex rather than raising them, so a failed load can
' leave a combo partly filled. The query-backed loaders share one pattern: empty the combo through
' ClearValidValues, optionally add a blank entry, add one entry per row, then select the first
' entry. Most fixed-list loaders do not clear first, so they expect a combo with no entries yet.
' Recordsets are released in Finally through GlobalFunctions.Util_ReleaseObject, and Option
' Compare Text makes string comparisons such as pFilterType = "" case-insensitive.
Option Compare Text
Option Explicit On
Imports SAPbobsCOM
Imports SAPbouiCOM

Imports Avatax.Logger

Public Class ComboData


#Region "Common"

    ''' <summary>
    ''' Removes entries by index from the last down to the first, so each removal never shifts the
    ''' index of an entry still to be removed; with Count 3 it removes index 2, then 1, then 0. An
    ''' empty collection runs no iterations.
    ''' </summary>
    Public Shared Sub ClearValidValues(ByRef pVal As ValidValues)
        Try
            For i As Integer = pVal.Count - 1 To 0 Step -1
                pVal.Remove(i, BoSearchKey.psk_Index)
            Next

        Catch exc As Exception
            ' The error is logged and not rethrown, so entries removed before the failure stay
            ' removed.
            Ex(exc)
        End Try
    End Sub
#End Region

#Region "Dynamic"
#End Region

#Region "Static"

    ''' <summary>
    ''' The document name is stored as the value and the description is empty, so the selected value
    ''' is the display text itself, for example "A/R Invoice".
    ''' </summary>
    Public Shared Sub LoadTargetDocumentTypes(pCombo As ComboBox, Optional pAddEmpty As Boolean = False)
        Dim recSet As Recordset = Nothing

        Try
            If pAddEmpty Then pCombo.ValidValues.Add("", "")

            pCombo.ValidValues.Add("Sales Order", "")
            pCombo.ValidValues.Add("Delivery", "")
            pCombo.ValidValues.Add("A/R Invoice", "")
            pCombo.ValidValues.Add("A/R Reserve Invoice", "")
            pCombo.ValidValues.Add("Return", "")
            pCombo.ValidValues.Add("A/R Credit Memo", "")

        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting by value rather than by index makes "ASC" the default even when a blank entry is
    ''' added in front of it.
    ''' </summary>
    Public Shared Sub LoadSortCombos(pCombo As ComboBox, Optional pAddEmpty As Boolean = False)
        Dim recSet As Recordset = Nothing

        Try
            If pAddEmpty Then pCombo.ValidValues.Add("", "")
            pCombo.ValidValues.Add("ASC", "Ascending")
            pCombo.ValidValues.Add("DESC", "Descending")
            pCombo.Select("ASC", BoSearchKey.psk_ByValue)
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    Public Shared Sub LoadDueDateModes(pCombo As ComboBox)
        Dim recSet As Recordset = Nothing

        Try
            pCombo.ValidValues.Add("UI", "User input")
            pCombo.ValidValues.Add("TT", "Today + Terms")
            pCombo.ValidValues.Add("DT", "Base Document date + Terms")
            pCombo.ValidValues.Add("UT", "Target Document date + Terms")

            ' Index 0 is always "UI" here, because this loader never adds a blank entry.
            pCombo.SelectExclusive(0, BoSearchKey.psk_Index)
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' The order is reversed from the other loaders: the display name is the value and the letter
    ''' is the description, so the selected value is "Ship to" or "Bill to", not "S" or "B".
    ''' </summary>
    Public Shared Sub LoadAddressTypes(pCombo As ComboBox, Optional pAddEmpty As Boolean = False)
        Dim recSet As Recordset = Nothing

        Try
            If pAddEmpty Then pCombo.ValidValues.Add("", "")

            pCombo.ValidValues.Add("Ship to", "S")
            pCombo.ValidValues.Add("Bill to", "B")
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' The blank "Any" entry means no filter on VAT status; "Y" and "N" are the stored flag values.
    ''' </summary>
    Public Shared Sub LoadVatStatus(pCombo As ComboBox, Optional pAddEmpty As Boolean = False)
        Try
            If pAddEmpty Then pCombo.ValidValues.Add("", "Any")
            pCombo.ValidValues.Add("Y", "Liable")
            pCombo.ValidValues.Add("N", "Exempt")

            ' The blank value exists only when pAddEmpty is True, so only then does this select
            ' "Any".
            pCombo.Select("", BoSearchKey.psk_ByValue)
        Catch exc As Exception
            Ex(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as LoadVatStatus: a blank "Any" entry when requested, then the Y/N flag values.
    ''' </summary>
    Public Shared Sub LoadCustomerActiveStatus(pCombo As ComboBox, Optional pAddEmpty As Boolean = False)
        Try
            If pAddEmpty Then pCombo.ValidValues.Add("", "Any")
            pCombo.ValidValues.Add("Y", "Active")
            pCombo.ValidValues.Add("N", "Inactive")

            pCombo.Select("", BoSearchKey.psk_ByValue)
        Catch exc As Exception
            Ex(exc)
        End Try
    End Sub

    ''' <summary>
    ''' The blank entry is always added here, so the selection by value "" always finds an entry.
    ''' </summary>
    Public Shared Sub LoadBPProperty(pCombo As ComboBox)
        Try
            pCombo.ValidValues.Add("", "")
            pCombo.ValidValues.Add("Y", "Yes")
            pCombo.ValidValues.Add("N", "No")
            pCombo.Select("", BoSearchKey.psk_ByValue)
        Catch exc As Exception
            Ex(exc)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is inverted relative to the labels: value "N" shows as Active and "Y" as Inactive,
    ''' matching a field that is "Y" when the record is inactive.
    ''' </summary>
    Public Shared Sub LoadActiveOrNot(pCombo As ComboBox, Optional pAddEmpty As Boolean = False)
        Dim recSet As Recordset = Nothing

        Try
            If pAddEmpty Then pCombo.ValidValues.Add("", "Any")
            pCombo.ValidValues.Add("N", "Active")
            pCombo.ValidValues.Add("Y", "Inactive")

            pCombo.Select("", BoSearchKey.psk_ByValue)
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' The codes C, S and L are the business partner type values; a blank "Any" entry precedes them
    ''' when requested.
    ''' </summary>
    Public Shared Sub LoadBPtypes(pCombo As ComboBox, Optional pAddEmpty As Boolean = False)
        Dim recSet As Recordset = Nothing

        Try
            If pAddEmpty Then pCombo.ValidValues.Add("", "Any")
            pCombo.ValidValues.Add("C", "Customers")
            pCombo.ValidValues.Add("S", "Vendors")
            pCombo.ValidValues.Add("L", "Leads")

            pCombo.Select("", BoSearchKey.psk_ByValue)
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' An empty or Nothing groupType loads every group; any other value is used as a filter in the
    ''' BpGroupsGet query.
    ''' </summary>
    Public Shared Sub LoadBPGroups(cmb As ComboBox, groupType As String)
        Dim recSet As Recordset = Nothing
        Try
            ClearValidValues(cmb.ValidValues)
            cmb.ValidValues.Add("", "")
            recSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)

            Dim qstr As String
            If (String.IsNullOrEmpty(groupType)) Then
                qstr = String.Format(DbRes.GetString("BpGroupsGetAll"))
            Else
                ' Single quotes are doubled before formatting so a value containing an apostrophe
                ' keeps the SQL string literal intact, for example O'Brien becomes O''Brien.
                qstr = String.Format(DbRes.GetString("BpGroupsGet"), groupType.Replace("'", "''"))
            End If
            recSet.DoQuery(qstr)
            recSet.MoveFirst()
            While Not recSet.EoF
                cmb.ValidValues.Add(recSet.Fields.Item("GroupCode").Value, recSet.Fields.Item("GroupName").Value)
                recSet.MoveNext()
            End While
            ' The blank entry added above makes Count at least 1, so this always selects the blank
            ' entry at index 0.
            If cmb.ValidValues.Count > 0 Then cmb.SelectExclusive(0, BoSearchKey.psk_Index)
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' Offers three fixed customer columns followed by every user-defined field of OCRD returned by
    ''' UdfFromTableGetList. No entry is selected afterwards.
    ''' </summary>
    Public Shared Sub LoadCustomerCodeOptions(pCombo As ComboBox)
        Dim recSet As Recordset = Nothing

        Try
            ClearValidValues(pCombo.ValidValues)
            pCombo.ValidValues.Add("CardCode", "Customer Code")
            pCombo.ValidValues.Add("CardName", "Customer Name")
            pCombo.ValidValues.Add("E_Mail", "Customer E-Mail")

            recSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)

            Dim strSQL As String
            strSQL = String.Format(DbRes.GetString("UdfFromTableGetList"), "OCRD")
            recSet.DoQuery(strSQL)
            recSet.MoveFirst()
            While Not recSet.EoF
                ' User-defined field columns carry the "U_" prefix, so an AliasID of "Region"
                ' becomes the value "U_Region", while its description becomes the display text.
                pCombo.ValidValues.Add("U_" & recSet.Fields.Item("AliasID").Value.ToString, recSet.Fields.Item("Descr").Value.ToString)
                recSet.MoveNext()
            End While
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadCustomerCodeOptions, but for item columns and the user-defined fields of
    ''' OITM.
    ''' </summary>
    Public Shared Sub LoadItemCodeOptions(pCombo As ComboBox)
        Dim recSet As Recordset = Nothing

        Try
            ClearValidValues(pCombo.ValidValues)
            pCombo.ValidValues.Add("ItemCode", "Item Code")
            pCombo.ValidValues.Add("SWW", "Aditional Identifier")

            recSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)

            Dim strSQL As String
            strSQL = String.Format(DbRes.GetString("UdfFromTableGetList"), "OITM")
            recSet.DoQuery(strSQL)
            recSet.MoveFirst()
            While Not recSet.EoF
                pCombo.ValidValues.Add("U_" & recSet.Fields.Item("AliasID").Value.ToString, recSet.Fields.Item("Descr").Value.ToString)
                recSet.MoveNext()
            End While
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is cleared or selected, so the combo should be empty before this call.
    ''' </summary>
    Public Shared Sub LoadBusinessPartnerIdFields(pCombo As ComboBox)
        Try
            pCombo.ValidValues.Add("FederalTaxID", "Federal Tax ID")
            pCombo.ValidValues.Add("U_VALRABEX_VATID", "U_VALRABEX_VATID")
        Catch exc As Exception
            Ex(exc)
        End Try
    End Sub

    Public Shared Sub LoadCommittedUncommitted(pCombo As ComboBox)
        Dim recSet As Recordset = Nothing

        Try
            pCombo.ValidValues.Add("C", "Committed")
            pCombo.ValidValues.Add("U", "Uncommitted")
        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' One query feeds every combo in the list. Each row is added to all combos inside the row
    ''' loop, so they all end with identical entries in the same order. Clearing is done for all
    ''' combos before any blank entry is added.
    ''' </summary>
    Public Shared Sub LoadPriceLists(pCombos As List(Of ComboBox), Optional pAddEmpty As Boolean = False)
        Dim recSet As Recordset = Nothing, pCombo As ComboBox

        Try
            For Each pCombo In pCombos
                ClearValidValues(pCombo.ValidValues)
            Next

            If pAddEmpty Then
                For Each pCombo In pCombos
                    pCombo.ValidValues.Add("", "")
                Next
            End If

            recSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            recSet.DoQuery(DbRes.GetString("ComboData01"))

            recSet.MoveFirst()
            While Not recSet.EoF
                For Each pCombo In pCombos
                    ' ListNum is the stored value and ListName the display text.
                    pCombo.ValidValues.Add(recSet.Fields.Item("ListNum").Value, recSet.Fields.Item("ListName").Value)
                Next
                recSet.MoveNext()
            End While

            For Each pCombo In pCombos
                ' This picks the blank entry when pAddEmpty is True, otherwise the first price
                ' list. The Count check skips a combo left empty because no rows came back and no
                ' blank was added.
                If pCombo.ValidValues.Count > 0 Then pCombo.SelectExclusive(0, BoSearchKey.psk_Index)
            Next

        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as LoadPriceLists, filling every combo in the list from the ComboData02 query with
    ''' expense codes and names.
    ''' </summary>
    Public Shared Sub LoadAdditionalExpenses(pCombos As List(Of ComboBox), Optional pAddEmpty As Boolean = False)
        Dim recSet As Recordset = Nothing, pCombo As ComboBox

        Try
            For Each pCombo In pCombos
                ClearValidValues(pCombo.ValidValues)
            Next

            If pAddEmpty Then
                For Each pCombo In pCombos
                    pCombo.ValidValues.Add("", "")
                Next
            End If

            recSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            recSet.DoQuery(DbRes.GetString("ComboData02"))

            recSet.MoveFirst()
            While Not recSet.EoF
                For Each pCombo In pCombos
                    pCombo.ValidValues.Add(recSet.Fields.Item("ExpnsCode").Value, recSet.Fields.Item("ExpnsName").Value)
                Next
                recSet.MoveNext()
            End While

            For Each pCombo In pCombos
                If pCombo.ValidValues.Count > 0 Then pCombo.SelectExclusive(0, BoSearchKey.psk_Index)
            Next

        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    Public Shared Sub LoadDocumentSeries(pCombo As ComboBox, pObjectType As Integer)
        Dim recSet As Recordset = Nothing

        Try
            ClearValidValues(pCombo.ValidValues)

            recSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' The object type is an Integer formatted into the query, so no quote doubling is
            ' needed.
            recSet.DoQuery(String.Format(DbRes.GetString("DocumentSeriesByObjectCode"), pObjectType))

            recSet.MoveFirst()
            While Not recSet.EoF
                pCombo.ValidValues.Add(recSet.Fields.Item("Series").Value, recSet.Fields.Item("SeriesName").Value)
                recSet.MoveNext()
            End While

            ' With no blank entry, this selects the first series returned, or nothing when the
            ' object type has no series.
            If pCombo.ValidValues.Count > 0 Then pCombo.SelectExclusive(0, BoSearchKey.psk_Index)

        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' An empty pFilterType runs the unfiltered ComboData04 query. Any other value is quote-escaped
    ''' and formatted into ComboData05.
    ''' </summary>
    Public Shared Sub LoadMarketingDocumentUDFs(pCombo As ComboBox, Optional pFilterType As String = "")
        Dim recSet As Recordset = Nothing, sQuery As String = ""

        Try
            ClearValidValues(pCombo.ValidValues)

            recSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)

            If pFilterType = "" Then
                sQuery = DbRes.GetString("ComboData04")
            Else
                sQuery = String.Format(DbRes.GetString("ComboData05"), pFilterType.Replace("'", "''"))
            End If
            recSet.DoQuery(sQuery)
            recSet.MoveFirst()
            While Not recSet.EoF
                ' Unlike the customer and item loaders, AliasID is added without the "U_" prefix.
                pCombo.ValidValues.Add(recSet.Fields.Item("AliasID").Value, recSet.Fields.Item("Descr").Value)
                recSet.MoveNext()
            End While

            If pCombo.ValidValues.Count > 0 Then pCombo.SelectExclusive(0, BoSearchKey.psk_Index)

        Catch exc As Exception
            Ex(exc)
        Finally
            GlobalFunctions.Util_ReleaseObject(recSet)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing or whitespace-only value leaves the current selection unchanged. Any exception
    ''' from SelectExclusive is discarded without calling Ex, so a failed selection also leaves the
    ''' previous selection in place and nothing is logged.
    ''' </summary>
    Public Shared Sub SelectItemValue(pCombo As ComboBox, pValue As String)
        Try
            If pValue Is Nothing Then Exit Sub
            If pValue.Trim() = "" Then Exit Sub

            If pCombo.ValidValues.Count > 0 Then pCombo.SelectExclusive(pValue, BoSearchKey.psk_ByValue)

        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
