''' <summary>
''' The document generation wizard through the ERP's service layer (@VALRABEX_ATX_SLSETT enabled, pointed at the
''' service-layer stand-in): log in, post the target documents.
''' </summary>
Public Class ServiceLayerTests
    ''' <summary>
    ''' Form id of the wizard; every press, select and check command below names it so the command
    ''' acts on that form.
    ''' </summary>
    Private Const F = "VALRABEX_ATX_DGW"
    Private Const Uri = "http://localhost:50123/b1s/v1/"

    ''' <summary>The service layer settings as the add-on reads them on start.</summary>
    Private Shared Sub UseServiceLayer(password As String)
        ' The UPDATE has no WHERE, so it sets every row of the service layer settings table. The
        ' add-on reads these values on start, so the Load call that follows is needed: without it
        ' the add-on would keep the URI and password it read earlier.
        Run("sql UPDATE ""@VALRABEX_ATX_SLSETT"" SET ""U_Enabled"" = 'Y', ""U_URI"" = '" & Uri & "', ""U_UserName"" = 'manager', ""U_Password"" = '" & password & "'")
        Valrabex.AvataxLogic.AvataxSettings.Load()
    End Sub

    ''' <summary>A/R invoices from all open sales orders, one per order; returns the wizard as shown.</summary>
    Private Shared Function GenerateInvoices() As String
        ' Each press of btnNext moves one page, so the order matters. Two pages are passed, then
        ' A/R Invoice is set as the target with sales orders as the source. After that all listed
        ' orders are checked, execute is chosen, and the last Next runs the generation.
        Run("menu VALRABEX_AvaTaxDGW")
        Run("press " & F & " btnNext")
        Run("press " & F & " btnNext")
        Run("select " & F & " cmbTarDoc ""A/R Invoice""")
        Run("check " & F & " chkSO")
        Run("press " & F & " btnNext")
        Run("press " & F & " btnChkAll")
        Run("press " & F & " btnNext")
        Run("check " & F & " rdbExecute")
        Run("press " & F & " btnNext")
        ' Blocks until generation ends, so the row statuses shown are final and not in progress.
        Run("wait")
        Return Run("show " & F)
    End Function

    <Fact>
    Public Sub GeneratesInvoicesThroughTheServiceLayer()
        Dim db = StartAddon("avatax_sl_job")
        Scalar(db, "INSERT INTO ""OITM"" (""ItemCode"", ""ItemName"") VALUES ('A1', 'Widget');" &
                   "INSERT INTO ""OCRD"" (""CardCode"", ""CardName"", ""CardType"") VALUES ('C1', 'Customer One', 'C'), ('C2', 'Customer Two', 'C');" &
                   "INSERT INTO ""ORDR"" (""DocEntry"", ""DocNum"", ""ObjType"", ""CardCode"", ""CardName"", ""DocDate"", ""DocDueDate"", ""TaxDate"", ""DocTotal"") VALUES " &
                   "(1, 1, '17', 'C1', 'Customer One', '2025-01-10', '2025-01-20', '2025-01-10', 20), (2, 2, '17', 'C2', 'Customer Two', '2025-01-11', '2025-01-21', '2025-01-11', 50);" &
                   "INSERT INTO ""RDR1"" (""DocEntry"", ""LineNum"", ""ObjType"", ""ItemCode"", ""Quantity"", ""Price"", ""LineTotal"", ""OpenQty"") VALUES " &
                   "(1, 0, '17', 'A1', 2, 10, 20, 2), (2, 0, '17', 'A1', 5, 10, 50, 5)")
        ' Starts the listener at Uri and checks that it reports listening before any login is
        ' tried.
        Assert.Contains("listening at " & Uri, Run("servicelayer " & Uri))
        Try
            ' With the wrong password each order's row ends Failed with the -304 login message.
            ' Its target entry and number stay 0, and no OINV row is written.
            UseServiceLayer("wrong")
            Dim failed = GenerateInvoices()
            Assert.Contains("0 | Y | 1 | 1 | Sales Order | C1 | Customer One |  | 20250110 | 20250120 | 20 | 0 | 0 | Failed | -304 Login failed: wrong user name or password", failed)
            Assert.Contains("1 | Y | 2 | 2 | Sales Order | C2 | Customer Two |  | 20250111 | 20250121 | 50 | 0 | 0 | Failed | -304 Login failed: wrong user name or password", failed)
            ' Closes the wizard so the second run opens it again from the menu.
            Assert.Contains("closed " & F, Run("close " & F))
            Assert.Equal(0L, Scalar(db, "SELECT COUNT(*) FROM ""OINV"""))

            UseServiceLayer("manager")
            Dim shown = GenerateInvoices()
            Assert.Contains("0 | Y | 1 | 1 | Sales Order | C1 | Customer One |  | 20250110 | 20250120 | 20 | 1 | 1 | Success | Created, did not attempt to Post", shown)
            Assert.Contains("1 | Y | 2 | 2 | Sales Order | C2 | Customer Two |  | 20250111 | 20250121 | 50 | 2 | 2 | Success | Created, did not attempt to Post", shown)
            Assert.Equal("1:C1:17/1/0:20.000000 2:C2:17/2/0:50.000000", Scalar(db, "SELECT string_agg(T0.""DocEntry"" || ':' || T0.""CardCode"" || ':' || T1.""BaseType"" || '/' || T1.""BaseEntry"" || '/' || T1.""BaseLine"" || ':' || T0.""DocTotal"", ' ' ORDER BY T0.""DocEntry"") FROM ""OINV"" T0 JOIN ""INV1"" T1 ON T1.""DocEntry"" = T0.""DocEntry"""))
            ' Both orders must be closed once they have been copied.
            Assert.Equal(0L, Scalar(db, "SELECT COUNT(*) FROM ""ORDR"" WHERE ""DocStatus"" <> 'C'"))
        Finally
            ' In Finally, so a failed assertion does not leave the listener running for later
            ' tests.
            Run("servicelayer stop")
        End Try
    End Sub
End Class
