' Registers the custom fields that the tax logic in Valrabex.AvataxLogic reads and writes. The
' fields go on item, partner, address, warehouse, freight and credit note tables. CreateUDFs is
' the only entry point: it creates the shared CommonCreate helper, then calls one private method
' per table in a fixed sequence. Each table method builds a fresh UserFieldsMD for every field and
' hands it, together with the table name, to oCommon.AddUDF. Each method has its own Try, so an
' exception inside one table method is handled there, and CreateUDFs goes on to the next table. On
' credit note headers, lines and freight rows, an extra group of fields is defined only when
' AvataxSettings.VATEuropeEnabled is true.
Imports Valrabex.AvataxLogic

''' <summary>
''' Adds the custom fields the tax add-on reads and writes to standard business tables. The tables
''' are OITM items, OITB item groups, OCRD business partners, CRD1 partner addresses, ORIN credit
''' notes, RIN1 credit note lines, RIN3 credit note freight rows, OEXD freight setup and OWHS
''' warehouses. Field names are given without the "U_" prefix; the business system adds it, so
''' VALRABEX_TAXCODE is read back as U_VALRABEX_TAXCODE.
''' </summary>
Public Class CreateUDF

    ''' <summary>
    ''' Helper that receives every configured field definition. It holds a value only while
    ''' CreateUDFs runs, because CreateUDFs creates it first and sets it back to Nothing at the end.
    ''' The private table methods call oCommon.AddUDF without checking it, so calling them from
    ''' anywhere other than CreateUDFs would meet a Nothing reference.
    ''' </summary>
    Private oCommon As CommonCreate

    ''' <summary>
    ''' Runs the whole field setup once: it sets the helper, shows a status message, walks the
    ''' tables, then clears the message and releases the helper. None of the table methods returns a
    ''' value. Success or failure of an individual field is therefore not reported back here; any
    ''' exception is handled inside the method for that table.
    ''' </summary>
    Public Sub CreateUDFs()

        ' This must come before the table calls, since every one of them passes its field
        ' definitions through oCommon.AddUDF.
        oCommon = New CommonCreate
        ' Tells the user that the field check is running, because the table calls below may take a
        ' while.
        AvataxCommonBiz.SetStatusBarMessage("AvaTax. Checking user defined fields", "warning", "CreateUDFs", False, True)

        ' Of the table calls, the only dependency that shows in the code is that CRD1 links a
        ' field to the user table VALRABEX_ATX_EUC. The ORIN, RIN1 and RIN3 calls also read
        ' AvataxSettings.VATEuropeEnabled, so that setting must already be loaded when this
        ' sequence starts.
        OITM()
        OITB()
        OCRD()
        CRD1()
        ORIN()
        RIN1()
        RIN3()
        OEXD()
        OWHS()

        ' Replaces the progress text with a single space once all nine table methods have
        ' returned.
        AvataxCommonBiz.SetStatusBarMessage(" ", "none", "CreateUDFs", False, False)

        ' Releases the helper so that it is not held between runs. A later call to CreateUDFs
        ' creates a new one.
        oCommon = Nothing

    End Sub

    ''' <summary>
    ''' Warehouse latitude and longitude. Name, type and size match the VALRABEX_LAT / VALRABEX_LON
    ''' fields on CRD1 and ORIN.
    ''' </summary>
    Private Sub OWHS()

        ' One Try covers both fields. If VALRABEX_LAT throws, VALRABEX_LON is not attempted.
        Try

            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "OWHS"

            ' Each field gets a new metadata object from the company connection, so no property
            ' set for an earlier field is carried into the next one.
            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFields.TableName = "OWHS"
            oUserFields.Name = "VALRABEX_LAT"
            oUserFields.Description = "AvaTax Address Latitude"
            ' Coordinates are stored as text, not as numbers. A 12-character column holds a value
            ' such as -122.419416, which is 11 characters.
            oUserFields.Size = 12
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The table name is passed to AddUDF separately, and it matches the TableName set on
            ' the object. If a field moves to another table, both must change.
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "OWHS"
            oUserFields.Name = "VALRABEX_LON"
            oUserFields.Description = "AvaTax Address Longitude"
            oUserFields.Size = 12
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

        Catch ex As Exception

            ' The exception goes to Logger.Ex, and nothing in this method rethrows it. CreateUDFs
            ' therefore continues with the next table.
            Logger.Ex(ex, "", True)

        End Try

    End Sub

    ''' <summary>
    ''' Partner master fields: a VAT identifier, a customer id for certificate handling, and a
    ''' company code. They are added in sequence under one Try, so a failure stops the fields after
    ''' it.
    ''' </summary>
    Private Sub OCRD()
        Try

            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "OCRD"

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "OCRD"
            ' 25 characters for the partner's VAT identifier. This is a free-text field with no
            ' valid-value list.
            oUserFields.Name = "VALRABEX_VATID"
            oUserFields.Description = "AvaTax VAT ID"
            oUserFields.Size = 25
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "OCRD"
            ' Holds the partner's identifier in the certificate service named in the description.
            ' It allows 50 characters.
            oUserFields.Name = "VALRABEX_CERT_ID"
            oUserFields.Description = "CertCapture Customer Id"
            oUserFields.Size = 50
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "OCRD"
            ' Same name and size (50) as VALRABEX_ATCOMCOD on ORIN. Code that copies the value
            ' from partner to credit note can move it without truncation.
            oUserFields.Name = "VALRABEX_ATCOMCOD"
            oUserFields.Description = "AvaTax Company Code"
            oUserFields.Size = 50
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

        Catch ex As Exception
            ' A failure on any of the three partner fields is handled here, and the fields after
            ' it in this method are skipped.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Item-level tax code. The same name VALRABEX_TAXCODE, as db_Alpha with size 25, is also added
    ''' on OITB, RIN1, RIN3 and OEXD. Keeping the sizes equal lets a code flow from item to line
    ''' without loss.
    ''' </summary>
    Private Sub OITM()
        Try

            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "OITM"

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "OITM"
            ' The name carries no U_ prefix here. Code that reads the value must use
            ' U_VALRABEX_TAXCODE.
            oUserFields.Name = "VALRABEX_TAXCODE"
            oUserFields.Description = "AvaTax TaxCode"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)

        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Item group tax code, with the same name and size as on OITM.
    ''' </summary>
    Private Sub OITB()
        Try
            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "OITB"

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Unlike the other table methods, this one assigns the TableName constant, so the
            ' object and the AddUDF argument cannot drift apart.
            oUserFields.TableName = TableName
            oUserFields.Name = "VALRABEX_TAXCODE"
            oUserFields.Description = "AvaTax TaxCode"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)

        Catch ex As Exception
            ' Failure is logged, and the remaining tables in CreateUDFs are still processed.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Partner address fields. These are added one by one in this order. A failure stops every
    ''' field after it in this method, for example a failure on VALRABEX_ENTITYCODE also skips all
    ''' the later address fields.
    ''' </summary>
    Private Sub CRD1()
        ' All fourteen address fields share this single Try.
        Try
            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "CRD1"

            ' A fresh metadata object is fetched before every field in this method.
            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFields.TableName = "CRD1"
            oUserFields.Name = "VALRABEX_ENTITYCODE"
            oUserFields.Description = "Avatax Entity/Use Code"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 20 characters, the same size as VALRABEX_ADDEXCODE below.
            oUserFields.Size = 20
            ' Links the field to the user table VALRABEX_ATX_EUC, so that table has to exist in
            ' the company database when this runs.
            oUserFields.LinkedTable = "VALRABEX_ATX_EUC"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFields.TableName = "CRD1"
            ' Default override code per address, with the same 25-character size as the tax code
            ' fields on items and lines.
            oUserFields.Name = "VALRABEX_CODOVERRIDE"
            oUserFields.Description = "Default Override Taxcode"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFields.TableName = "CRD1"
            ' A date field sets no Size. Only the alpha fields in this file set a length.
            oUserFields.Name = "VALRABEX_VALDATE"
            oUserFields.Description = "AvaTax Validation"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFields.TableName = "CRD1"
            ' Exemption number per address, limited to 20 characters. The header-level
            ' VALRABEX_TAXEXNUM on ORIN allows 50.
            oUserFields.Name = "VALRABEX_ADDEXCODE"
            oUserFields.Description = "AvaTax Exempt Number"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 20
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            oUserFields.TableName = "CRD1"
            oUserFields.Name = "VALRABEX_EXEMPT"
            oUserFields.Description = "AvaTax Address Exempt"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 3 is just enough for the longer of the two allowed values. "Yes" has 3
            ' characters and "No" has 2.
            oUserFields.Size = 3
            ' The ValidValues collection is filled line by line. Value and Description set the
            ' current entry, and Add() opens the next one. Two values therefore need one Add(),
            ' and the last entry is never followed by Add().
            oUserFields.ValidValues.Value = "No"
            oUserFields.ValidValues.Description = "No"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Yes"
            oUserFields.ValidValues.Description = "Yes"
            ' No DefaultValue is set here. The ORIN yes/no fields, by contrast, default to N.
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            ' Same 12-character text layout as the warehouse and credit note coordinates.
            ' Addresses, warehouses and documents therefore store coordinates in one format.
            oUserFields.Name = "VALRABEX_LAT"
            oUserFields.Description = "AvaTax Address Latitude"
            oUserFields.Size = 12
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            oUserFields.Name = "VALRABEX_LON"
            oUserFields.Description = "AvaTax Address Longitude"
            oUserFields.Size = 12
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            ' Size 1 matches the single-letter codes N and Y. Unlike VALRABEX_DROPSHIP on ORIN, no
            ' default value is set here.
            oUserFields.Name = "VALRABEX_DROPSHIP"
            oUserFields.Description = "DropShip Address"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 1
            oUserFields.ValidValues.Value = "N"
            oUserFields.ValidValues.Description = "No"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Y"
            oUserFields.ValidValues.Description = "Yes"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            ' The next five fields use lowercase names without the VALRABEX_ prefix, and they are
            ' read back with U_ in front, for example U_pooline. Each one is 50 characters of free
            ' text.
            oUserFields.Name = "pooline"
            oUserFields.Description = "Point of Order Origin Line1"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 50
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            ' Origin city, 50 characters.
            oUserFields.Name = "poocity"
            oUserFields.Description = "Point of Order Origin City"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 50
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            ' Origin state, 50 characters, stored as free text with no valid-value list.
            oUserFields.Name = "poostate"
            oUserFields.Description = "Point of Order Origin State"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 50
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            ' Origin country, 50 characters. No format is enforced.
            oUserFields.Name = "pooctry"
            oUserFields.Description = "Point of Order Origin Country"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 50
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "CRD1"
            ' Origin postal code, 50 characters. It is stored as text, so leading zeros are kept.
            oUserFields.Name = "poozip"
            oUserFields.Description = "Point of Order Origin Zip"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 50
            oCommon.AddUDF(oUserFields, TableName)

        Catch ex As Exception
            ' Handles a failure from any address field. The fields after the failing one are not
            ' attempted.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Credit note header fields. The fields up to VALRABEX_CUUT are always added. The block after
    ''' that depends on the European VAT setting.
    ''' </summary>
    Private Sub ORIN()

        ' Everything in this method, including the European block, sits in one Try. A failure in
        ' the always-added fields also prevents the conditional fields.
        Try

            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "ORIN"

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' Two date fields in a row. Neither one sets a Size.
            oUserFields.Name = "VALRABEX_TAXCDAT"
            oUserFields.Description = "AvaTax Calculation Date"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_TAXODAT"
            oUserFields.Description = "AvaTax Override Date"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Date
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' A floating-point amount. Unlike the text fields, it has no Size, and its precision
            ' comes from the subtype set below.
            oUserFields.Name = "VALRABEX_TAXSATAX"
            oUserFields.Description = "AvaTax Sales Tax"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' st_Price stores the amount with price precision. VALRABEX_FGTCHR below uses the same
            ' subtype.
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_FGTCHR"
            oUserFields.Description = "Freight charge"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' VALRABEX_ATCRE and VALRABEX_ATCAL are one-character flags with the values N and Y.
            ' Neither sets a DefaultValue, unlike the flags from VALRABEX_DROPSHIP on.
            oUserFields.Name = "VALRABEX_ATCRE"
            oUserFields.Description = "AvaTax Created"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 1
            oUserFields.ValidValues.Value = "N"
            oUserFields.ValidValues.Description = "No"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Y"
            oUserFields.ValidValues.Description = "Yes"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_ATCAL"
            oUserFields.Description = "AvaTax Calculated"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 1
            oUserFields.ValidValues.Value = "N"
            oUserFields.ValidValues.Description = "No"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Y"
            oUserFields.ValidValues.Description = "Yes"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_LOCATION"
            oUserFields.Description = "AvaTax Reporting Location"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The length is given through EditSize (32). Most other alpha fields in this file set
            ' Size instead. The two location fields below do the same.
            oUserFields.EditSize = 32
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_SFLOCATION"
            oUserFields.Description = "AvaTax Ship From Location"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.EditSize = 32
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_STLOCATION"
            oUserFields.Description = "AvaTax Ship To Location"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.EditSize = 32
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' Same name, type and size as the latitude and longitude on CRD1 and OWHS.
            oUserFields.Name = "VALRABEX_LAT"
            oUserFields.Description = "AvaTax Address Latitude"
            oUserFields.Size = 12
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_LON"
            oUserFields.Description = "AvaTax Address Longitude"
            oUserFields.Size = 12
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_OVERRIDE"
            oUserFields.Description = "AvaTax Over ShipTo AddrC"
            ' Text of up to 12 characters. Its name and description refer to the ship-to address.
            oUserFields.Size = 12
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' Same name and 50-character size as VALRABEX_ATCOMCOD on OCRD.
            oUserFields.Name = "VALRABEX_ATCOMCOD"
            oUserFields.Description = "AvaTax Company Code"
            oUserFields.Size = 50
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' Document-level exemption number, 50 characters.
            oUserFields.Name = "VALRABEX_TAXEXNUM"
            oUserFields.Description = "Doc Tax Exempt Number"
            oUserFields.Size = 50
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_DROPSHIP"
            oUserFields.Description = "DropShip Address"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 1
            oUserFields.ValidValues.Value = "N"
            oUserFields.ValidValues.Description = "No"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Y"
            oUserFields.ValidValues.Description = "Yes"
            ' Setting the default to N gives new credit notes an explicit value. N is one of the
            ' two listed values.
            oUserFields.DefaultValue = "N"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' VALRABEX_TAXINCL and VALRABEX_REVCALC follow the same N/Y pattern with default N as
            ' the drop-ship flag above.
            oUserFields.Name = "VALRABEX_TAXINCL"
            oUserFields.Description = "Tax Included"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 1
            oUserFields.ValidValues.Value = "N"
            oUserFields.ValidValues.Description = "No"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Y"
            oUserFields.ValidValues.Description = "Yes"
            oUserFields.DefaultValue = "N"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            oUserFields.Name = "VALRABEX_REVCALC"
            oUserFields.Description = "Tax Reverse Calculation"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 1
            oUserFields.ValidValues.Value = "N"
            oUserFields.ValidValues.Description = "No"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Y"
            oUserFields.ValidValues.Description = "Yes"
            oUserFields.DefaultValue = "N"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "ORIN"
            ' Same name and 25-character size as VALRABEX_CUUT on RIN1. Header and line usage
            ' types can therefore hold the same codes.
            oUserFields.Name = "VALRABEX_CUUT"
            oUserFields.Description = "Customer Usage Type"
            oUserFields.Size = 25
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)


            ' The setting is read when this runs. If it is false, none of the eight fields in this
            ' block are created on this pass.
            If AvataxSettings.VATEuropeEnabled Then
                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXTRNS"
                oUserFields.Description = "AvaTax Transport Responsible"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' Size 20 fits the longest allowed value. "ThirdPartyforSeller" has 19 characters
                ' and "ThirdPartyforBuyer" has 18.
                oUserFields.Size = 20
                ' Five allowed values need four Add() calls. Each Add() comes after an entry that
                ' has a following entry, so None is the last entry and gets no Add().
                oUserFields.ValidValues.Value = "Seller"
                oUserFields.ValidValues.Description = "Seller"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "Buyer"
                oUserFields.ValidValues.Description = "Buyer"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "ThirdPartyforSeller"
                oUserFields.ValidValues.Description = "Third Party for Seller"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "ThirdPartyforBuyer"
                oUserFields.ValidValues.Description = "Third Party for Buyer"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "None"
                oUserFields.ValidValues.Description = "None"
                ' The default Seller is the first entry in the list above.
                oUserFields.DefaultValue = "Seller"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXISTRI"
                oUserFields.Description = "AvaTax Is Triangulation"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' Size 5 fits FALSE, which has 5 characters, and TRUE, which has 4. The values are
                ' stored in upper case, and True and False appear only as descriptions.
                oUserFields.Size = 5
                oUserFields.ValidValues.Value = "TRUE"
                oUserFields.ValidValues.Description = "True"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "FALSE"
                oUserFields.ValidValues.Description = "False"
                ' New documents start with FALSE. The four TRUE/FALSE fields below repeat this
                ' pattern with size 5 and default FALSE.
                oUserFields.DefaultValue = "FALSE"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                ' Free text of up to 50 characters for the middleman's VAT identifier, with no
                ' value list.
                oUserFields.Name = "VALRABEX_ATXMIDVATID"
                oUserFields.Description = "AvaTax Middleman VAT Id"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 50
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXCFISREP"
                oUserFields.Description = "AvaTax Customer Fiscal Representative"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 5
                oUserFields.ValidValues.Value = "TRUE"
                oUserFields.ValidValues.Description = "True"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "FALSE"
                oUserFields.ValidValues.Description = "False"
                oUserFields.DefaultValue = "FALSE"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXFISREP"
                oUserFields.Description = "AvaTax Fiscal Representative"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 5
                oUserFields.ValidValues.Value = "TRUE"
                oUserFields.ValidValues.Description = "True"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "FALSE"
                oUserFields.ValidValues.Description = "False"
                oUserFields.DefaultValue = "FALSE"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXSECHND"
                oUserFields.Description = "AvaTax Is Goods Second Hand"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 5
                oUserFields.ValidValues.Value = "TRUE"
                oUserFields.ValidValues.Description = "True"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "FALSE"
                oUserFields.ValidValues.Description = "False"
                oUserFields.DefaultValue = "FALSE"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXSELFBILL"
                oUserFields.Description = "AvaTax Is Self Billing"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 5
                oUserFields.ValidValues.Value = "TRUE"
                oUserFields.ValidValues.Description = "True"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "FALSE"
                oUserFields.ValidValues.Description = "False"
                oUserFields.DefaultValue = "FALSE"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXIMPDEF"
                oUserFields.Description = "AvaTax Is Import VAT Deferment"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 5
                oUserFields.ValidValues.Value = "TRUE"
                oUserFields.ValidValues.Description = "True"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "FALSE"
                oUserFields.ValidValues.Description = "False"
                oUserFields.DefaultValue = "FALSE"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                oUserFields.Name = "VALRABEX_ATXBELDTH"
                oUserFields.Description = "AvaTax Below Distance Threshold"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 5
                oUserFields.ValidValues.Value = "TRUE"
                oUserFields.ValidValues.Description = "True"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "FALSE"
                oUserFields.ValidValues.Description = "False"
                oUserFields.DefaultValue = "FALSE"
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "ORIN"
                ' Unlike the other flags in this block, this field uses the one-letter Y/N codes
                ' with size 1. It lists Y first and defaults to Y.
                oUserFields.Name = "VALRABEX_ATXUISIMP"
                oUserFields.Description = "Avatax User Is Importer of Record"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 1
                oUserFields.ValidValues.Value = "Y"
                oUserFields.ValidValues.Description = "Yes"
                oUserFields.ValidValues.Add()
                oUserFields.ValidValues.Value = "N"
                oUserFields.ValidValues.Description = "No"
                oUserFields.DefaultValue = "Y"
                oCommon.AddUDF(oUserFields, TableName)
            End If

        Catch ex As Exception

            ' Handles a failure from any ORIN field, conditional or not. The remaining ORIN fields
            ' after the failing one are skipped.
            Logger.Ex(ex, "", True)

        End Try

    End Sub

    ''' <summary>
    ''' Credit note line fields. RIN3 repeats several of them with the same names and types:
    ''' VALRABEX_TAXRATE, VALRABEX_TAXTAXT, VALRABEX_TAXCODE and VALRABEX_TAXCODOVER.
    ''' </summary>
    Private Sub RIN1()
        ' One Try covers every line field, including the European block at the end.
        Try

            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "RIN1"

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            oUserFields.Name = "VALRABEX_TAXRATE"
            oUserFields.Description = "AvaTax Rate"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' Float with the rate subtype. VALRABEX_TAXTAXT and VALRABEX_ATXUPWT below use the
            ' price subtype instead.
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Rate
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            oUserFields.Name = "VALRABEX_SHPTYPE"
            oUserFields.Description = "AvaTax Ship-To Type"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 15 fits the longest stored value, "Warehouse", which has 9 characters. The
            ' longer texts are descriptions and are not stored.
            oUserFields.Size = 15
            ' The first entry is a single space. A line can therefore carry a blank choice as well
            ' as the four address sources.
            oUserFields.ValidValues.Value = " "
            oUserFields.ValidValues.Description = " "
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Document"
            oUserFields.ValidValues.Description = "Doc. Ship-to Address"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Address"
            oUserFields.ValidValues.Description = "Line Ship-to Address"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Branch"
            oUserFields.ValidValues.Description = "Branch Address"
            oUserFields.ValidValues.Add()
            oUserFields.ValidValues.Value = "Warehouse"
            oUserFields.ValidValues.Description = "Warehouse Address"
            ' New lines default to Address, the entry described as the line ship-to address,
            ' rather than to the blank entry.
            oUserFields.DefaultValue = "Address"
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            oUserFields.Name = "VALRABEX_SFLOCATION"
            oUserFields.Description = "AvaTax Ship From Location"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Location fields on lines use EditSize 32, the same as the matching ORIN header
            ' fields.
            oUserFields.EditSize = 32
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            oUserFields.Name = "VALRABEX_STLOCATION"
            oUserFields.Description = "AvaTax Ship To Location"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.EditSize = 32
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            ' Same name and size as the header's VALRABEX_CUUT.
            oUserFields.Name = "VALRABEX_CUUT"
            oUserFields.Description = "Customer Usage Type"
            oUserFields.Size = 25
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            oUserFields.Name = "VALRABEX_TAXTAXT"
            oUserFields.Description = "AvaTax Tax Total"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            ' Same name and 25-character size as the tax code on items, item groups and freight
            ' setup.
            oUserFields.Name = "VALRABEX_TAXCODE"
            oUserFields.Description = "AvaTax Tax Code"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            oUserFields.Name = "VALRABEX_TAXCODOVER"
            oUserFields.Description = "Tax Code Override"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN1"
            ' Float with price subtype, the same kind of column as the other amount fields on this
            ' table.
            oUserFields.Name = "VALRABEX_ATXUPWT"
            oUserFields.Description = "Unit Price with Taxes"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            oCommon.AddUDF(oUserFields, TableName)


            ' The same setting check as in ORIN. The two fields below exist only if European VAT
            ' was enabled when this ran.
            If AvataxSettings.VATEuropeEnabled Then
                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "RIN1"
                oUserFields.Name = "VALRABEX_VATCODE"
                oUserFields.Description = "AvaTax VAT Code"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 25
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "RIN1"
                oUserFields.Name = "VALRABEX_AVMSG"
                oUserFields.Description = "AvaTax Invoice Message"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                ' 254 characters, the widest alpha field in this file. It holds message text
                ' rather than a code.
                oUserFields.Size = 254
                oCommon.AddUDF(oUserFields, TableName)
            End If

        Catch ex As Exception
            ' Handles a failure from any line field. Fields after the failing one are not added.
            Logger.Ex(ex, "", True)
        End Try

    End Sub


    ''' <summary>
    ''' Freight row fields on credit notes. VALRABEX_ORIADDR and VALRABEX_ATXTWT are specific to
    ''' this table.
    ''' </summary>
    Private Sub RIN3()
        ' One Try covers all freight row fields. A failure skips the fields after it, including
        ' the European block.
        Try

            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "RIN3"

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN3"
            oUserFields.Name = "VALRABEX_TAXRATE"
            oUserFields.Description = "AvaTax Rate"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' Defined the same way as VALRABEX_TAXRATE on RIN1: float with the rate subtype.
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Rate
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN3"
            oUserFields.Name = "VALRABEX_TAXTAXT"
            oUserFields.Description = "AvaTax Tax Total"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN3"
            oUserFields.Name = "VALRABEX_TAXCODE"
            oUserFields.Description = "AvaTax Tax Code"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN3"
            oUserFields.Name = "VALRABEX_ORIADDR"
            oUserFields.Description = "AvaTax Origin Address"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 25 characters of text, the same size as the tax code fields.
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN3"
            oUserFields.Name = "VALRABEX_TAXCODOVER"
            oUserFields.Description = "Tax Code Override"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)


            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "RIN3"
            ' Float with price subtype, the same column kind as VALRABEX_ATXUPWT on RIN1.
            oUserFields.Name = "VALRABEX_ATXTWT"
            oUserFields.Description = "Total with Taxes"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFields.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
            oCommon.AddUDF(oUserFields, TableName)


            ' Repeats the European pair from RIN1 with identical names and sizes, under the same
            ' setting check.
            If AvataxSettings.VATEuropeEnabled Then
                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "RIN3"
                oUserFields.Name = "VALRABEX_VATCODE"
                oUserFields.Description = "AvaTax VAT Code"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 25
                oCommon.AddUDF(oUserFields, TableName)

                oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFields.TableName = "RIN3"
                oUserFields.Name = "VALRABEX_AVMSG"
                oUserFields.Description = "AvaTax Invoice Message"
                oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
                oUserFields.Size = 254
                oCommon.AddUDF(oUserFields, TableName)
            End If

        Catch ex As Exception
            ' Freight row failures are logged, and CreateUDFs moves on to OEXD.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Freight setup tax code. It has the same name and size as the item tax code, so freight and
    ''' item codes can be held in the same format.
    ''' </summary>
    Private Sub OEXD()
        Try

            Dim oUserFields As SAPbobsCOM.UserFieldsMD
            Const TableName As String = "OEXD"

            oUserFields = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFields.TableName = "OEXD"
            oUserFields.Name = "VALRABEX_TAXCODE"
            oUserFields.Description = "AvaTax TaxCode"
            oUserFields.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFields.Size = 25
            oCommon.AddUDF(oUserFields, TableName)
        Catch ex As Exception
            ' This is the last table method called. Once it returns, CreateUDFs clears the status
            ' bar.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

End Class
