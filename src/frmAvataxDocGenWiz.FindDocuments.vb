' Gathers the document-search criteria from the Avatax document generation wizard form and passes
' them to QueryData, then formats the result grid "gridSel". Customer codes come from the "dtBP"
' table. Sort fields, filter fields, date ranges and document-type flags come from row 0 of the
' "dt" table. Field names typed by the user are resolved through GetFieldName, which checks them
' against the database with ValidateMarketingFieldExists and writes the resolved name back into
' "dt". The form stays frozen while this runs and is unfrozen in the Finally block.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Text
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Web
Imports Newtonsoft.Json
Imports Avalara.AvaTax.RestClient
Imports Valrabex
Imports Valrabex.Common
Imports Valrabex.AvataxLogic
Imports System.Text.RegularExpressions
Partial Public Class frmAvataxDocGenWiz


	''' <summary>
	''' Builds a DoGenWizParams from the form's data tables and runs the search. It stops early with
	''' a status bar error when no base document type is ticked.
	''' </summary>
	Private Sub LoadFindDocuments()
		Dim i As Integer
		Dim oForm As SAPbouiCOM.Form = Nothing
		Dim dt As SAPbouiCOM.DataTable
		Dim oGrid As SAPbouiCOM.Grid
		Dim doGenWizParams As DoGenWizParams = New DoGenWizParams()

		Try
			StaticClass.calculated = False
			oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
			' Freezing suppresses repaints during the grid changes below. Every exit, including
			' the Exit Sub further down, passes through the Finally that unfreezes the form.
			oForm.Freeze(True)

			dt = oForm.DataSources.DataTables.Item("dtBP")

			With doGenWizParams
				.CardCode = ""
				If dt.Rows.Count > 0 Then
					For i = 0 To dt.Rows.Count - 1
						' Each code is quoted and its apostrophes are doubled so the list can sit
						' inside SQL text. For example, rows A'B and C give "'A''B', 'C', ".
						.CardCode &= "'" & Replace(Convert.ToString(dt.GetValue("CardCode", i)), "'", "''") & "', "
					Next i
					' Drops the trailing ", " left by the loop. With no rows, CardCode stays
					' empty.
					.CardCode = .CardCode.Substring(0, .CardCode.Length - 2)
				End If

				dt = oForm.DataSources.DataTables.Item("dt")
				' GetFieldName may rewrite the "dt" cell to the resolved name, such as adding a U_
				' prefix, so the form shows the name actually used.
				.SortField1 = GetFieldName(dt.GetValue("sort1", 0), "sort1", oForm)
				.SortField2 = GetFieldName(dt.GetValue("sort2", 0), "sort2", oForm)
				.SortField3 = GetFieldName(dt.GetValue("sort3", 0), "sort3", oForm)
				.SortMethod1 = dt.GetValue("selSrt1", 0)
				.SortMethod2 = dt.GetValue("selSrt2", 0)
				.SortMethod3 = dt.GetValue("selSrt3", 0)
				' Each checked box becomes the text " NOT " with surrounding spaces, ready to
				' concatenate into a condition. An unchecked box becomes an empty string.
				.Not1 = IIf(dt.GetValue("chkNot1", 0) = "Y", " NOT ", "")
				.Not2 = IIf(dt.GetValue("chkNot2", 0) = "Y", " NOT ", "")
				.Not3 = IIf(dt.GetValue("chkNot3", 0) = "Y", " NOT ", "")
				.Not4 = IIf(dt.GetValue("chkNot4", 0) = "Y", " NOT ", "")
				.Not5 = IIf(dt.GetValue("chkNot5", 0) = "Y", " NOT ", "")

				.Field1 = GetFieldName(dt.GetValue("field1", 0), "field1", oForm)
				.Field2 = GetFieldName(dt.GetValue("field2", 0), "field2", oForm)
				.Field3 = GetFieldName(dt.GetValue("field3", 0), "field3", oForm)
				.Field4 = GetFieldName(dt.GetValue("field4", 0), "field4", oForm)
				.Field5 = GetFieldName(dt.GetValue("field5", 0), "field5", oForm)
				.From1 = dt.GetValue("from1", 0)
				.From2 = dt.GetValue("from2", 0)
				.From3 = dt.GetValue("from3", 0)
				.From4 = dt.GetValue("from4", 0)
				.From5 = dt.GetValue("from5", 0)
				.To1 = dt.GetValue("to1", 0)
				.To2 = dt.GetValue("to2", 0)
				.To3 = dt.GetValue("to3", 0)
				.To4 = dt.GetValue("to4", 0)
				.To5 = dt.GetValue("to5", 0)
				.ConsBy1 = dt.GetValue("consby1", 0)
				.ConsBy2 = dt.GetValue("consby2", 0)
				.ConsBy3 = dt.GetValue("consby3", 0)
				.ConsBy4 = dt.GetValue("consby4", 0)
				.PostingFrom = dt.GetValue("posDFrom", 0)
				.PostingTo = dt.GetValue("posDTo", 0)
				.DeliveryFrom = dt.GetValue("delDFrom", 0)
				.DeliveryTo = dt.GetValue("delDTo", 0)
				.PostingDoM = dt.GetValue("posdom", 0)
				.DeliveryDoM = dt.GetValue("deldom", 0)
				.UseBaseDraft = IIf(dt.GetValue("chkDRAFT", 0) = "Y", True, False)
				.IncludeSalesQuotations = IIf(dt.GetValue("chkSQ", 0) = "Y", True, False)
				.IncludeSalesOrders = IIf(dt.GetValue("chkSO", 0) = "Y", True, False)
				.IncludeDeliveries = IIf(dt.GetValue("chkDLV", 0) = "Y", True, False)
				.IncludeReturns = IIf(dt.GetValue("chkRET", 0) = "Y", True, False)
				.IncludeARInvoices = IIf(dt.GetValue("chkARI", 0) = "Y", True, False)
				.IncludePrinted = IIf(dt.GetValue("chkPrinted", 0) = "Y", True, False)
				.IncludeWithAvataxTaxCode = IIf(dt.GetValue("chkTaxCode", 0) = "Y", True, False)

				.DT = oForm.DataSources.DataTables.Item("dtgridSel")
				.TargetDocument = dt.GetValue("tardoc", 0)

				' The Include flags for printed documents and Avatax tax codes are filters, so
				' they do not count toward this check.
				If Not .UseBaseDraft And Not .IncludeSalesQuotations And Not .IncludeSalesOrders And Not .IncludeDeliveries _
				    And Not .IncludeReturns And Not .IncludeARInvoices Then
					AvataxCommonBiz.SetStatusBarMessage("Select at least one base document type.", "error", "LoadFindDocuments", False, False)
					Exit Sub
				End If
			End With


			QueryData(doGenWizParams)

			oGrid = oForm.Items.Item("gridSel").Specific

			' Only the selection column is editable. Every other column, from index 1 on, is made
			' read-only.
			oGrid.Columns.Item(0).Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
			CType(oGrid.Columns.Item("Doc"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "15"
			CType(oGrid.Columns.Item("Customer"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "2"
			For i = 1 To oGrid.Columns.Count - 1
				oGrid.Columns.Item(i).Editable = False
			Next

			CType(oGrid.Columns.Item("Total"), SAPbouiCOM.EditTextColumn).RightJustified = True

			' A single row whose Sel value is empty is removed, leaving the grid with no rows
			' instead of one blank row.
			If oGrid.DataTable.Rows.Count = 1 And oGrid.DataTable.GetValue("Sel", 0) = "" Then
				oGrid.DataTable.Rows.Clear()
			End If

		Catch ex As Exception
			Logger.Ex(ex, "", True)
		Finally
			oForm.Freeze(False)
		End Try
	End Sub

	''' <summary>
	''' Returns the resolved column name, or "" when the field is blank or not found. For example,
	''' "Color" that does not exist while "U_Color" does returns "U_Color" and stores it in
	''' formField. Whitespace-only input returns "" without a message.
	''' </summary>
	Function GetFieldName(ByVal field As String, ByVal formField As String, ByVal oForm As SAPbouiCOM.Form) As String
		If field.Length > 0 Then
			If ValidateMarketingFieldExists(field) Then
				oForm.DataSources.DataTables.Item("dt").SetValue(formField, 0, field)
				Return field
			ElseIf ValidateMarketingFieldExists("U_" & field) Then
				oForm.DataSources.DataTables.Item("dt").SetValue(formField, 0, "U_" & field)
				Return "U_" & field
			Else
				If Not field.Trim = "" Then AvataxCommonBiz.SetStatusBarMessage("Cannot find field: " & field, "error", "GetFieldName", False, False)
			End If
		End If
		Return ""
	End Function


	''' <summary>
	''' Rejects empty names and anything beyond word characters before the name is formatted into
	''' the query text. A query error also yields False, and the recordset is released in every
	''' case.
	''' </summary>
	Private Function ValidateMarketingFieldExists(ByVal [field] As String) As Boolean
		If [field] = "" Then
			Return False
		End If
		If Not Regex.IsMatch([field], "^\w+$") Then
			Return False
		End If
		Dim rs As Recordset = Nothing
		Try
			Dim query As String = String.Format(GlobalObjects.DbRes.GetString("ValidateMarketingFieldExists"), [field])
			rs = DirectCast(GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
			rs.DoQuery(query)
			If rs.RecordCount = 0 Then
				Return False
			End If

			Return True
		Catch
			Return False
		Finally
			Globals.ReleaseObject(rs)
		End Try
	End Function


End Class
