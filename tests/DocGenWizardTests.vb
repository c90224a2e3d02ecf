''' <summary>
''' The document generation wizard (menu VALRABEX_AvaTaxDGW): target documents made from the base documents found,
''' consolidation, parameter sets.
''' </summary>
Public Class DocGenWizardTests
    ''' <summary>
    ''' The wizard's form id, used by every Run command and by the close checks.
    ''' </summary>
    Private Const F = "VALRABEX_ATX_DGW"

    ''' <summary>Three open sales orders: 1 and 2 for C1 (two lines and one line), 3 for C2.</summary>
    Private Shared Sub SeedOrders(db As String)
        ' Worked totals: order 1 is 20 + 10 = 30, order 2 is 20, and order 3 is 50. Each line's
        ' OpenQty equals its Quantity, so every line is still fully open when the wizard searches.
        Scalar(db, "INSERT INTO ""OITM"" (""ItemCode"", ""ItemName"") VALUES ('A1', 'Widget'), ('A2', 'Gadget');" &
                   "INSERT INTO ""OCRD"" (""CardCode"", ""CardName"", ""CardType"") VALUES ('C1', 'Customer One', 'C'), ('C2', 'Customer Two', 'C');" &
                   "INSERT INTO ""ORDR"" (""DocEntry"", ""DocNum"", ""ObjType"", ""CardCode"", ""CardName"", ""DocDate"", ""DocDueDate"", ""TaxDate"", ""DocTotal"") VALUES " &
                   "(1, 1, '17', 'C1', 'Customer One', '2025-01-10', '2025-01-20', '2025-01-10', 30), (2, 2, '17', 'C1', 'Customer One', '2025-01-11', '2025-01-21', '2025-01-11', 20)," &
                   "(3, 3, '17', 'C2', 'Customer Two', '2025-01-12', '2025-01-22', '2025-01-12', 50);" &
                   "INSERT INTO ""RDR1"" (""DocEntry"", ""LineNum"", ""ObjType"", ""ItemCode"", ""Quantity"", ""Price"", ""LineTotal"", ""OpenQty"") VALUES " &
                   "(1, 0, '17', 'A1', 2, 10, 20, 2), (1, 1, '17', 'A2', 1, 10, 10, 1), (2, 0, '17', 'A1', 2, 10, 20, 2), (3, 0, '17', 'A2', 5, 10, 50, 5)")
    End Sub

    ''' <summary>Opens the wizard with new parameters: A/R invoices from sales orders (pane 3).</summary>
    Private Shared Sub ChooseInvoicesFromOrders()
        Run("menu VALRABEX_AvaTaxDGW")
        ' The two Next presses move from the first pane through the parameter pane (New parameters
        ' is the default) to pane 3. Pane 3 is where the target document and its base documents
        ' are chosen.
        Run("press " & F & " btnNext")
        Run("press " & F & " btnNext")
        Run("select " & F & " cmbTarDoc ""A/R Invoice""")
        Run("check " & F & " chkSO")
    End Sub

    ''' <summary>From pane 3: finds the base documents, selects them all and goes to pane 7.</summary>
    Private Shared Sub FindAndSelectAll()
        ' Next on pane 3 runs the search that fills gridSel, btnChkAll ticks every row, and the
        ' second Next moves on to pane 7.
        Run("press " & F & " btnNext")
        Run("press " & F & " btnChkAll")
        Run("press " & F & " btnNext")
    End Sub

    ''' <summary>Pane 7: runs with the option button and waits; returns the form as shown.</summary>
    Private Shared Function Finish(runOption As String) As String
        ' The chosen option button decides what the final Next does. The wait is needed because
        ' the creation runs in the background, so the form is shown only after the run has
        ' finished.
        Run("check " & F & " " & runOption)
        Run("press " & F & " btnNext")
        Run("wait")
        Return Run("show " & F)
    End Function

    Private Shared Function Count(db As String, sql As String) As Integer
        ' CInt needs the query to return a numeric, non-null value, which a COUNT(*) always does.
        Return CInt(Scalar(db, sql))
    End Function

    <Fact>
    Public Sub CreatesOneInvoicePerOrderAndClosesTheOrders()
        Dim db = StartAddon("avatax_dgw_job")
        SeedOrders(db)
        ChooseInvoicesFromOrders()
        FindAndSelectAll()
        Dim shown = Finish("rdbExecute")

        ' Grid row 0 is order 1, and its target document is invoice 1. Each order becomes its own
        ' invoice, so orders 1, 2 and 3 map to invoices 1, 2 and 3.
        Assert.Contains("0 | Y | 1 | 1 | Sales Order | C1 | Customer One |  | 20250110 | 20250120 | 30 | 1 | 1 | Success | Created, did not attempt to Post", shown)
        Assert.Contains("2 | Y | 3 | 3 | Sales Order | C2 | Customer Two |  | 20250112 | 20250122 | 50 | 3 | 3 | Success", shown)
        Assert.Equal(3, Count(db, "SELECT COUNT(*) FROM ""OINV"""))
        ' Every invoice line carries BaseType 17 with the order's entry and line. Invoice 1
        ' therefore has two lines (1/0 and 1/1) copied from order 1.
        Assert.Equal("1:17/1/0 1:17/1/1 2:17/2/0 3:17/3/0", Scalar(db, "SELECT string_agg(""DocEntry"" || ':' || ""BaseType"" || '/' || ""BaseEntry"" || '/' || ""BaseLine"", ' ' ORDER BY ""DocEntry"", ""LineNum"") FROM ""INV1"""))
        Assert.Equal("Based on Sales Order 2.", Scalar(db, "SELECT ""Comments"" FROM ""OINV"" WHERE ""DocEntry"" = 2"))
        ' Once its open lines are invoiced, each order must be closed (DocStatus 'C').
        Assert.Equal(0, Count(db, "SELECT COUNT(*) FROM ""ORDR"" WHERE ""DocStatus"" <> 'C'"))
        Assert.Contains("closed " & F, Run("close " & F))
    End Sub

    <Fact>
    Public Sub NothingToProcessFinishesAndTheFormCloses()
        StartAddon("avatax_dgw_empty")
        ChooseInvoicesFromOrders()
        Run("press " & F & " btnNext")
        ' No orders were seeded, so the search finds nothing. btnDo must still finish the run and
        ' leave the form closable.
        Assert.Contains("gridSel      grid           data table dtgridSel, 0 row(s)", Run("show " & F))
        Run("press " & F & " btnDo")
        Run("wait")
        Assert.Contains("closed " & F, Run("close " & F))
    End Sub

    <Fact>
    Public Sub ConsolidatesByCustomer()
        Dim db = StartAddon("avatax_dgw_cons")
        SeedOrders(db)
        ChooseInvoicesFromOrders()
        ' chkcodef consolidates by customer. Orders 1 and 2 (C1) go into invoice 1, with a total
        ' of 30 + 20 = 50 and 2 + 1 = 3 lines, and order 3 (C2) becomes invoice 2.
        Run("check " & F & " chkcodef")
        FindAndSelectAll()
        Dim shown = Finish("rdbExecute")

        Assert.Contains("1 | Y | 2 | 2 | Sales Order | C1 | Customer One |  | 20250111 | 20250121 | 20 | 1 | 1 | Success", shown)
        Assert.Contains("2 | Y | 3 | 3 | Sales Order | C2 | Customer Two |  | 20250112 | 20250122 | 50 | 2 | 2 | Success", shown)
        Assert.Equal("1:C1:50.000000:Based on Sales Order 1, Sales Order 2. 2:C2:50.000000:Based on Sales Order 3.",
                     Scalar(db, "SELECT string_agg(""DocEntry"" || ':' || ""CardCode"" || ':' || ""DocTotal"" || ':' || ""Comments"", ' ' ORDER BY ""DocEntry"") FROM ""OINV"""))
        Assert.Equal(3, Count(db, "SELECT COUNT(*) FROM ""INV1"" WHERE ""DocEntry"" = 1"))
    End Sub

    <Fact>
    Public Sub SavesLoadsAndDeletesParameterSet()
        Dim db = StartAddon("avatax_dgw_param")
        SeedOrders(db)
        ChooseInvoicesFromOrders()
        Run("check " & F & " chkcodef")
        FindAndSelectAll()
        Run("set " & F & " txtSetName ""Orders to invoices""")
        ' rdbSaveEx stores the parameter set under txtSetName. The assertions below show that
        ' after this press the form is closed, the set is stored with its target and both ticks as
        ' Y, and no invoice exists.
        Run("check " & F & " rdbSaveEx")
        Assert.Contains("Parameter Set Saved Successfully.", Run("press " & F & " btnNext"))
        Assert.DoesNotContain(F, Run("forms"))
        Assert.Equal("Orders to invoices|A/R Invoice|Y|Y", Scalar(db, "SELECT ""U_SetName"" || '|' || ""U_TargetTargetDoc"" || '|' || ""U_BaseSalesOrder"" || '|' || ""U_DefaultCons"" FROM ""@VALRABEX_DGWPARAM"""))
        Assert.Equal(0, Count(db, "SELECT COUNT(*) FROM ""OINV"""))

        Run("menu VALRABEX_AvaTaxDGW")
        Run("press " & F & " btnNext")
        ' On pane 2, rdbExisPar with row 0 ticked loads the saved set, so pane 3 must show its
        ' target document and both check boxes ticked.
        Run("check " & F & " rdbExisPar")
        Run("cell " & F & " gridParam Sel 0 Y")
        Run("press " & F & " btnNext")
        Dim loaded = Run("show " & F)
        Assert.Contains("cmbTarDoc    combo_box      = A/R Invoice", loaded)
        Assert.Contains("chkSO        check_box      [x]", loaded)
        Assert.Contains("chkcodef     check_box      [x]", loaded)

        Run("press " & F & " btnBack")
        Run("cell " & F & " gridParam Sel 0 Y")
        ' Going back to pane 2 and deleting the ticked set removes its table row and refreshes
        ' gridParam to zero rows.
        Run("press " & F & " btnDelete")
        Assert.Equal(0, Count(db, "SELECT COUNT(*) FROM ""@VALRABEX_DGWPARAM"""))
        Assert.Contains("gridParam    grid           data table dtParaSet, 0 row(s)", Run("show " & F))
    End Sub

    <Fact>
    Public Sub ConsolidateByUnknownFieldIsNamed()
        SeedOrders(StartAddon("avatax_dgw_consfld"))
        ChooseInvoicesFromOrders()
        ' An unknown consolidation field is reported when Next leaves pane 3. The output is kept
        ' before the field is cleared, and it is asserted only after the cleanup, so the cleanup
        ' runs even if the assertion fails.
        Run("set " & F & " consby001 Bogus")
        Dim shown = Run("press " & F & " btnNext")
        ' The wizard keeps its choices in the registry: clear the field for the other tests.
        Run("press " & F & " btnBack")
        Run("set " & F & " consby001 """"")
        Run("press " & F & " btnNext")
        Assert.Contains("[status:error] Cannot find field: Bogus", shown)
    End Sub

    <Fact>
    Public Sub StartsWithNewParametersAndSaveAndRun()
        SeedOrders(StartAddon("avatax_dgw_options"))
        Run("menu VALRABEX_AvaTaxDGW")
        Run("press " & F & " btnNext")
        Dim parameters = Run("show " & F)
        Run("press " & F & " btnNext")
        Run("select " & F & " cmbTarDoc ""A/R Invoice""")
        Run("check " & F & " chkSO")
        FindAndSelectAll()
        ' The parameter pane defaults to New parameters, and pane 7 defaults to Save the parameter
        ' set and run.
        Assert.Contains("(o) ""New parameters""", parameters)
        Assert.Contains("(o) ""Save the parameter set and run""", Run("show " & F))
    End Sub

    <Fact>
    Public Sub FilterRangeWithAQuoteFindsItsDocuments()
        SeedOrders(StartAddon("avatax_dgw_filter"))
        ChooseInvoicesFromOrders()
        Run("set " & F & " txtField1 CardName")
        Run("set " & F & " txtFrom1 ""Customer One""")
        ' The range is compared as text: "Customer One" through "Customer One's" takes in orders 1
        ' and 2, while "Customer Two" sorts above "Customer One's". The apostrophe in the upper
        ' bound must not break the search, so two rows are expected.
        Run("set " & F & " txtTo1 ""Customer One's""")
        Run("press " & F & " btnNext")
        Dim shown = Run("show " & F)
        ' The wizard keeps its choices in the registry: clear the filter for the other tests.
        Run("press " & F & " btnBack")
        Run("set " & F & " txtField1 """"")
        Run("set " & F & " txtFrom1 """"")
        Run("set " & F & " txtTo1 """"")
        Run("press " & F & " btnNext")
        Assert.Contains("gridSel      grid           data table dtgridSel, 2 row(s)", shown)
    End Sub

    <Fact>
    Public Sub InvoiceTargetLeavesOutInvoicesTickedForAnotherTarget()
        Dim db = StartAddon("avatax_dgw_target")
        SeedOrders(db)
        Scalar(db, "INSERT INTO ""OINV"" (""DocEntry"", ""DocNum"", ""ObjType"", ""CardCode"", ""CardName"", ""DocDate"", ""DocDueDate"", ""TaxDate"", ""DocTotal"") VALUES " &
                   "(1, 1, '13', 'C1', 'Customer One', '2025-01-10', '2025-01-20', '2025-01-10', 20);" &
                   "INSERT INTO ""INV1"" (""DocEntry"", ""LineNum"", ""ObjType"", ""ItemCode"", ""Quantity"", ""Price"", ""LineTotal"", ""OpenQty"") VALUES (1, 0, '13', 'A1', 2, 10, 20, 2)")
        Run("menu VALRABEX_AvaTaxDGW")
        Run("press " & F & " btnNext")
        Run("press " & F & " btnNext")
        Run("select " & F & " cmbTarDoc Return")
        ' chkARI is ticked while the target is Return, so it belongs to that target. With the
        ' target switched to A/R Invoice, only the three seeded orders are found, and the seeded
        ' invoice must not appear as a base document.
        Run("check " & F & " chkARI")
        Run("select " & F & " cmbTarDoc ""A/R Invoice""")
        Run("check " & F & " chkSO")
        Run("press " & F & " btnNext")
        Dim shown = Run("show " & F)
        Assert.Contains("gridSel      grid           data table dtgridSel, 3 row(s)", shown)
        Assert.DoesNotContain("| A/R Invoice |", shown)
    End Sub
End Class
