''' <summary>
''' The settings screen (menu VALRABEX_AvaTaxMnSett): tax mode, freight codes, price list, states and the tax item
''' saved in the settings records, the mode switch and the refused save.
''' </summary>
Public Class SettingsTests
    ''' <summary>
    ''' Form id of the settings screen, used in every command.
    ''' </summary>
    Private Const F = "VALRABEX_ATX_SETT"

    ''' <summary>
    ''' Reads the record with Code '1' and joins the requested columns with '|', so one string can
    ''' be compared against several fields. In PostgreSQL, concat_ws skips nulls, so a null column
    ''' drops out of the string and leaves no empty slot.
    ''' </summary>
    Private Shared Function Setting(db As String, fields As String) As String
        Return Convert.ToString(Scalar(db, "select concat_ws('|', " & fields & ") from ""@VALRABEX_ATX_SETT"" where ""Code"" = '1'"))
    End Function

    ''' <summary>
    ''' Passes only if the form text contains each given line.
    ''' </summary>
    Private Shared Sub Shows(form As String, ParamArray lines() As String)
        For Each l In lines
            Assert.Contains(l, form)
        Next
    End Sub

    <Fact>
    Public Sub SavesFreightModeStatesAndLineItem()
        Dim db = StartAddon("avatax_sett_job")
        ' Combo values are picked by code, so expense codes 1 to 3, price lists 1 and 2 and the
        ' three states seeded here are what the selections below refer to.
        Scalar(db, "insert into ""OEXD"" values (1, 'Freight'), (2, 'Insurance'), (3, 'Handling');
                    insert into ""OPLN"" values (1, 'Base price'), (2, 'Retail');
                    insert into ""OCST"" values ('CA', 'US', 'California'), ('NY', 'US', 'New York'), ('WA', 'US', 'Washington');
                    insert into ""OITM"" (""ItemCode"", ""ItemName"") values ('TAX', 'Sales tax item')")

        Run("menu VALRABEX_AvaTaxMnSett")
        Run("press " & F & " foCal")
        Run("select " & F & " cmbMode Freight")
        ' Each combo stores its chosen code in its own U_ column. The assertion after the save
        ' lists them in the order set here: freight 1, then 1, 2, 3, 2, 1.
        Run("select " & F & " cmbAddEx 1")
        Run("check " & F & " chkDiscTax")
        Run("select " & F & " cmbCtrTax 1")
        Run("select " & F & " cmbStaTax 2")
        Run("select " & F & " cmbCouTax 3")
        Run("select " & F & " cmbCtyTax 2")
        Run("select " & F & " cmbSpcTax 1")
        ' With the price list option checked, U_ipmode is saved as 1, and the list chosen next is
        ' saved as U_iplist 2.
        Run("check " & F & " opPList")
        Run("select " & F & " cmbplist 2")
        Run("press " & F & " foStates")
        ' Marks matrix rows 1 and 3. The states saved with U_Calc 'Y' come out as CA and WA, while
        ' NY is left unmarked.
        Run("cell " & F & " mtxstates calc 1 Y")
        Run("cell " & F & " mtxstates calc 3 Y")
        ' Item 1 is the save button; a successful save reports the record code 1.
        Assert.Contains("saved VALRABEX_ATX_SETT 1", Run("press " & F & " 1"))
        Assert.Equal("Freight|1|Y|1|2|3|2|1|1|2", Setting(db, """U_taxMode"", ""U_freight"", ""U_taxdis"", ""U_taxctr"", ""U_taxsta"", ""U_taxcou"", ""U_taxcty"", ""U_taxspc"", ""U_ipmode"", ""U_iplist"""))
        Assert.Equal("CA,WA", Scalar(db, "select string_agg(""U_StatC"", ',' order by ""U_StatC"") from ""@VALRABEX_ATX_SET3"" where ""Code"" = '1' and ""U_Calc"" = 'Y'"))
        ' Expects as many rows in SET1 as there are seeded expense codes.
        Assert.Equal(3L, Scalar(db, "select count(*) from ""@VALRABEX_ATX_SET1"" where ""Code"" = '1'"))

        ' Closing and reopening proves the values are loaded from the records and not left over in
        ' the open form.
        Run("close " & F)
        Run("menu VALRABEX_AvaTaxMnSett")
        Run("press " & F & " foCal")
        Shows(Run("show " & F), "cmbMode      combo_box      = Freight ", "cmbAddEx     combo_box      = 1 ", "[x] ""Discriminate tax",
              "cmbCouTax    combo_box      = 3 ", "cmbCtyTax    combo_box      = 2 ", "(o) ""Price list""", "cmbplist     combo_box      = 2 ""Retail""")
        Run("press " & F & " foStates")
        Shows(Run("show " & F), "| US | WA | Washington | Y", "| US | NY | New York | N", "| US | CA | California | Y")

        Run("press " & F & " foCal")
        ' In LineItem mode, choosing TAX from the list fills in its description. The save stores
        ' both, and U_iplist still reads 2 from the first save, so changing the mode did not clear
        ' it.
        Run("select " & F & " cmbMode LineItem")
        Run("cfl " & F & " txtItem TAX")
        Run("press " & F & " 1")
        Assert.Equal("LineItem|TAX|Sales tax item|2", Setting(db, """U_taxMode"", ""U_lineitem"", ""U_lineitde"", ""U_iplist"""))
        Run("close " & F)
        Run("menu VALRABEX_AvaTaxMnSett")
        Run("press " & F & " foCal")
        Shows(Run("show " & F), "cmbMode      combo_box      = LineItem ", "txtItem      edit           = TAX ", "txtDesc      edit           = Sales tax item ")
    End Sub

    <Fact>
    Public Sub ModeSwitchShowsTheModesFieldsAndJurisdictions()
        Dim db = StartAddon("avatax_sett_mode")
        ' Tax code WA1 gets three jurisdiction lines of types 1 to 3, which the ExternalTax combos
        ' offer.
        Scalar(db, "insert into ""OSTT"" values (1, 'State'), (2, 'County'), (3, 'City');
                    insert into ""OSTC"" values ('WA1', 'Washington', 10), ('EX', 'Exempt', 0);
                    insert into ""STC1"" values ('WA1', 1, 'WA', 1), ('WA1', 2, 'KING', 2), ('WA1', 3, 'SEA', 3)")

        Run("menu VALRABEX_AvaTaxMnSett")
        Run("press " & F & " foCal")
        Run("select " & F & " cmbMode ExternalTax")
        ' Selecting WA1 fills cmbExtCty with that code's lines, each shown as "code -- type name".
        ' The freight expense combo is not shown in this mode.
        Run("select " & F & " cmbSalTax WA1")
        Dim shown = Run("show " & F)
        Shows(shown, "cmbExtCty    combo_box      =   [WA -- State ""WA-State"", KING -- County ""KING-County"", SEA -- City ""SEA-City""]")
        Assert.DoesNotContain("cmbAddEx", shown)
        Run("select " & F & " cmbExtCty ""KING -- County""")
        Run("select " & F & " cmbExtCit ""SEA -- City""")
        Run("press " & F & " 1")
        ' Each jurisdiction is saved as its label plus its type number: KING is saved with 2 and
        ' SEA with 3.
        Assert.Equal("ExternalTax|WA1|KING -- County|2|SEA -- City|3", Setting(db, """U_taxMode"", ""U_extax"", ""U_extaxcou"", ""U_extaxcout"", ""U_extaxcty"", ""U_extaxctyt"""))

        ' Switching back to Freight shows the expense combo again and hides the ExternalTax and
        ' LineItem fields.
        Run("select " & F & " cmbMode Freight")
        shown = Run("show " & F)
        Assert.Contains("cmbAddEx", shown)
        Assert.DoesNotContain("cmbSalTax", shown)
        Assert.DoesNotContain("txtItem", shown)
    End Sub

    <Fact>
    Public Sub RefusesFreightByBranchOutsideFreightMode()
        Dim db = StartAddon("avatax_sett_refused")
        ' Turns on multiple branches and adds branch 1, so the branch matrix has a row to fill in.
        Scalar(db, "update ""OADM"" set ""MltpBrnchs"" = 'Y'; insert into ""OBPL"" (""BPLId"", ""BPLName"") values (1, 'Main')")

        Run("menu VALRABEX_AvaTaxMnSett")
        Run("press " & F & " fobranch")
        Run("check " & F & " chkFrBr")
        Run("cell " & F & " mtxbranch expns 1 Freight")
        ' The save is refused because the mode is not yet Freight. NotEqual is used because the
        ' field may be null or 'N' rather than a given value.
        Assert.Contains("[status:error] When additional expense by branch is enabled you must select Additional Expense mode", Run("press " & F & " 1"))
        Assert.NotEqual("Y", Setting(db, """U_frbybr"""))

        Run("press " & F & " foCal")
        ' The same branch entry saves once the mode is Freight, and the branch row in SET4 keeps
        ' Freight.
        Run("select " & F & " cmbMode Freight")
        Assert.Contains("saved VALRABEX_ATX_SETT 1", Run("press " & F & " 1"))
        Assert.Equal("Y|Freight", Setting(db, """U_frbybr"", ""U_taxMode"""))
        Assert.Equal("Freight", Scalar(db, "select ""U_ExpnsName"" from ""@VALRABEX_ATX_SET4"" where ""Code"" = '1' and ""U_BPLId"" = 1"))
    End Sub
End Class
