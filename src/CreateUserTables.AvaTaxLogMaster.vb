Imports SAPbobsCOM

Partial Public Class CreateUserTables
#Region "CreatingTablesFunctions"

    ''' <summary>
    ''' Creates the AvaTax log user table as master data, then adds its user fields in the order
    ''' listed. Each field is a separate AddUDF call, so a failure part-way through leaves the
    ''' earlier fields in place.
    ''' </summary>
    Private Sub AvaTaxLogMaster()
        ' Both CreateTable and every field step sit inside this Try, so an exception raised while
        ' the table itself is being created reaches the same Catch as a failing field. It is
        ' logged through Logger.Ex and not rethrown. Because this is a Sub, the caller gets no
        ' signal about which case happened.
        Try
            ' Fields are only added when CreateTable returns True; otherwise the method returns
            ' before any field is added. A field appended to this list therefore reaches a
            ' database only in a run where this call succeeds.
            If Not CreateTable("VALRABEX_ATX_LOG", "AvaTax Addon Log", SAPbobsCOM.BoUTBTableType.bott_MasterData) Then Return
            ' One variable serves every field. Each block assigns it a new object from
            ' GetBusinessObject before setting any property. Settings made for one field, such as
            ' DefaultValue on CustCode or SubType on Discount, therefore stay with that field and
            ' are not carried into the next block.
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            ' Every AddUDF call below gets this same label.
            Dim sMod As String = "Avatax Log Master"

            'Add DocType
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' User fields address the table by the name passed to CreateTable with an "@" prefix.
            ' Every TableName below must match "@VALRABEX_ATX_LOG" exactly, or the field is not
            ' attached to this log table.
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            ' Name is the key that other code uses to reach the column, while Description is only
            ' its label. The DI API stores user fields with a "U_" prefix, so this column is read
            ' and written as U_DocType.
            oUserFieldsMD.Name = "DocType"
            oUserFieldsMD.Description = "DocumentType"
            ' Alpha with an explicit Size is the pattern for every field in this method except
            ' Discount. Here DocType takes up to 50 characters of text.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' Each field gets one AddUDF call with the same sMod label, in the order written. A
            ' table of N fields therefore takes N separate calls, and a failure in one call
            ' affects only the fields that come after it.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'Add CustCode
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            ' CustCode is the only field in this method that sets a DefaultValue.
            oUserFieldsMD.Name = "CustCode"
            oUserFieldsMD.Description = "CustomerCode"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' The default is the literal text "CardCode", 8 characters, stored as is in rows that
            ' get no value for this field.
            oUserFieldsMD.DefaultValue = "CardCode"
            ' The next line replaces the object that carries DefaultValue, so ExempNo and the
            ' later fields get no default.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'Add ExempNo
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ExempNo"
            oUserFieldsMD.Description = "ExemptionNo"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' ExempNo, CusUsTy and EntUsCod have the same names and 50-character size as the
            ' matching fields in the log-lines table. A value that fits at one level therefore
            ' fits at the other.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'Add CusUsTy
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "CusUsTy"
            oUserFieldsMD.Description = "CustomerUsageType"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'EntUsCod
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "EntUsCod"
            oUserFieldsMD.Description = "EntityUseCode"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' EntUsCod and CusUsTy sit side by side as two separate 50-character text fields.
            ' Neither definition refers to the other.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'CompCode
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "CompCode"
            oUserFieldsMD.Description = "CompanyCode"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' CompCode is free text, up to 50 characters. This definition does not check it
            ' against any other table.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DocCode
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DocCode"
            oUserFieldsMD.Description = "DocCode"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' DocCode is plain 50-character text, and this definition sets no index or uniqueness
            ' on it. Several log rows can therefore hold the same DocCode.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DocDate
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DocDate"
            oUserFieldsMD.Description = "DocDate"
            ' DocDate is an alpha field, so dates are written and compared as text. Ordering
            ' follows the characters rather than the calendar unless the written format happens to
            ' sort the same way.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'Commit
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "Commit"
            oUserFieldsMD.Description = "Commit"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 1 holds a single character, so Commit takes a one-letter value.
            oUserFieldsMD.Size = 1
            ' Commit follows the same pattern as ResCode further down: a size-1 alpha field for a
            ' one-character value.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'Discount
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "Discount"
            oUserFieldsMD.Description = "Discount"
            ' Discount is the only numeric field here. It sets no Size because a float's width
            ' comes from its type, and the price subtype makes its decimal places follow the
            ' company's price precision.
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            ' Discount is a float, but ResDiscount further down is alpha 200. The discount sent
            ' and the discount returned are therefore stored differently, one as a number and one
            ' as text, and comparing them needs a conversion.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'SalPCod
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "SalPCod"
            oUserFieldsMD.Description = "SalespersonCode"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' SalPCod is 50-character text and is not linked to any salesperson table by this
            ' definition.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'OLine1
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "OLine1"
            oUserFieldsMD.Description = "Origin Line1"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Address lines get 200 characters, cities and regions 70, countries 50 and postal
            ' codes 15. The same sizes are repeated for the destination fields, and values longer
            ' than their field don't fit.
            oUserFieldsMD.Size = 200
            ' The origin block runs OLine1, OLine2, OCity, ORegion, OCountry and OZip. The
            ' destination block after it repeats the same sizes in the same order: 200, 200, 70,
            ' 70, 50, 15.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'OLine2
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "OLine2"
            oUserFieldsMD.Description = "Origin Lin21"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' OLine2 takes the same 200-character size as OLine1, so both address lines have the
            ' same limit.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'OCity
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "OCity"
            oUserFieldsMD.Description = "Origin City"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 70
            ' City and region use the same size, 70, on both the origin and destination sides.
            ' Changing one side and not the other would let the two addresses hold different
            ' lengths.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ORegion
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ORegion"
            oUserFieldsMD.Description = "Origin Region"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 70
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'OCountry
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "OCountry"
            oUserFieldsMD.Description = "Origin Country"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' Country is 50-character text, which is wide enough for a short code or a written-out
            ' name.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'OZip
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "OZip"
            oUserFieldsMD.Description = "Origin Postal Code"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size counts characters: a nine-digit code with a hyphen, such as "12345-6789", uses
            ' 10 of the 15.
            oUserFieldsMD.Size = 15
            ' A 16-character postal value would not fit here. DZip has the same 15-character
            ' limit.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DLine1
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DLine1"
            oUserFieldsMD.Description = "Dest Line1"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' The destination fields mirror the origin fields one for one, with D in place of O at
            ' the start of each name. Code that fills both addresses can map them pairwise.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DLine2
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DLine2"
            oUserFieldsMD.Description = "Dest Lin21"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DCity
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DCity"
            oUserFieldsMD.Description = "Dest City"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 70
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DRegion
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DRegion"
            oUserFieldsMD.Description = "Dest Region"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 70
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DCountry
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DCountry"
            oUserFieldsMD.Description = "Dest Country"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'DZip
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "DZip"
            oUserFieldsMD.Description = "Dest Postal Code"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 15
            ' DZip closes the address group. The fields from ORReason onward cover the override
            ' and result data.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ORReason
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ORReason"
            oUserFieldsMD.Description = "Tax Override Reason"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' The override fields are ORReason, ORTaxDate, ORTaxAmount and ORType. ResCode and
            ' ResMsg come between ORTaxDate and ORTaxAmount, so the order of fields in the table
            ' does not keep the override group together.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ORTaxDate
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ORTaxDate"
            oUserFieldsMD.Description = "Tax Override TaxDate"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' ORTaxDate, like DocDate, is alpha text, so any date stored here keeps whatever
            ' string format was written. Date comparisons have to parse it first.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResCode
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResCode"
            oUserFieldsMD.Description = "Result Code"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' One character only; a longer result code doesn't fit.
            oUserFieldsMD.Size = 1
            ' ResCode and Commit are the only size-1 fields in this method.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResMsg
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResMsg"
            oUserFieldsMD.Description = "Result Message"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' ResMsg allows 200 characters, the widest size used in this table. It is shared by
            ' the address lines and most of the override and result fields.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ORTaxAmount
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' The override and result amounts are alpha 200 rather than float like Discount, so
            ' they hold numbers as text and must be converted before any arithmetic or numeric
            ' comparison.
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ORTaxAmount"
            oUserFieldsMD.Description = "Override Tax Amount"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' As text, "100.00" sorts before "12.50" because the character '0' comes before '2'. A
            ' numeric sort would put them the other way round.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ORType
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ORType"
            oUserFieldsMD.Description = "Override Type"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' ORType is 200-character text, the same width as the override amount next to it.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResTaxDate
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResTaxDate"
            oUserFieldsMD.Description = "Result Tax Date"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' ResTaxDate is text, just as DocDate and ORTaxDate are. All three date fields in this
            ' table are alpha.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResAmount
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResAmount"
            oUserFieldsMD.Description = "Result Amount"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' ResAmount, ResDiscount, ResExempt, ResTaxable and ResTax are all alpha 200. Every
            ' result figure in this table arrives as a string of up to 200 characters.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResDiscount
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResDiscount"
            oUserFieldsMD.Description = "Result Discount"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' ResDiscount has the same name as a field in the log-lines table, but there it is
            ' alpha 50 and here alpha 200. A value longer than 50 characters fits this table but
            ' not the line table.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResExempt
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResExempt"
            oUserFieldsMD.Description = "Result Exempt"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResTaxable
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResTaxable"
            oUserFieldsMD.Description = "Result Taxable"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' The log-lines table also has ResTaxable and ResTax, at size 50 rather than the 200
            ' used here.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'ResTax
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "ResTax"
            oUserFieldsMD.Description = "Result Tax"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' ResTax is the last of the result group. SAPDoc and SAPDocStr that follow are each
            ' 50-character text.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'SAPDoc
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "SAPDoc"
            oUserFieldsMD.Description = "SAP Doc"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'SAPDocStr
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "SAPDocStr"
            oUserFieldsMD.Description = "SAP Doc Str"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' SAPDocStr sits next to SAPDoc with the same type and size. Nothing in this
            ' definition ties the two values together.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'CalcMethod
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "CalcMethod"
            oUserFieldsMD.Description = "Calculation Method"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' CalcMethod takes up to 200 characters, far more than the size-8 AccMethod field in
            ' the log-lines table.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'MachineName
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "MachineName"
            oUserFieldsMD.Description = "Machine Name"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            ' MachineName is 200-character text.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'VATID
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "VATID"
            oUserFieldsMD.Description = "VAT ID"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 25
            ' VATID is capped at 25 characters, the same as the default-company field after it.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'VALRABEX_DFLTCMPNY
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            ' At 18 characters this is the longest field name in this method, and it repeats the
            ' table's VALRABEX prefix. Code that addresses the field must use the whole name with
            ' the "U_" prefix.
            oUserFieldsMD.Name = "VALRABEX_DFLTCMPNY"
            oUserFieldsMD.Description = "Default Company"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 25
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'TransactionID
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "TransactionID"
            oUserFieldsMD.Description = "Transaction ID"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Holds up to 32 characters; an ID longer than that doesn't fit.
            oUserFieldsMD.Size = 32
            ' TransactionID and Version both use 32 characters, the same size as CertID in the
            ' log-lines table.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'AdjReason
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "AdjReason"
            oUserFieldsMD.Description = "Adjustment Reason"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Three characters at most.
            oUserFieldsMD.Size = 3
            ' AdjReason is the narrowest field here apart from the size-1 fields: a value of four
            ' or more characters does not fit.
            oCommon.AddUDF(oUserFieldsMD, sMod)

            'Version
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG"
            oUserFieldsMD.Name = "Version"
            oUserFieldsMD.Description = "Version"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Version shares TransactionID's 32-character limit.
            oUserFieldsMD.Size = 32
            ' This is the last step in the Try. Once it returns, the method ends without checking
            ' the fields it created, so nothing here confirms that every field was added. A field
            ' appended after this block becomes the last one added.
            oCommon.AddUDF(oUserFieldsMD, sMod)


        Catch ex As Exception
            ' An exception from any step ends the run here and is not rethrown. Fields already
            ' added stay in the table, and the ones after the failing step are not added.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#End Region

End Class
