Option Compare Text

Imports Avalara.AvaTax.RestClient
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Valrabex.AvataxLogic
Imports Valrabex.Common
Imports Newtonsoft.Json
Imports Avatax.DataModel

Partial Public Class frmAvataxDocGenWiz

    Private Sub QueryData(ByRef params As DoGenWizParams)

        ' The query text starts empty and is built in pieces. If no source box is ticked in the
        ' non-draft branch, it stays shorter than ten characters. The Substring call in the "UNION
        ' ALL" check then throws, and the Catch block shows the status bar message.
        Dim query As String = ""
        Dim dynamicFrom As String = ""
        Dim dynamicWhere As String = ""
        Dim dynamicWhereJoin As String = ""
        Dim ObjType As Integer

        Try
            With params
                ' Without UseBaseDraft, one SELECT is built for each ticked source table and they
                ' are joined with UNION ALL. With UseBaseDraft, a single query is built and
                ' filtered by the target's object type.
                If Not .UseBaseDraft Then
                    ' The same head is reused in front of every source table's SELECT, so it must
                    ' not name a table itself.
                    dynamicFrom = DbRes.GetString("frmAvataxDocGenWiz01")
                    Dim bps As List(Of String) = GetConsolidateBPList(.CardCode, BoFatherCardTypes.cDelivery_sum)
                    bps.Add(.CardCode)
                    ' The card code filter is kept apart from the common WHERE text so that it can
                    ' be appended after the optional tax-code clause. It is empty when CardCode is
                    ' blank or only spaces.
                    dynamicWhereJoin = IIf(.CardCode.Trim = "", "", String.Format(DbRes.GetString("frmAvataxDocGenWiz02"), .CardCode))
                    ' A filter is added only when it is set: Nothing dates and a zero day-of-month
                    ' are skipped. Dates are written as MM/dd/yy. The five field-range filters
                    ' share one template. Only their From and To values have single quotes
                    ' doubled; the field names and Not flags go in as they stand.
                    dynamicWhere &= String.Format(DbRes.GetString("frmAvataxDocGenWiz03")) & _
                                    IIf(.PostingFrom = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz04"), Format(.PostingFrom, "MM/dd/yy"))) & _
                                    IIf(.PostingTo = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz05"), Format(.PostingTo, "MM/dd/yy"))) & _
                                    IIf(.DeliveryFrom = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz06"), Format(.DeliveryFrom, "MM/dd/yy"))) & _
                                    IIf(.DeliveryTo = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz07"), Format(.DeliveryTo, "MM/dd/yy"))) & _
                                    IIf(.PostingDoM > 0, " " & String.Format(DbRes.GetString("frmAvataxDocGenWizFilterDayOfMonth"), "DocDate", .PostingDoM), "") & _
                                    IIf(.DeliveryDoM > 0, " " & String.Format(DbRes.GetString("frmAvataxDocGenWizFilterDayOfMonth"), "DocDueDate", .DeliveryDoM), "") & _
                                    IIf(.Field1 = "", "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz16"), .Field1, Replace(.From1, "'", "''"), Replace(.To1, "'", "''"), .Not1)) & _
                                    IIf(.Field2 = "", "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz16"), .Field2, Replace(.From2, "'", "''"), Replace(.To2, "'", "''"), .Not2)) & _
                                    IIf(.Field3 = "", "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz16"), .Field3, Replace(.From3, "'", "''"), Replace(.To3, "'", "''"), .Not3)) & _
                                    IIf(.Field4 = "", "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz16"), .Field4, Replace(.From4, "'", "''"), Replace(.To4, "'", "''"), .Not4)) & _
                                    IIf(.Field5 = "", "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz16"), .Field5, Replace(.From5, "'", "''"), Replace(.To5, "'", "''"), .Not5)) & _
                                    IIf(.IncludePrinted, " " & DbRes.GetString("frmAvataxDocGenWiz15"), "")

                    ' Cuts a trailing AND left by the last filter. Under Option Compare Text a
                    ' lowercase "and" matches too. Example: "A AND B AND" has length 11, and
                    ' taking its first 7 characters gives "A AND B".
                    If Trim(dynamicWhere).Substring(Trim(dynamicWhere).Length - 4).Trim = "AND" Then
                        dynamicWhere = " " & dynamicWhere.Substring(0, Trim(dynamicWhere).Length - 4) & " "
                    End If

                    ' Sources are added in this order: quotations, orders, deliveries, returns,
                    ' invoices. Each piece is the head, its header table as T0, the common WHERE,
                    ' an optional tax-code filter on the matching line table, the card filter,
                    ' then "UNION ALL ".
                    If .IncludeSalesQuotations Then
                        query &= dynamicFrom & _
                                 String.Format(DbRes.GetString("fromTableAsT0"), "OQUT") & dynamicWhere & _
                                 IIf(.IncludeWithAvataxTaxCode, " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz18"), AvataxSettings.AvataxTaxCode, "QUT1", "T0"), "") & _
                                 dynamicWhereJoin & _
                                 "UNION ALL "
                    End If

                    ' Header and line table names are paired by hand (ORDR with RDR1), so a change
                    ' to one must be matched in the other.
                    If .IncludeSalesOrders Then
                        query &= dynamicFrom & _
                                String.Format(DbRes.GetString("fromTableAsT0"), "ORDR") & dynamicWhere & _
                                IIf(.IncludeWithAvataxTaxCode, " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz18"), AvataxSettings.AvataxTaxCode, "RDR1", "T0"), "") & _
                                dynamicWhereJoin & _
                                "UNION ALL "
                    End If

                    If .IncludeDeliveries Then
                        query &= dynamicFrom & _
                                 String.Format(DbRes.GetString("fromTableAsT0"), "ODLN") & dynamicWhere & _
                                 IIf(.IncludeWithAvataxTaxCode, " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz18"), AvataxSettings.AvataxTaxCode, "DLN1", "T0"), "") & _
                                 dynamicWhereJoin & _
                                 "UNION ALL "
                    End If

                    If .IncludeReturns Then
                        query &= dynamicFrom & _
                                 String.Format(DbRes.GetString("fromTableAsT0"), "ORDN") & dynamicWhere & _
                                 IIf(.IncludeWithAvataxTaxCode, " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz18"), AvataxSettings.AvataxTaxCode, "RDN1", "T0"), "") & _
                                 dynamicWhereJoin & _
                                 "UNION ALL "
                    End If

                    If .IncludeARInvoices Then
                        query &= dynamicFrom & _
                                  String.Format(DbRes.GetString("fromTableAsT0"), "OINV") & dynamicWhere & _
                                  IIf(.IncludeWithAvataxTaxCode, " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz18"), AvataxSettings.AvataxTaxCode, "INV1", "T0"), "") & _
                                  dynamicWhereJoin & _
                                  "UNION ALL "
                    End If

                Else
                    ' Option Compare Text makes these matches case-insensitive. A target not
                    ' listed leaves ObjType at 0, and 0 is then written into the object type
                    ' filter.
                    Select Case .TargetDocument
                        Case "A/R Invoice"
                            ObjType = 13
                        Case "A/R Credit Memo"
                            ObjType = 14
                        Case "Delivery"
                            ObjType = 15
                        Case "Return"
                            ObjType = 16
                        Case "Sales Order"
                            ObjType = 17
                    End Select
                    ' The draft branch uses its own head. Here the card code goes straight into
                    ' the WHERE text instead of being added at the end.
                    dynamicFrom = DbRes.GetString("frmAvataxDocGenWiz11")
                    dynamicWhere &= " WHERE " & String.Format(DbRes.GetString("frmAvataxDocGenWizFilterObjType"), ObjType) & _
                                    IIf(.CardCode.Trim = "", "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz02"), .CardCode)) & _
                                    IIf(.PostingFrom = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz04"), Format(.PostingFrom, "MM/dd/yy"))) & _
                                    IIf(.PostingTo = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz05"), Format(.PostingTo, "MM/dd/yy"))) & _
                                    IIf(.DeliveryFrom = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz06"), Format(.DeliveryFrom, "MM/dd/yy"))) & _
                                    IIf(.DeliveryTo = Nothing, "", " " & String.Format(DbRes.GetString("frmAvataxDocGenWiz07"), Format(.DeliveryTo, "MM/dd/yy"))) & _
                                    IIf(.PostingDoM > 0, " " & String.Format(DbRes.GetString("frmAvataxDocGenWizFilterDayOfMonth"), "DocDate", .PostingDoM), "") & _
                                    IIf(.DeliveryDoM > 0, " " & String.Format(DbRes.GetString("frmAvataxDocGenWizFilterDayOfMonth"), "DocDueDate", .DeliveryDoM), "") & _
                                    IIf(.IncludePrinted, " " & DbRes.GetString("frmAvataxDocGenWiz15"), "")


                    If Trim(dynamicWhere).Substring(Trim(dynamicWhere).Length - 4).Trim = "AND" Then
                        dynamicWhere = " " & dynamicWhere.Substring(0, Trim(dynamicWhere).Length - 3) & " "
                    End If

                    ' The draft query has no UNION ALL, so the trimming below leaves it as it is.
                    query &= dynamicFrom & " " & DbRes.GetString("frmAvataxDocGenWiz14") & dynamicWhere
                End If

                'check end with "Union ALL"
                If query.Substring(query.Length - 10).Trim = "UNION ALL" Then
                    ' Removes the last ten characters, which are exactly "UNION ALL " with its
                    ' trailing space, so the text ends after the last SELECT.
                    query = query.Substring(0, query.Length - 10)
                End If

                ' Sort keys are added in order 1, 2, 3, and an empty field skips its key. At least
                ' one must be set for ORDER BY to be written at all.
                If .SortField1 <> "" Or .SortField2 <> "" Or .SortField3 <> "" Then
                    query = query & " ORDER BY "
                    query &= IIf(.SortField1 = "", "", String.Format(DbRes.GetString("frmAvataxDocGenWiz17"), .SortField1, .SortMethod1)) & _
                                IIf(.SortField2 = "", "", String.Format(DbRes.GetString("frmAvataxDocGenWiz17"), .SortField2, .SortMethod2)) & _
                                IIf(.SortField3 = "", "", String.Format(DbRes.GetString("frmAvataxDocGenWiz17"), .SortField3, .SortMethod3))

                    ' Drops the last two characters that the final sort template leaves at the end
                    ' of the ORDER BY list.
                    query = query.Substring(0, query.Length - 2)
                End If
            End With

            ' The rows land in params.DT, which the caller passes in and reads the documents from
            ' afterwards.
            params.DT.ExecuteQuery(query)
        Catch ex As Exception
            ' The query text is logged both with the exception and at Info level, so the failing
            ' SQL is on record next to the error.
            Logger.Ex(ex, query, True)
            Logger.Log.Info(query)
            AvataxCommonBiz.SetStatusBarMessage("Error getting documents. " & ex.Message, "error", "", False, False)
        End Try
    End Sub


    ''' <summary>
    ''' Wraps each item in single quotes, with its own quotes removed rather than doubled, and joins
    ''' the items with ", ". Example: {"C1", "O'B"} gives "'C1', 'OB'". An empty list returns "",
    ''' and on an exception the part built so far is returned.
    ''' </summary>
    Public Shared Function GetCommaSeparatedForInClause(ByVal pList As List(Of String)) As String
        Dim str As String = ""
        Try
            For Each item As String In pList
                str &= "'" & Replace(item, "'", "") & "', "
            Next
            If str.Length > 2 Then
                Return str.Substring(0, str.Length() - 2)
            Else
                Return ""
            End If
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            Return str
        End Try
    End Function

    ''' <summary>
    ''' Runs query AvaTaxUtils02 for the card code and can append one extra clause chosen by
    ''' pFatherCardTypes. The default Nothing is the enum's zero value and adds no clause; values
    ''' other than the two listed also add nothing.
    ''' </summary>
    Public Shared Function GetConsolidateBPList(ByVal pCardCode As String, Optional ByVal pFatherCardTypes As BoFatherCardTypes = Nothing) As List(Of String)
        Dim oRset As Recordset = Nothing
        GetConsolidateBPList = New List(Of String)
        Try
            oRset = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' Quotes are stripped from the card code, not doubled, so a code containing a quote is
            ' searched without it.
            Dim sql As String = String.Format(DbRes.GetString("AvaTaxUtils02"), Replace(pCardCode, "'", ""))
            If Not pFatherCardTypes = Nothing Then
                Select Case pFatherCardTypes
                    Case BoFatherCardTypes.cPayments_sum
                        sql &= DbRes.GetString("AvaTaxUtils04")
                    Case BoFatherCardTypes.cDelivery_sum
                        sql &= DbRes.GetString("AvaTaxUtils03")
                End Select
            End If
            oRset.DoQuery(sql)
            While Not oRset.EoF
                ' Codes are trimmed and kept in the order the query returns them; duplicates are
                ' not removed.
                GetConsolidateBPList.Add(oRset.Fields.Item("CardCode").Value.ToString.Trim)
                oRset.MoveNext()
            End While
        Catch ex As Exception
            Logger.Ex(ex, "", True)
            ' On error the codes collected so far are returned. Finally releases the recordset COM
            ' object on both paths.
            Return GetConsolidateBPList
        Finally
            GlobalFunctions.Util_ReleaseObject(oRset)
        End Try
    End Function

    ''' <summary>
    ''' Turns gridGen into a confirmation view of the chosen rows only. dtgridSel is shrunk in
    ''' place, so the unticked rows are gone from that table afterwards.
    ''' </summary>
    Private Sub PrepareConfirmDisplay()
        Try
            Dim f As SAPbouiCOM.Form = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            Dim dtGridSel As SAPbouiCOM.DataTable = f.DataSources.DataTables.Item("dtgridSel")
            Dim row As Integer
            ' The loop walks backwards so that removing a row does not shift rows not yet visited.
            ' Example: removing row 1 of 3 moves row 2 to index 1, which a forward loop would
            ' skip.
            For row = dtGridSel.Rows.Count - 1 To 0 Step -1
                ' Only rows marked "N" are removed; any other value is kept.
                If dtGridSel.GetValue("Sel", row) = "N" Then
                    dtGridSel.Rows.Remove(row)
                End If
            Next row
            Dim oGrid As SAPbouiCOM.Grid = CType(f.Items.Item("gridGen").Specific, SAPbouiCOM.Grid)
            oGrid.DataTable = dtGridSel
            ' Column 0 becomes a checkbox and stays editable, because the loop that follows starts
            ' at column 1.
            oGrid.Columns.Item(0).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            Dim col As Integer
            For col = 1 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(col).Editable = False
            Next col
            Dim dt As SAPbouiCOM.DataTable = f.DataSources.DataTables.Item("dt")
            Dim linkCol As SAPbouiCOM.EditTextColumn = oGrid.Columns.Item("Created")
            ' When the header's draft flag is "Y", Created links to drafts. Otherwise it links to
            ' the target's object type, and a target not listed leaves the link type unchanged.
            If dt.GetValue("draft", 0) = "Y" Then
                linkCol.LinkedObjectType = "112"
            Else
                Select Case dt.GetValue("tardoc", 0)
                    Case "A/R Invoice"
                        linkCol.LinkedObjectType = "13"
                    Case "A/R Credit Memo"
                        linkCol.LinkedObjectType = "14"
                    Case "Delivery"
                        linkCol.LinkedObjectType = "15"
                    Case "Return"
                        linkCol.LinkedObjectType = "16"
                    Case "Sales Order"
                        linkCol.LinkedObjectType = "17"
                End Select
            End If
            linkCol = oGrid.Columns.Item("Customer")
            linkCol.LinkedObjectType = "2"
            linkCol = oGrid.Columns.Item("Doc")
            ' Doc is fixed to 15 here. Event_MatrixLinkPressed resets it for each row before a
            ' link opens.
            linkCol.LinkedObjectType = "15"
            linkCol = oGrid.Columns.Item("Total")
            linkCol.RightJustified = True
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

End Class
