' Copies the stored settings of one saved parameter set into the wizard's header data table,
' deletes saved parameter sets, and turns a stored sort code into a SQL sort keyword. Both
' set-handling routines read the same "dtParaSet" grid and act on the rows whose "Sel" column is
' "Y". Loading writes into row 0 of the "dt" table. Deleting runs a delete per selected code, then
' requeries the grid and calls LoadParametersSet so the grid matches the database. With Option
' Compare Text, the "Y" and "A" tests here ignore case.
Option Compare Text

Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Data
Imports System.Data.SqlClient
Imports Valrabex
Imports Valrabex.AvataxLogic
Imports Avatax.GlobalObjects

Partial Public Class frmAvataxDocGenWiz

#Region "General Methods"

    ''' <summary>
    ''' Fills header row 0 from the first selected set whose lookup query returns a record. It does
    ''' nothing if no row is selected or no selected code is found. Any exception is logged and not
    ''' rethrown, so fields already written before the failure keep their new values.
    ''' </summary>
    Private Sub LoadParameterValues(ByVal oForm As SAPbouiCOM.Form)
        Dim oDtHDoc, oDtPara As SAPbouiCOM.DataTable
        Dim rsDtls As SAPbobsCOM.Recordset = Nothing
        Dim QueryString As String
        ' The flag is reset before anything else, so it is cleared even when no set is loaded or
        ' the lookup fails.
        StaticClass.calculated = False
        Try
            oDtHDoc = oForm.DataSources.DataTables.Item("dt")
            oDtPara = oForm.DataSources.DataTables.Item("dtParaSet")
            For intCount As Integer = 0 To oDtPara.Rows.Count - 1
                ' Selected rows are checked in grid order. A selected code with no matching record
                ' is skipped, and the next selected row is tried.
                If oDtPara.GetValue("Sel", intCount) = "Y" Then

                    rsDtls = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' The query text comes from the resource entry, and the code fills its format
                    ' placeholder. Doubling single quotes keeps a code such as O'Brien inside a
                    ' quoted SQL literal: it becomes O''Brien.
                    QueryString = String.Format(DbRes.GetString("frmAvataxDocGenWiz19").ToString(), Convert.ToString(oDtPara.GetValue("Code", intCount)).Replace("'", "''"))
                    rsDtls.DoQuery(QueryString)
                    If rsDtls.RecordCount > 0 Then
                        oDtHDoc.SetValue("setname", 0, rsDtls.Fields.Item("U_SetName").Value.ToString())
                        oDtHDoc.SetValue("setdesc", 0, rsDtls.Fields.Item("U_SetDescription").Value.ToString())

                        oDtHDoc.SetValue("tardoc", 0, rsDtls.Fields.Item("U_TargetTargetDoc").Value.ToString())
                        ' LoadTargetDocSeries runs right after the target document is stored and
                        ' before the saved series value is written further below.
                        LoadTargetDocSeries()

                        oDtHDoc.SetValue("chkSQ", 0, rsDtls.Fields.Item("U_BaseSalesQuotation").Value.ToString())
                        oDtHDoc.SetValue("chkSO", 0, rsDtls.Fields.Item("U_BaseSalesOrder").Value.ToString())
                        oDtHDoc.SetValue("chkDLV", 0, rsDtls.Fields.Item("U_BaseDelivery").Value.ToString())
                        oDtHDoc.SetValue("chkDRAFT", 0, rsDtls.Fields.Item("U_BaseDraft").Value.ToString())
                        oDtHDoc.SetValue("chkPrinted", 0, rsDtls.Fields.Item("U_BasePrinted").Value.ToString())
                        oDtHDoc.SetValue("chkTaxCode", 0, rsDtls.Fields.Item("U_BaseAvaTaxCode").Value.ToString())
                        oDtHDoc.SetValue("chkCpAvF", 0, rsDtls.Fields.Item("U_CopyAvFf").Value.ToString())
                        ' The posting, delivery and document dates always start at the current
                        ' time. They are not taken from the stored set.
                        oDtHDoc.SetValue("postdate", 0, DateTime.Now)
                        oDtHDoc.SetValue("deldate", 0, DateTime.Now)
                        oDtHDoc.SetValue("docdate", 0, DateTime.Now)
                        Dim fromDateString As String = rsDtls.Fields.Item("U_PostingDateFrom").Value.ToString()
                        Dim fromDate As Date
                        ' The date range fields are written only when the stored text parses as a
                        ' date. On a blank or unparsable value, the field keeps whatever it held
                        ' before.
                        If Date.TryParse(fromDateString, fromDate) Then
                            oDtHDoc.SetValue("posDFrom", 0, fromDate)
                        End If
                        Dim toDateString As String = rsDtls.Fields.Item("U_PostingDateTo").Value.ToString()
                        ' The fromDate variable is reused here only as the parse target, and the
                        ' parsed value goes to the "posDTo" field.
                        If Date.TryParse(toDateString, fromDate) Then
                            oDtHDoc.SetValue("posDTo", 0, fromDate)
                        End If
                        Dim delFromDateString As String = rsDtls.Fields.Item("U_DeliveryDateFrom").Value.ToString()
                        Dim delFromDate As Date
                        If Date.TryParse(delFromDateString, delFromDate) Then
                            oDtHDoc.SetValue("delDFrom", 0, delFromDate)
                        End If
                        Dim delToDateString As String = rsDtls.Fields.Item("U_DeliveryDateTo").Value.ToString()
                        If Date.TryParse(delToDateString, fromDate) Then
                            oDtHDoc.SetValue("delDTo", 0, fromDate)
                        End If

                        ' A day-of-month of zero or less leaves "posdom" untouched, so a stored 0
                        ' does not overwrite an existing value. The same rule applies to "deldom"
                        ' below.
                        Dim postDoM = Convert.ToInt32(rsDtls.Fields.Item("U_PostingDoM").Value)
                        If postDoM > 0 Then
                            oDtHDoc.SetValue("posdom", 0, Convert.ToInt32(rsDtls.Fields.Item("U_PostingDoM").Value))
                        End If
                        Dim delDoM = Convert.ToInt32(rsDtls.Fields.Item("U_DeliveryDoM").Value)
                        If delDoM > 0 Then
                            oDtHDoc.SetValue("deldom", 0, Convert.ToInt32(rsDtls.Fields.Item("U_DeliveryDoM").Value))
                        End If
                        oDtHDoc.SetValue("delmode", 0, rsDtls.Fields.Item("U_TrgtDelDueDtMde").Value.ToString())
                        oDtHDoc.SetValue("series", 0, rsDtls.Fields.Item("U_TargetSeries").Value.ToString())
                        oDtHDoc.SetValue("draft", 0, rsDtls.Fields.Item("U_CreateDraftDoc").Value.ToString())
                        oDtHDoc.SetValue("postdat", 0, rsDtls.Fields.Item("U_UseBsDocPstDate").Value.ToString())

                        oDtHDoc.SetValue("chkAddCapt", 0, rsDtls.Fields.Item("U_AddCptToTrgtDoc").Value.ToString())
                        oDtHDoc.SetValue("chkUpdUDF", 0, rsDtls.Fields.Item("U_UpdFrghtsTax").Value.ToString())
                        oDtHDoc.SetValue("chkCloBas", 0, rsDtls.Fields.Item("U_CloBaseDoc").Value.ToString())
                        oDtHDoc.SetValue("chkQtyZe", 0, rsDtls.Fields.Item("U_ChkQtyZe").Value.ToString())
                        oDtHDoc.SetValue("consudf", 0, rsDtls.Fields.Item("U_CopyBaseUDF").Value.ToString())
                        oDtHDoc.SetValue("baseudf", 0, rsDtls.Fields.Item("U_BaseUDF").Value.ToString())
                        oDtHDoc.SetValue("tarfreight", 0, rsDtls.Fields.Item("U_TargetFreight").Value.ToString())
                        oDtHDoc.SetValue("consudf2", 0, rsDtls.Fields.Item("U_CopyBaseUDF2").Value.ToString())
                        oDtHDoc.SetValue("baseudf2", 0, rsDtls.Fields.Item("U_BaseUDF2").Value.ToString())
                        oDtHDoc.SetValue("tarfreight2", 0, rsDtls.Fields.Item("U_TargetFreight2").Value.ToString())
                        oDtHDoc.SetValue("consbp", 0, rsDtls.Fields.Item("U_BsnssPartnerCns").Value.ToString())
                        oDtHDoc.SetValue("consdef", 0, rsDtls.Fields.Item("U_DefaultCons").Value.ToString())

                        oDtHDoc.SetValue("consnac", 0, rsDtls.Fields.Item("U_CustomerRefNo").Value.ToString())
                        oDtHDoc.SetValue("consst", 0, rsDtls.Fields.Item("U_ShpToAddrssCns").Value.ToString())
                        oDtHDoc.SetValue("consby1", 0, rsDtls.Fields.Item("U_ConsField1").Value.ToString())
                        oDtHDoc.SetValue("consby2", 0, rsDtls.Fields.Item("U_ConsField2").Value.ToString())
                        oDtHDoc.SetValue("consby3", 0, rsDtls.Fields.Item("U_ConsField3").Value.ToString())
                        oDtHDoc.SetValue("consby4", 0, rsDtls.Fields.Item("U_ConsField4").Value.ToString())
                        oDtHDoc.SetValue("noconsblank", 0, rsDtls.Fields.Item("U_DontConsBlanks").Value.ToString())

                        oDtHDoc.SetValue("sort1", 0, rsDtls.Fields.Item("U_SortField1").Value.ToString())
                        oDtHDoc.SetValue("sort2", 0, rsDtls.Fields.Item("U_SortField2").Value.ToString())
                        oDtHDoc.SetValue("sort3", 0, rsDtls.Fields.Item("U_SortField3").Value.ToString())

                        ' Each stored sort code is mapped through GetSortOrder, so the table holds
                        ' "ASC" or "DESC" rather than the raw code.
                        oDtHDoc.SetValue("selSrt1", 0, GetSortOrder(rsDtls.Fields.Item("U_SortOrder1").Value.ToString()))
                        oDtHDoc.SetValue("selSrt2", 0, GetSortOrder(rsDtls.Fields.Item("U_SortOrder2").Value.ToString()))
                        oDtHDoc.SetValue("selSrt3", 0, GetSortOrder(rsDtls.Fields.Item("U_SortOrder3").Value.ToString()))

                        oDtHDoc.SetValue("chkNot1", 0, rsDtls.Fields.Item("U_FilterNot1").Value.ToString())
                        oDtHDoc.SetValue("chkNot2", 0, rsDtls.Fields.Item("U_FilterNot2").Value.ToString())
                        oDtHDoc.SetValue("chkNot3", 0, rsDtls.Fields.Item("U_FilterNot3").Value.ToString())
                        oDtHDoc.SetValue("chkNot4", 0, rsDtls.Fields.Item("U_FilterNot4").Value.ToString())
                        oDtHDoc.SetValue("chkNot5", 0, rsDtls.Fields.Item("U_FilterNot5").Value.ToString())

                        oDtHDoc.SetValue("field1", 0, rsDtls.Fields.Item("U_FiltrFldName1").Value.ToString())
                        oDtHDoc.SetValue("field2", 0, rsDtls.Fields.Item("U_FiltrFldName2").Value.ToString())
                        oDtHDoc.SetValue("field3", 0, rsDtls.Fields.Item("U_FiltrFldName3").Value.ToString())
                        oDtHDoc.SetValue("field4", 0, rsDtls.Fields.Item("U_FiltrFldName4").Value.ToString())
                        oDtHDoc.SetValue("field5", 0, rsDtls.Fields.Item("U_FiltrFldName5").Value.ToString())


                        oDtHDoc.SetValue("from1", 0, rsDtls.Fields.Item("U_FilterFrom1").Value.ToString())
                        oDtHDoc.SetValue("from2", 0, rsDtls.Fields.Item("U_FilterFrom2").Value.ToString())
                        oDtHDoc.SetValue("from3", 0, rsDtls.Fields.Item("U_FilterFrom3").Value.ToString())
                        oDtHDoc.SetValue("from4", 0, rsDtls.Fields.Item("U_FilterFrom4").Value.ToString())
                        oDtHDoc.SetValue("from5", 0, rsDtls.Fields.Item("U_FilterFrom5").Value.ToString())

                        oDtHDoc.SetValue("to1", 0, rsDtls.Fields.Item("U_FilterTo1").Value.ToString())
                        oDtHDoc.SetValue("to2", 0, rsDtls.Fields.Item("U_FilterTo2").Value.ToString())
                        oDtHDoc.SetValue("to3", 0, rsDtls.Fields.Item("U_FilterTo3").Value.ToString())
                        oDtHDoc.SetValue("to4", 0, rsDtls.Fields.Item("U_FilterTo4").Value.ToString())
                        oDtHDoc.SetValue("to5", 0, rsDtls.Fields.Item("U_FilterTo5").Value.ToString())

                        ' Stops after the first set that loaded, so if several rows are selected,
                        ' only the earliest match fills the form.
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Call Logger.Ex(ex)
        Finally
            ' Only the recordset held by the variable at this point is released here.
            Globals.ReleaseObject(rsDtls)
        End Try

    End Sub
    ''' <summary>
    ''' Deletes every selected parameter set, one query per code, then refreshes the grid. Errors
    ''' are logged and not rethrown.
    ''' </summary>
    Private Sub DeleteParameterValues(ByVal oForm As SAPbouiCOM.Form)
        Dim oDtHDoc, oDtPara As SAPbouiCOM.DataTable
        oDtHDoc = oForm.DataSources.DataTables.Item("dt")
        oDtPara = Nothing
        oDtPara = oForm.DataSources.DataTables.Item("dtParaSet")

        Try
            For intCount As Integer = 0 To oDtPara.Rows.Count - 1
                If oDtPara.GetValue("Sel", intCount) = "Y" Then
                    Dim rsDtls As SAPbobsCOM.Recordset
                    rsDtls = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' The delete query comes from its own resource entry, formatted with the
                    ' selected code, with quotes doubled the same way as in loading.
                    Dim QueryString1 As String = String.Format(DbRes.GetString("frmAvataxDocGenWiz20").ToString(), Convert.ToString(oDtPara.GetValue("Code", intCount)).Replace("'", "''"))
                    rsDtls.DoQuery(QueryString1)
                    ' Each per-row recordset is released right after its query runs, so none is
                    ' left open between iterations.
                    Globals.ReleaseObject(rsDtls)
                End If
            Next
            ' This success message is shown whenever the loop finishes, even when no row was
            ' selected.
            HandleSAPB1.SBO_Application.SetStatusBarMessage("Parameter Sets Successfully Deleted", 5, False)
            ' The form is frozen while the grid is requeried and reloaded, which avoids repainting
            ' for each change.
            oForm.Freeze(True)
            oDtPara.ExecuteQuery(DbRes.GetString("DgwParametersSetFind").ToString())
            ' LoadParametersSet runs after the requery, so it works from the list that no longer
            ' contains the deleted sets.
            LoadParametersSet()
            oForm.Freeze(False)

        Catch ex As Exception
            Call Logger.Ex(ex)
            ' The form is unfrozen on failure too, so it is never left frozen. This call is also
            ' made when the error happens before the freeze, for example during the delete loop.
            oForm.Freeze(False)

        End Try


    End Sub
    ''' <summary>
    ''' Only "A" (in any case, because of Option Compare Text) gives "ASC". Every other value gives
    ''' "DESC", including an empty string or "D". For example, "a" returns "ASC" and "" returns
    ''' "DESC".
    ''' </summary>
    Private Function GetSortOrder(ByVal field As String) As String
        If field = "A" Then
            Return "ASC"
        Else
            Return "DESC"

        End If
    End Function
#End Region

End Class
