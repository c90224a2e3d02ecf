' Defines the lines table of the AvaTax add-on log in the SAP Business One company and registers
' its user-defined fields. CreateTable runs first and creates the table as a document-lines table.
' Only when it reports success are the field definitions built, one metadata object per field, and
' each is passed to oCommon.AddUDF with a shared module label. Every field targets the same
' "@"-prefixed table name, so the table must exist before any field is added. All additions run in
' a fixed order inside a single Try block.
Imports log4net
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Class CreateUserTables

#Region "Create User Tables"

    Private Sub AvaTaxLog1Lines()
        Try
            ' A False result ends the method at once, so no field is defined on a table that was
            ' not created. The bare name is passed here, while the definitions below address the
            ' table with the "@" prefix that SAP Business One gives user tables. As a
            ' document-lines table it carries the system line columns, so none of those are
            ' declared below.
            If Not CreateTable("VALRABEX_ATX_LOG1", "AvaTax Addon Log Lines", BoUTBTableType.bott_DocumentLines) Then
                Exit Sub
            End If

            ' This variable is reassigned for every field, so it holds one definition at a time.
            Dim oUserFieldsMD As UserFieldsMD
            Dim sModule As String

            ' This label is passed unchanged to every AddUDF call below, for all 23 fields.
            sModule = "Avatax Log Lines 1"
            ' A fresh metadata object is taken for each field, so a Size or SubType set for an
            ' earlier field cannot carry over to the next one.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            ' Field names are given without the "U_" prefix that SAP Business One adds to
            ' user-defined columns, so this column is read as U_ItemCode.
            oUserFieldsMD.Name = "ItemCode"
            oUserFieldsMD.Description = "ItemCode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            ' No is text of up to 10 characters, not a number, so sorting on it is textual; for
            ' example "10" comes before "9".
            oUserFieldsMD.Name = "No"
            oUserFieldsMD.Description = "No"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 10
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "Qty"
            oUserFieldsMD.Description = "Qty"
            ' Float fields take a SubType instead of a Size. st_Quantity gives this column
            ' quantity precision, while Amount below uses st_Price.
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "Amount"
            oUserFieldsMD.Description = "Amount"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Price
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "Disc"
            oUserFieldsMD.Description = "Discounted"
            ' Only a single character fits here, so the value must be a one-letter flag rather
            ' than a word.
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "CusUsTy"
            oUserFieldsMD.Description = "CustomerUsageType"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "EntUsCod"
            oUserFieldsMD.Description = "EntityUseCode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "Ref1"
            oUserFieldsMD.Description = "Ref1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "ExempNo"
            oUserFieldsMD.Description = "ExemptionNo"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "Desc"
            oUserFieldsMD.Description = "Description"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' At 200 characters, Description is the widest column in the table; longer text cannot
            ' be stored in it.
            oUserFieldsMD.Size = 200
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "TaxCode"
            oUserFieldsMD.Description = "TaxCode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            ' The Res* fields from here through ResTax are all text of up to 50 characters,
            ' including ResRate and ResTax. Code reading them must convert the values to numbers
            ' before any arithmetic, unlike Qty and Amount, which are Float.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "ResTaxCode"
            oUserFieldsMD.Description = "Result TaxCode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "ResExemption"
            oUserFieldsMD.Description = "Result Exemption"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "ResDiscount"
            oUserFieldsMD.Description = "Result Discount"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "ResTaxable"
            oUserFieldsMD.Description = "Result Taxable"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "ResRate"
            oUserFieldsMD.Description = "Result Rate"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "ResTax"
            oUserFieldsMD.Description = "Result Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            ' AccMethod, Boundary, Taxability and TaxIncluded are each limited to eight
            ' characters.
            oUserFieldsMD.Name = "AccMethod"
            oUserFieldsMD.Description = "Accounting Method"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "Boundary"
            oUserFieldsMD.Description = "Boundary"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            ' CertID allows 32 characters and TaxCalc below allows 64, which differs from the 50
            ' used for most text fields here.
            oUserFieldsMD.Name = "CertID"
            oUserFieldsMD.Description = "Exempt Cert ID"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 32
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "Taxability"
            oUserFieldsMD.Description = "Taxability"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            oCommon.AddUDF(oUserFieldsMD, sModule)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "TaxCalc"
            oUserFieldsMD.Description = "Tax Calculated"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 64
            oCommon.AddUDF(oUserFieldsMD, sModule)

            ' This last field is reached only if no earlier statement in the Try block threw,
            ' because one exception skips every later AddUDF call. For example, an exception while
            ' adding Disc leaves CusUsTy through TaxIncluded undefined.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_LOG1"
            oUserFieldsMD.Name = "TaxIncluded"
            oUserFieldsMD.Description = "Tax Included"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            oCommon.AddUDF(oUserFieldsMD, sModule)

        Catch ex As Exception
            ' The exception goes to Logger.Ex and is not rethrown, so the caller carries on as if
            ' the method had finished, and a partly defined table is not signalled from here.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#End Region

End Class
