Imports System.Exception
Imports SAPbobsCOM

Partial Public Class CreateUserTables

    '===========================================================================================
    '17.	Avatax Log Lines 2
    '===========================================================================================
    Private Sub AvaTaxLog2Lines()
        ' TABLE_NAME is stored without the @ sign. The user fields below address the same table as
        ' "@" & TABLE_NAME.
        Const TABLE_NAME As String = "VALRABEX_ATX_LOG2"
        ' The description goes only to CreateTable; each field's label comes from its own
        ' Description, with FIELD_KEY passed alongside it to AddUDF.
        Const TABLE_DESCRIPTION As String = "AvaTax Addon Log Lines 2"

        ' One Try covers both CreateTable and every field block, so an exception from CreateTable
        ' reaches the same Catch and no field is attempted.
        Try
            ' Fields are added only when CreateTable returns True. The lines table type lets this
            ' table be a child of a master data object, and the AvaTaxLog object lists it as a
            ' child table.
            If CreateTable(TABLE_NAME, TABLE_DESCRIPTION, BoUTBTableType.bott_MasterDataLines) Then
                ' The variable is declared without a value, and each block assigns a new object to
                ' it before setting any property, so no block starts from the previous field's
                ' settings.
                Dim oUserFieldsMD As UserFieldsMD
                ' FIELD_KEY is passed with every field to AddUDF, so all fields of this table
                ' share one label.
                Dim FIELD_KEY As String = "Avatax Log Lines 2"

                '-------------------------------------------------------------------------------------------
                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                ' A fresh metadata object is fetched for each field instead of reusing the
                ' previous one. Each block hands its object to AddUDF.
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' The database column gets the U_ prefix, so this field is read as U_No.
                oUserFieldsMD.Name = "No"
                ' Description is the label; Name is what becomes the column, so renaming a label
                ' is harmless but changing Name gives a different column.
                oUserFieldsMD.Description = "Line Number"
                ' The line number is kept as text of up to 50 characters, not as an integer.
                ' Ordering by it therefore sorts as text, so "10" comes before "2".
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                ' This is the only field sized below 200, so a line number longer than 50
                ' characters does not fit this column even though the other fields would hold it.
                oUserFieldsMD.Size = 50
                ' AddUDF runs once per field, in the order written here, and this order is also
                ' the order in which the fields are attempted.
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                ' Every block repeats the same five settings (TableName, Name, Description, Type,
                ' Size) before AddUDF; a new field needs all five set, because each block starts
                ' from a freshly fetched object.
                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' The jurisdiction's type, code and name go into three separate columns,
                ' U_JurisType, U_JurisCode and U_JurisName, rather than one combined value.
                oUserFieldsMD.Name = "JurisType"
                oUserFieldsMD.Description = "Jurisdiction Type"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' Each Name must differ from the others in this method, since each becomes its own
                ' U_ column on "@" & TABLE_NAME.
                oUserFieldsMD.Name = "JurisCode"
                oUserFieldsMD.Description = "Jurisdiction Code"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                oUserFieldsMD.Name = "JurisName"
                oUserFieldsMD.Description = "Jurisdiction Name"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' The amount columns U_Taxable, U_NonTaxable and U_Exemption sit side by side on
                ' each line, so one row holds the taxable, non-taxable and exemption amounts
                ' together.
                oUserFieldsMD.Name = "Taxable"
                oUserFieldsMD.Description = "Taxable Amount"
                ' Amounts, rates and tax are all stored as alphanumeric text of up to 200
                ' characters. Any sum or numeric comparison over them needs an explicit conversion
                ' first.
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                oUserFieldsMD.Name = "NonTaxable"
                oUserFieldsMD.Description = "Non-Taxable Amount"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                oUserFieldsMD.Name = "Exemption"
                ' The label stays as written; queries use the Name, so the column is U_Exemption
                ' regardless of this text.
                oUserFieldsMD.Description = "Exception Amount"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' As a worked trace of the ordering, if adding Rate threw, the seven fields from
                ' No through Exemption would already exist, and Rate and the eleven fields after
                ' it would be missing until another run.
                oUserFieldsMD.Name = "Rate"
                oUserFieldsMD.Description = "Rate"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' Here the label is the same as Name, written without a space, unlike the spaced
                ' labels of the other fields.
                oUserFieldsMD.Name = "RateType"
                oUserFieldsMD.Description = "RateType"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' U_Tax holds the tax as text next to U_Rate and U_Base, so relating the three
                ' needs each converted from text first.
                oUserFieldsMD.Name = "Tax"
                oUserFieldsMD.Description = "Tax"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                oUserFieldsMD.Name = "Base"
                oUserFieldsMD.Description = "Base"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' U_Country and U_Region are separate 200-character text columns, so each line
                ' records them apart from the jurisdiction fields above.
                oUserFieldsMD.Name = "Country"
                oUserFieldsMD.Description = "Country"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                oUserFieldsMD.Name = "Region"
                oUserFieldsMD.Description = "Region"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' The column is U_StateAssgnd exactly as spelled here, and any query or code that
                ' reads it must use that name as it stands.
                oUserFieldsMD.Name = "StateAssgnd"
                oUserFieldsMD.Description = "State Assigned"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' U_AuthType follows the same 200-character alphanumeric pattern as the
                ' jurisdiction columns.
                oUserFieldsMD.Name = "AuthType"
                oUserFieldsMD.Description = "Authority Type"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' U_TaxCalcd is kept apart from U_Tax as its own text column, and the code here
                ' does not tie the two values together.
                oUserFieldsMD.Name = "TaxCalcd"
                oUserFieldsMD.Description = "Tax Calculated"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                ' The last three blocks add U_TaxGroup, U_TaxName and U_TaxType, which bring the
                ' table to 19 user fields in all, from U_No through U_TaxType.
                oUserFieldsMD.Name = "TaxGroup"
                oUserFieldsMD.Description = "Tax Group"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                oUserFieldsMD.Name = "TaxName"
                oUserFieldsMD.Description = "Tax Name"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@" & TABLE_NAME
                oUserFieldsMD.Name = "TaxType"
                oUserFieldsMD.Description = "Tax Type"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 200
                ' This is the last field attempted; a field added after this block runs after all
                ' 19 above, so a failure there leaves those 19 in place.
                oCommon.AddUDF(oUserFieldsMD, FIELD_KEY)
            End If
        Catch ex As System.Exception
            ' Any exception, including one from a single field, ends the method. Fields after the
            ' failing one are not created in this run.
            Logger.Ex(ex, "", True)
        End Try
    End Sub
End Class
