Imports SAPbobsCOM
Imports Valrabex.AvataxLogic


Partial Public Class CreateUserTables

    ''' <summary>
    ''' Builds the settings user table and then defines its columns one after another. CreateTable
    ''' decides whether any field work happens at all. After that, each field follows one sequence:
    ''' fetch a fresh UserFieldsMD from the company object in GlobalObjects, fill TableName, Name,
    ''' Description and Type plus Size, EditSize or SubType, optionally add DefaultValue, Mandatory
    ''' or ValidValues, then pass it with UDFDescription to oCommon.AddUDF. Two things can change
    ''' the set of definitions between runs: the VAT Europe block, which depends on AvataxSettings,
    ''' and the labels chosen by comparing the company Version with 930220. Every field marked
    ''' mandatory here also sets a DefaultValue.
    ''' </summary>
    Private Sub AvaTaxSettings()
        ' One Try spans the table creation and every field definition, so CreateTable, each
        ' GetBusinessObject call and each AddUDF call all share the single Catch at the end. No
        ' field has its own handler. Where a new block is placed in this list therefore decides
        ' whether it is reached when an earlier block throws, and a block inserted near the top is
        ' exposed to fewer earlier failures than one appended near the bottom.
        Try
            ' When CreateTable returns False, nothing below runs, and none of the settings fields
            ' are added in that call.
            If Not CreateTable("VALRABEX_ATX_SETT", "AvaTax connection settings", BoUTBTableType.bott_MasterData) Then
                ' Return leaves the Try without an exception, so the Catch and its Logger.Ex call
                ' are not reached. When CreateTable reports False, the method ends with nothing
                ' logged by this method. This differs from a thrown exception, which is logged, so
                ' the two ways of not adding fields leave different traces.
                Return
            End If

            ' The same description label is passed with every field added to this table.
            Dim UDFDescription As String = "Avatax Settings"
            ' Declared once for the whole method and reassigned at the start of every field block,
            ' so it only ever refers to the definition currently being filled. Initialising it to
            ' Nothing has no effect on the first block, which assigns a new object before any
            ' property is set. No later block relies on a value left over from an earlier one,
            ' because each block begins with its own assignment.
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD = Nothing
            ' A new UserFieldsMD object is fetched for every field. Properties such as
            ' DefaultValue, Mandatory, SubType and ValidValues are not reset between fields, so
            ' reusing one object would carry them into the next definition.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)

            ' Field metadata addresses a user table by its name with the "@" prefix, while
            ' CreateTable above takes the bare name. Both must name the same table.
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' The database column for a user field carries the "U_" prefix, so this field is read
            ' as U_Account. Renaming any field here changes its column name and leaves the old
            ' column in place.
            oUserFieldsMD.Name = "Account"
            ' Name becomes part of the column identifier, while Description is the label text. For
            ' Account they happen to be the same word, but later blocks show they vary
            ' independently: lineitem is labelled Line Item and comid is labelled Company Id.
            ' Changing only a Description leaves the column name, and any code that reads it by
            ' name, unaffected.
            oUserFieldsMD.Description = "Account"
            ' Alphanumeric fields in this method take their width from Size, and every db_Alpha
            ' block sets it. The numeric and float blocks instead set EditSize (comid) or a
            ' SubType (the distances, tax types, ship cost and percentages), so the presence of
            ' Size in a block is a quick sign of its type.
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' 254 is the largest size an alphanumeric user field can take. Values longer than the
            ' size are not stored.
            oUserFieldsMD.Size = 254
            ' All properties of the Account definition must be in place by this call, because the
            ' next statement replaces the object and anything meant for Account has to be set
            ' above this line. The call's outcome is not inspected here. When AddUDF returns
            ' normally, the method moves on to License whatever that call did.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            ' From here on each block repeats the same shape with a new object. To add a setting,
            ' copy a whole block, including this fetch and the TableName line, and place it before
            ' the Catch. Copying only the property lines would modify the previous field's object
            ' after it had already been passed to AddUDF, and would call AddUDF with that same
            ' object again.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' The license key uses the same 254-character alphanumeric shape as Account, Username
            ' and Password. These four text settings share that width, the widest alpha size used
            ' in this table together with the button reference and caption fields.
            oUserFieldsMD.Name = "License"
            oUserFieldsMD.Description = "License key"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 254
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "Environment"
            oUserFieldsMD.Description = "Environment"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' Environment holds one character and has no ValidValues list or default, so the
            ' definition accepts any single character and a new row starts empty. Which codes are
            ' meaningful is decided wherever U_Environment is read, not here.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "Username"
            oUserFieldsMD.Description = "User Name"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 254
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "Password"
            oUserFieldsMD.Description = "Password"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 254
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' byoption is a one-character field with no default, so it starts empty on a new row.
            ' Its label, Connection mode, is reused by the next block.
            oUserFieldsMD.Name = "byoption"
            oUserFieldsMD.Description = "Connection mode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' byoptio2 carries the same Connection mode description as byoption, so only the Name
            ' tells the two columns apart. Code that reads them has to use the exact names
            ' U_byoption and U_byoptio2, since the labels shown to a user are identical.
            oUserFieldsMD.Name = "byoptio2"
            oUserFieldsMD.Description = "Connection mode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "lineitem"
            oUserFieldsMD.Description = "Line Item"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' lineitem and taxonlyitem are both 20 characters wide. The same width is used for
            ' freight, iplist and autCal1 to autCal4, so an item code or name stored in any of
            ' these must fit in 20 characters.
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxonlyitem"
            oUserFieldsMD.Description = "Tax Only Item"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "AccurLvl"
            oUserFieldsMD.Description = "Address Accuracy"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' AccurLvl is 20 characters wide with no default, so a new row starts with no accuracy
            ' setting stored.
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "lineitde"
            oUserFieldsMD.Description = "Address Accuracy level"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' lineitde is 100 characters wide, five times the width of AccurLvl above, although
            ' its label also refers to address accuracy. The two are separate columns, and nothing
            ' in this definition links their values.
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxMode"
            oUserFieldsMD.Description = "Tax Mode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' taxMode is a 30-character alphanumeric field with no default, so its value is free
            ' text up to that width and starts empty on a new row.
            oUserFieldsMD.Size = 30
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "freight"
            oUserFieldsMD.Description = "Freight Name"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "comcode"
            oUserFieldsMD.Description = "Company Code"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' The company code is text up to 50 characters, while the company Id in the next block
            ' is numeric. They are independent columns, and this method enforces no link between
            ' them.
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "comid"
            oUserFieldsMD.Description = "Company Id"
            ' A numeric field takes its width from EditSize rather than Size. Here it allows up to
            ' 10 digits.
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 10
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "AllSeries"
            oUserFieldsMD.Description = "Calculate in All Series"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' AllSeries is a single-character flag with no DefaultValue, so a new row starts empty
            ' rather than Y or N. Many of the one-character flags below follow the same pattern,
            ' and code reading them sees three possible states: Y, N and empty.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "DfltSvcCod"
            oUserFieldsMD.Description = "Default Service Code"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' DfltSvcCod and fTxCod in the next block are both 8 characters wide, the width used
            ' for the tax code settings in this table. A code longer than eight characters will
            ' not fit either column.
            oUserFieldsMD.Size = 8
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "fTxCod"
            oUserFieldsMD.Description = "Address Filter TaxCode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sdfreig"
            oUserFieldsMD.Description = "Send freights as item lines"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' sdfreig is a one-character flag without a default, so it starts empty. It sits
            ' beside fruseflst, the other freight-related flag that follows.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "fruseflst"
            oUserFieldsMD.Description = "Use first line ship-to for freights"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' No default other than the empty string is given, so this flag starts without Y or N.
            oUserFieldsMD.DefaultValue = ""
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "dnsittcod"
            oUserFieldsMD.Description = "Do not send item tax codes"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' dnsittcod has no default, so a new row starts with this flag empty rather than set.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "exOptn"
            oUserFieldsMD.Description = "Excemption method"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' The exemption method defaults to "1" and has no valid-values list, so any single
            ' character can be stored.
            oUserFieldsMD.DefaultValue = "1"
            ' Blocks in this method set DefaultValue both before and after Size and Type (compare
            ' stleftof, where DefaultValue comes first). The surrounding code does not depend on
            ' the order of these assignments. What matters is that all of them come before AddUDF.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal1"
            oUserFieldsMD.Description = "Auto Calculation SO"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' autCal1 is one of four 20-character auto-calculation fields with no default, unlike
            ' autCal6 to autCal8, which are single characters defaulting to Y.
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal2"
            oUserFieldsMD.Description = "Auto Calculation QU"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal3"
            oUserFieldsMD.Description = "Auto Calculation DL"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal4"
            oUserFieldsMD.Description = "Auto Calculation RT"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal5"
            oUserFieldsMD.Description = "Auto Calculation INV"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' autCal1 to autCal4 are 20 characters wide, while autCal5 to autCal8 are a single
            ' character. The auto-calculation settings do not all share one format.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal6"
            oUserFieldsMD.Description = "Auto Calculation CM"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Credit memo, down payment and return auto-calculation default to Y, while autCal5
            ' has no default and starts empty.
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal7"
            oUserFieldsMD.Description = "Auto Calculation DPI"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Same shape as autCal6: one character, default Y. A new row therefore starts with
            ' autCal7 set.
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "autCal8"
            oUserFieldsMD.Description = "Auto Calculation RR"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' autCal8 completes the group of three auto-calculation flags that default to Y.
            ' autCal5, directly before them, is the only single-character auto-calculation field
            ' without a default.
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "aucawr"
            oUserFieldsMD.Description = "Auto-Calc Warning"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' The auto-calc warning defaults to Y.
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "log"
            oUserFieldsMD.Description = "Log avatax requests"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' The log flag is one character with no default, so it starts empty and is stored as
            ' U_log.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "linetax"
            oUserFieldsMD.Description = "Save line tax info"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' linetax and taxdis are one-character flags without defaults, so both start empty on
            ' a new row.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxdis"
            oUserFieldsMD.Description = "Discriminate tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            ' The country, state, city, special and county tax fields are each 20 characters wide,
            ' narrower than their 100-character external counterparts below.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxctr"
            oUserFieldsMD.Description = "Country Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxsta"
            oUserFieldsMD.Description = "State Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxcty"
            oUserFieldsMD.Description = "City Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            ' taxcty follows the same 20-character shape as taxctr and taxsta. Each jurisdiction
            ' level gets its own column rather than a shared one.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxspc"
            oUserFieldsMD.Description = "Special Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxcou"
            oUserFieldsMD.Description = "County Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "ipmode"
            oUserFieldsMD.Description = "Item Price Mode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' The item price mode defaults to "2". It is a single character with no valid-values
            ' list.
            oUserFieldsMD.DefaultValue = "2"
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "iplist"
            oUserFieldsMD.Description = "Item Price List"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' iplist is 20 characters wide and has no default. ipmode above defaults to "2", while
            ' iplist starts empty. This definition does not check the stored text against any
            ' price list.
            oUserFieldsMD.Size = 20
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "fgtbox"
            oUserFieldsMD.Description = "Display freight total box"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' fgtbox is a plain one-character flag with no default, so it starts empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "askadval"
            oUserFieldsMD.Description = "Ask address validation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' askadval is one character with no default. It pairs in purpose with advalsettax
            ' below, which is handled differently.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "advalsettax"
            oUserFieldsMD.Description = "Set tax code on validation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Setting the tax code on validation defaults to Y, while asking for address
            ' validation above has no default.
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "cbleftof"
            oUserFieldsMD.Description = "Calc button left from"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' The default "2" is stored as text in a 254-character alpha column, so the column
            ' holds the character rather than a number. The matching distance in cbleftdi, by
            ' contrast, is a numeric column.
            oUserFieldsMD.DefaultValue = "2"
            ' This field is mandatory, so it carries a default value. A mandatory user field
            ' without a default cannot be added to a table that may already hold rows, so keep
            ' DefaultValue set whenever Mandatory is tYES.
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oUserFieldsMD.Size = 254
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            ' Each on-screen control has a pair of settings: an alphanumeric "from" or "like"
            ' reference and a numeric distance. This distance defaults to 6 and is mandatory, so
            ' it always holds a number.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "cbleftdi"
            oUserFieldsMD.Description = "Calc button left distance"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            ' Quantity subtype on a numeric column. EditSize is left at whatever the freshly
            ' fetched object holds, unlike comid, which sets EditSize to 10. The same subtype is
            ' used for every distance field in this table.
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            oUserFieldsMD.DefaultValue = "6"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "cbtopof"
            oUserFieldsMD.Description = "Calc button top like"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' cbtopof mirrors cbleftof: alphanumeric, 254 wide, default "2" and mandatory. The
            ' left and top references of the calc button therefore start from the same value.
            oUserFieldsMD.DefaultValue = "2"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oUserFieldsMD.Size = 254
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "cbtopdi"
            oUserFieldsMD.Description = "Calc button top distance"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            ' The top distance for the calc button defaults to 0, stored as "0".
            oUserFieldsMD.DefaultValue = "0"
            ' With Mandatory set and a default of "0", cbtopdi always holds a number, so the calc
            ' button pair on a new row is left reference "2" at distance 6 and top reference "2"
            ' at distance 0.
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            ' Unlike the calc button and sales tax pairs, the tax price position fields are
            ' neither mandatory nor defaulted. A row can leave both the reference and the
            ' distances empty.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "tpleftof"
            oUserFieldsMD.Description = "Tax price left from"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' The tax price references are 50 characters wide, narrower than the 254 used for the
            ' calc button and address validation references. Text that fits the calc button
            ' reference may not fit here.
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "tpleftdi"
            oUserFieldsMD.Description = "Tax price left distance"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            ' Neither DefaultValue nor Mandatory is set, so tpleftdi can stay empty even though it
            ' is a quantity field. Code reading it cannot assume a number is present.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "tptopof"
            oUserFieldsMD.Description = "Tax price top like"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "tptopdi"
            oUserFieldsMD.Description = "Tax price top distance"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            ' tptopdi closes the tax price group. All four of its fields can be empty on a new
            ' row.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "stleftof"
            oUserFieldsMD.Description = "Sales tax left from"
            ' The sales tax reference fields default to "230" and are mandatory. Both the left and
            ' top references start from the same value.
            oUserFieldsMD.DefaultValue = "230"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            ' stleftof sets DefaultValue before Type, Size and Mandatory. The resulting definition
            ' is the same as if the default came last, because all of them are set before AddUDF.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "stleftdi"
            oUserFieldsMD.Description = "Sales tax left distance"
            ' DefaultValue is a string property, so the numeric literal here is converted by
            ' Visual Basic, giving "0". The same conversion turns 15 below into "15".
            oUserFieldsMD.DefaultValue = 0
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sttopof"
            oUserFieldsMD.Description = "Sales tax top like"
            oUserFieldsMD.DefaultValue = "230"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            ' With sttopof defaulting to "230" and sttopdi to 15, a new row places the sales tax
            ' control at left reference "230" with distance 0, and top reference "230" with
            ' distance 15.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sttopdi"
            oUserFieldsMD.Description = "Sales tax top distance"
            ' Stored default for the top distance of the sales tax control is 15, converted to the
            ' string "15" on assignment.
            oUserFieldsMD.DefaultValue = 15
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addUDF"
            ' The column created here is U_addUDF, a user field in this table. It is unrelated to
            ' the oCommon.AddUDF method called on the next line despite the similar spelling.
            oUserFieldsMD.Description = "Add calculated tax in UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addJrnl"
            oUserFieldsMD.Description = "Add Journal Entry"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' addJrnl is a one-character flag without a default. The two 211-character fields that
            ' follow hold the journal entry tax account and its code.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "jrnlTaxAcc"
            oUserFieldsMD.Description = "Journal Entry Tax Account"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' jrnlTaxAcc and jrnlTaxCode are both 211 characters wide, a width used by no other
            ' field in this table. A change to one of them should be weighed against the other,
            ' since they are sized as a pair.
            oUserFieldsMD.Size = 211
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "jrnlTaxCode"
            oUserFieldsMD.Description = "Journal Entry Tax Account Code"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 211
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "calcARDP"
            oUserFieldsMD.Description = "Enable tax calc in DPs"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Of the four down-payment settings, calcARDP and itliaARDP have no default, while
            ' postARDP and balanDP default to N. A new row therefore holds two empty flags and two
            ' N flags in this group.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "postARDP"
            oUserFieldsMD.Description = "Post DPs to Avatax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "balanDP"
            oUserFieldsMD.Description = "Balance downpayment on invoices"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' balanDP defaults to N like postARDP, so neither starts switched on.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "itliaARDP"
            oUserFieldsMD.Description = "Items liable in DPs"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' The address validation button uses the same layout as the calc button: a mandatory
            ' reference defaulting to "2" and a distance defaulting to 6.
            oUserFieldsMD.Name = "avbleftof"
            oUserFieldsMD.Description = "Addr val left from"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.DefaultValue = "2"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oUserFieldsMD.Size = 254
            ' avbleftof repeats the calc button reference shape exactly: alpha, 254 wide, default
            ' "2" and mandatory. Changing one of these defaults without the other breaks the match
            ' between the two buttons.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "avbleftdi"
            oUserFieldsMD.Description = "Addr val left distance"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_Quantity
            oUserFieldsMD.DefaultValue = "6"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            ' avbleftdi repeats cbleftdi: quantity subtype, default 6, mandatory. Unlike the calc
            ' button, the address validation button has no top reference or top distance field in
            ' this table.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "reCalcAfterCalc"
            oUserFieldsMD.Description = "Re calculate after calculation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' reCalcAfterCalc is stored as U_reCalcAfterCalc and has no default, so it starts
            ' empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "displayTaxLabel"
            oUserFieldsMD.Description = "Display tax label"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "Y"
            ' displayTaxLabel defaults to Y. The three hide flags that follow default to N.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "hideValidateButton"
            oUserFieldsMD.Description = "Hide Validate Buttons"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' hideValidateButton, hidePLselection and hidePrevTax all default to N, so a new row
            ' starts with all three set to N rather than empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "hidePLselection"
            oUserFieldsMD.Description = "Hide Price List Selection"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "hidePrevTax"
            oUserFieldsMD.Description = "Hide Preview Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "useAISadd"
            oUserFieldsMD.Description = "Use AIS address information"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' useAISadd defaults to N, so a new row starts with this flag set to N.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "custcode"
            oUserFieldsMD.Description = "Field for customer code"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' The default is the name of the standard business partner code column. This setting
            ' stores a field name, not a customer code, and being mandatory it is never empty.
            oUserFieldsMD.DefaultValue = "CardCode"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            ' custcode is 50 characters wide, which bounds the length of the field name it can
            ' hold. The default CardCode fits well within that.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "postas"
            oUserFieldsMD.Description = "Post Committed or not"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' This field is mandatory and defaults to "C", so every row holds a posting choice.
            oUserFieldsMD.DefaultValue = "C"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "capitalsInAddVal"
            oUserFieldsMD.Description = "Capitals in Validation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' capitalsInAddVal is mandatory with default N, so it always holds a value, unlike
            ' most one-character flags in this table, which may be empty.
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "valButtCaption"
            oUserFieldsMD.Description = "Validate Button Caption"
            ' The caption is mandatory and defaults to the shown text, so the validate button
            ' never gets an empty label from a new row.
            oUserFieldsMD.DefaultValue = "Validate Address"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oUserFieldsMD.Size = 254
            ' valButtCaption is 254 characters wide, so the caption can be much longer than the
            ' default "Validate Address".
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "taxAmoOv"
            oUserFieldsMD.Description = "Tax Amount Override"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' taxAmoOv is the flag of the pair whose name field, taxOvUdfCheck, follows. It has no
            ' default, so it starts empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' A flag field is followed by a field holding the name of a user field to check, here
            ' up to 200 characters. The same pattern recurs for skipCalc, skipComt and sgpbp, and
            ' with 50 characters for the UDF-name fields further down.
            oUserFieldsMD.Name = "taxOvUdfCheck"
            oUserFieldsMD.Description = "Udf to check for override"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "skipCalc"
            oUserFieldsMD.Description = "Skip calculation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' skipCalc is one character without a default. Its partner skipCalUdfCheck comes next.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This name field belongs with the skipCalc flag above. It is 200 characters wide,
            ' like the other "check" name fields.
            oUserFieldsMD.Name = "skipCalUdfCheck"
            oUserFieldsMD.Description = "Udf f/skip calculation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "shEasyAddExp"
            oUserFieldsMD.Description = "ShipEasy Add Expense"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' shEasyAddExp, shEasyTaxExp and shEasyExcFree all default to N. shEasyLocDim,
            ' shEasyLcCRD1 and shEasyFreight, between them, are a number, a 50-character name and
            ' a 20-character value.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "shEasyTaxExp"
            oUserFieldsMD.Description = "ShipEasy Tax Expense"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "shEasyLocDim"
            oUserFieldsMD.Description = "ShipEasy Location Dimension"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            ' This is a plain numeric field with no subtype, defaulting to "0". The location
            ' dimension is stored as a whole number.
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oUserFieldsMD.DefaultValue = "0"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "shEasyLcCRD1"
            oUserFieldsMD.Description = "ShipEasy Loc Dim CRD1 Field"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' shEasyLcCRD1 is a 50-character text field with no default. It starts empty even
            ' though shEasyLocDim above starts at "0".
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "shEasyFreight"
            oUserFieldsMD.Description = "ShipEasy Freight exp"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 20
            ' shEasyFreight is 20 characters wide, the same width as the freight field defined
            ' near the top of the table.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "shEasyShipCost"
            oUserFieldsMD.Description = "ShipEasy Ship Cost"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            ' A sum-subtype float field holding an amount. It defaults to "0", so the ship cost
            ' starts at zero rather than empty.
            oUserFieldsMD.SubType = BoFldSubTypes.st_Sum
            oUserFieldsMD.DefaultValue = "0"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "shEasyExcFree"
            oUserFieldsMD.Description = "ShipEasy Exclude if Free"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sfwhsfudf"
            oUserFieldsMD.Description = "Ship From Whse Code on UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' sfwhsfudf defaults to N. Its partner sfwhsfudfn follows and has no default.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This field names the user field that holds the ship-from warehouse code. It is only
            ' meaningful together with the sfwhsfudf flag, which defaults to N.
            oUserFieldsMD.Name = "sfwhsfudfn"
            oUserFieldsMD.Description = "Ship From Whse Code UDF nam"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addrFrUdf"
            oUserFieldsMD.Description = "Use Address from UDFs"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' addrFrUdf defaults to N. The name field below and the per-part fields that follow it
            ' are only useful once this flag is changed.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This 50-character name field pairs with the addrFrUdf flag above. The fields that
            ' follow name one UDF for each address part.
            oUserFieldsMD.Name = "addUdfUdf"
            oUserFieldsMD.Description = "Use Address from UDFs"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' addUdfUdf reuses the label Use Address from UDFs from addrFrUdf above. Only the
            ' names, U_addrFrUdf and U_addUdfUdf, tell the two columns apart.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addrFrUdfL"
            oUserFieldsMD.Description = "Address UDFs Line Lev"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' addrFrUdfL defaults to N, so a new row starts with this flag set to N rather than
            ' empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' Each address part (line, city, state, country, zip) gets its own 50-character field
            ' naming the UDF that supplies it.
            oUserFieldsMD.Name = "addrUdfLine"
            oUserFieldsMD.Description = "Address Line"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addrUdfCity"
            oUserFieldsMD.Description = "Address City"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addrUdfState"
            oUserFieldsMD.Description = "Address State"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addrUdfCtry"
            oUserFieldsMD.Description = "Address Country"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addrUdfZip"
            oUserFieldsMD.Description = "Address Zip"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' addrUdfZip closes the group of five address part fields. All of them are 50
            ' characters wide with no default.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "skipSrvDoc"
            oUserFieldsMD.Description = "Skip service documents"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' skipSrvDoc has no default, so it starts empty on a new row.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "comCodUdf"
            oUserFieldsMD.Description = "Use company code from UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' comCodUdf is a one-character flag with no default. It is separate from comcode, the
            ' 50-character company code defined earlier.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "usedsbp"
            oUserFieldsMD.Description = "Use Drop Ship BP"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' usedsbp defaults to N. The 50-character name field that follows pairs with it.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "dshipbpudf"
            oUserFieldsMD.Description = "Drop Ship BP UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "frbybr"
            oUserFieldsMD.Description = "Freight by branch"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' frbybr is a one-character flag with no default, so it starts empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            ' At 8 characters, this has the same width as the other tax code settings (DfltSvcCod,
            ' fTxCod, atextc), while the per-jurisdiction text fields below are 100 characters.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extax"
            oUserFieldsMD.Description = "External Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxctr"
            oUserFieldsMD.Description = "Ext Country Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            ' extaxctr and the four external fields after it are 100 characters each, five times
            ' the width of taxctr and its siblings. Text copied from an external field into the
            ' matching 20-character field may not fit.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxsta"
            oUserFieldsMD.Description = "Ext State Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxcty"
            oUserFieldsMD.Description = "Ext City Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxspc"
            oUserFieldsMD.Description = "Ext Special Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxcou"
            oUserFieldsMD.Description = "Ext County Tax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxctrt"
            oUserFieldsMD.Description = "Ext Country Type"
            ' The five tax type fields are plain numeric fields with no default, so a new row can
            ' leave them empty.
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            ' The numeric type fields set SubType to st_None and leave EditSize as the fetched
            ' object holds it, the same shape as shEasyLocDim but without its default.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxstat"
            oUserFieldsMD.Description = "Ext State Type"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxctyt"
            oUserFieldsMD.Description = "Ext City Type"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxspct"
            oUserFieldsMD.Description = "Ext Special Type"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "extaxcout"
            oUserFieldsMD.Description = "Ext County Type"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.SubType = BoFldSubTypes.st_None
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "exdocudf"
            oUserFieldsMD.Description = "Exempt based on UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Size = 1
            ' exdocudf defaults to N, so a new row starts with this flag set to N.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "itmcodfld"
            oUserFieldsMD.Description = "Item Code Field"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' The default names the standard item code column, so by default the item code comes
            ' from the regular document line field.
            oUserFieldsMD.DefaultValue = "ItemCode"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sndicfdludf"
            oUserFieldsMD.Description = "ItemCode from Doc Line UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Size = 1
            ' sndicfdludf defaults to N. With that value the item code field named by itmcodfld
            ' (default ItemCode) applies, and icfdludf below is left blank.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This field names the document line UDF that supplies the item code. It is used
            ' together with the sndicfdludf flag, which defaults to N.
            oUserFieldsMD.Name = "icfdludf"
            oUserFieldsMD.Description = "UDF DocLine ItemCode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.DefaultValue = ""
            ' The explicit empty default leaves this name field blank until it is configured. The
            ' same applies to sendreffld and sendccfn later on.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "vatidfld"
            ' The description text depends on the company database version. From 930220 upward the
            ' long text is used, and below it the shorter one. Any change to this label has to be
            ' made in both branches, or the two versions will show different captions for the same
            ' field.
            If GlobalObjects.oCompany.Version >= 930220 Then
                ' Version is compared numerically and the test is >=, so exactly 930220 already
                ' selects this long label. For example, a Version of 930219 falls to the Else
                ' branch below.
                oUserFieldsMD.Description = "Business Identification No Field"
            Else
                ' Only Description differs between the two branches. Type, Size, DefaultValue and
                ' Mandatory are set after End If and are identical in both cases.
                oUserFieldsMD.Description = "Business Id No Field"
            End If
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' The default names the standard federal tax id column. The field is mandatory, so a
            ' row always names some field for the business identification number.
            oUserFieldsMD.DefaultValue = "FederalTaxID"
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            ' vatidfld is mandatory with default FederalTaxID and 50 characters wide, the same
            ' shape as custcode and itmcodfld. Each of these three stores a field name rather than
            ' data.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "geocoalltrx"
            oUserFieldsMD.Description = "Send GeoCoor allways"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' geocoalltrx defaults to N, so a new row starts with this flag set to N.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sendref"
            oUserFieldsMD.Description = "Send Reference Field"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' sendref defaults to N, and its 50-character name field with an empty default
            ' follows.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This field names the document reference field and pairs with sendref, which defaults
            ' to N.
            oUserFieldsMD.Name = "sendreffld"
            oUserFieldsMD.Description = "Doc Ref Field"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.DefaultValue = ""
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sendccf"
            oUserFieldsMD.Description = "Send Customer Code Field"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' sendccf defaults to N, paired with the name field sendccfn, which starts empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This field names the customer code field and pairs with sendccf, which defaults to
            ' N.
            oUserFieldsMD.Name = "sendccfn"
            oUserFieldsMD.Description = "Send Customer Code Field Name"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.DefaultValue = ""
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "miltaxenabled"
            oUserFieldsMD.Description = "Mileage tax calc enabled"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' This flag defaults to N. The item, state, UDF name and UDF value fields that follow
            ' all default to the empty string, and milper starts at "0". A new row therefore holds
            ' no mileage configuration beyond these values.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "militem"
            oUserFieldsMD.Description = "Mileage Item"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.DefaultValue = ""
            ' militem is 50 characters wide with an empty default, so no mileage item is named
            ' until configured.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "milstst"
            oUserFieldsMD.Description = "Ship To State Mileage"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' The state is held as a two-character code.
            oUserFieldsMD.Size = 2
            oUserFieldsMD.DefaultValue = ""
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "militudf"
            oUserFieldsMD.Description = "Mileage Item UDF to evaluate"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.DefaultValue = ""
            ' militudf names a field, and militudfva in the next block holds the value to compare
            ' it with. Both are 50 characters and both start empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "militudfva"
            oUserFieldsMD.Description = "Mileage Item UDF value"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oUserFieldsMD.DefaultValue = ""
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "milper"
            oUserFieldsMD.Description = "Mileage percent to apply"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Percentage
            ' A float field with percentage subtype. Its default of 0 is converted to "0", so
            ' mileage starts with no percentage applied.
            oUserFieldsMD.DefaultValue = 0
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "CalcOnEnter"
            oUserFieldsMD.Description = "Calculate on ENTER"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Calculating on ENTER defaults to Y, so it is on unless switched off.
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "LbsiShVia"
            ' Same version split as for vatidfld. Below 930220 the shortened caption is used, so
            ' keep both texts in step when editing.
            If GlobalObjects.oCompany.Version >= 930220 Then
                oUserFieldsMD.Description = "Enable LBSI ShipVia Integration"
            Else
                oUserFieldsMD.Description = "Enable LBSI ShipVia Integ."
            End If
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "atextc"
            oUserFieldsMD.Description = "Avatax Exempt Tax Code"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            ' atextc is 8 characters wide, the same as DfltSvcCod, fTxCod and extax.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "noaddiflocc"
            ' Version split again. The long description applies from 930220, and older databases
            ' get the abbreviated form. The field name and the rest of its definition are the same
            ' in both cases.
            If GlobalObjects.oCompany.Version >= 930220 Then
                oUserFieldsMD.Description = "Do not send Ship-To address if location code is provided"
            Else
                oUserFieldsMD.Description = "Dont send ShipTo if location"
            End If

            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' noaddiflocc defaults to N whichever label branch ran above.
            oUserFieldsMD.DefaultValue = "N"

            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "dcaihast"
            oUserFieldsMD.Description = "Don't copy Address"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' dcaihast defaults to N, so a new row starts with this flag set to N.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "FrShtBD"
            ' Same 930220 split as the other labels. Unlike noaddiflocc, this flag sets no
            ' DefaultValue, so it starts empty whichever branch runs.
            If GlobalObjects.oCompany.Version >= 930220 Then
                oUserFieldsMD.Description = "Freight ship-to from base document"
            Else
                oUserFieldsMD.Description = "Freigth ship-to from base"
            End If


            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "skipComt"
            oUserFieldsMD.Description = "Skip commit for postable documents"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' skipComt is the flag of another flag and name pair. skipComtUdf follows it.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This name field pairs with skipComt and has the same 200-character width as the
            ' override and skip-calculation name fields.
            oUserFieldsMD.Name = "skipComtUdf"
            oUserFieldsMD.Description = "Udf f/skip commit"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sgpbp"
            oUserFieldsMD.Description = "Send Gross Profit Base Price based on UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' sgpbp has no default, so it starts empty. Its 200-character name field follows.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' This name field pairs with the sgpbp flag and is 200 characters wide, matching the
            ' other UDF-name fields in the check group.
            oUserFieldsMD.Name = "sgpbpudf"
            oUserFieldsMD.Description = "Udf f/Send Gross Profit Base Price"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 200
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "vateuroen"
            oUserFieldsMD.Description = "VAT Europe Enabled"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' vateuroen defaults to N. Its value stored in this table does not decide the If
            ' below, which reads AvataxSettings.VATEuropeEnabled instead.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            ' The fields in this block are created only in a run where
            ' AvataxSettings.VATEuropeEnabled is True at that moment. The vateuroen flag itself is
            ' added above, unconditionally, so the flag column can exist while these
            ' place-of-supply, import and order-acceptance fields do not.
            If Valrabex.AvataxLogic.AvataxSettings.VATEuropeEnabled = True Then
                ' The If condition is evaluated once, when execution reaches it. Every block
                ' inside follows the same shape as those outside, and no Else branch adds anything
                ' when the condition is False.
                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "gpsradll"
                oUserFieldsMD.Description = "Goods Place or Service Location Line Level"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 1
                oUserFieldsMD.DefaultValue = "N"
                ' gpsradll defaults to N. The five location part fields that follow are each 50
                ' characters with no default.
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "gpsradline"
                oUserFieldsMD.Description = "Goods Place or Service Location Line1"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                ' gpsradline and the next four fields mirror the addrUdf set above: line, city,
                ' state, country and zip, each 50 characters wide.
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "gpsradcity"
                oUserFieldsMD.Description = "Goods Place or Service Location City"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "gpsradstate"
                oUserFieldsMD.Description = "Goods Place or Service Location State"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "gpsradctry"
                oUserFieldsMD.Description = "Goods Place or Service Location Country"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "gpsradzip"
                oUserFieldsMD.Description = "Goods Place or Service Location Zip"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "impoadll"
                oUserFieldsMD.Description = "Import Line Level"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 1
                oUserFieldsMD.DefaultValue = "N"
                ' impoadll defaults to N, and its five 50-character address part fields follow in
                ' the same order as the gpsrad group.
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "impoadline"
                oUserFieldsMD.Description = "Import Line1"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "impoadcity"
                oUserFieldsMD.Description = "Import City"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "impoadstate"
                oUserFieldsMD.Description = "Import State"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "impoadctry"
                oUserFieldsMD.Description = "Import Country"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "impoadzip"
                oUserFieldsMD.Description = "Import Zip"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                ' Inside the VAT Europe block, this is the only flag that defaults to Y; the other
                ' two default to N.
                oUserFieldsMD.Name = "pooissf"
                oUserFieldsMD.Description = "Point of order acceptance is Ship-From"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 1
                oUserFieldsMD.DefaultValue = "Y"
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "pooctry"
                oUserFieldsMD.Description = "Point of order acceptance Country"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 50
                ' pooctry is 50 characters wide with no default, so it starts empty even though
                ' pooissf above defaults to Y.
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)

                oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
                oUserFieldsMD.Name = "invmsgar"
                oUserFieldsMD.Description = "Use Invoice Message from advanced rule"
                oUserFieldsMD.Type = BoFieldTypes.db_Alpha
                oUserFieldsMD.Size = 1
                oUserFieldsMD.DefaultValue = "N"
                ' invmsgar is the last field inside the conditional block, defaulting to N.
                oCommon.AddUDF(oUserFieldsMD, UDFDescription)
            End If

            ' Execution resumes here whether or not the VAT Europe block ran, so advasdstno and
            ' every field after it are defined in both cases.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "advasdstno"
            If GlobalObjects.oCompany.Version >= 930220 Then
                oUserFieldsMD.Description = "Send Street No as Line 2 in address validation"
            Else
                ' For a Version below 930220 the shorter label is used. Name, Type, Size and
                ' DefaultValue below are the same for both.
                oUserFieldsMD.Description = "Send Street No as Line 2"
            End If

            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' advasdstno defaults to Y, so a new row starts with this flag set.
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "addvaltc"
            If GlobalObjects.oCompany.Version >= 930220 Then
                oUserFieldsMD.Description = "Address Validation Before Tax Calculation"
            Else
                ' Below 930220 this shorter label applies. The default after End If is N in both
                ' cases.
                oUserFieldsMD.Description = "Validate address before calc"
            End If
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Validating the address before tax calculation defaults to N.
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "frdisc"
            If GlobalObjects.oCompany.Version >= 930220 Then
                oUserFieldsMD.Description = "Send freight lines as discounted"
            Else
                oUserFieldsMD.Description = "Discount freight lines"
            End If

            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' frdisc has no default, so it starts empty in both version branches.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "dsmuenabled"
            oUserFieldsMD.Description = "Drop ship markup enabled"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' This flag field is two characters wide, unlike the single-character flags elsewhere
            ' in this table.
            oUserFieldsMD.Size = 2
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "dsmupst"
            oUserFieldsMD.Description = "Drop ship markup state"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' Like milstst, the drop ship markup state is two characters wide.
            oUserFieldsMD.Size = 2
            ' dsmupst has no default, so the markup state starts empty.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "dsmuper"
            oUserFieldsMD.Description = "Drop ship markup percentage"
            oUserFieldsMD.Type = BoFieldTypes.db_Float
            oUserFieldsMD.SubType = BoFldSubTypes.st_Percentage
            ' The drop ship markup percentage is a float field with percentage subtype and starts
            ' at "0".
            oUserFieldsMD.DefaultValue = 0
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "dshipbpudf"
            oUserFieldsMD.Description = "Drop Ship BP UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "cfeeitcod"
            oUserFieldsMD.Description = "Retail Fee Item"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' cfeeitcod is 50 characters wide with no default. The fee mode that follows has a
            ' fixed list of codes.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "cfeemode"
            oUserFieldsMD.Description = "Retail fee mode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' Size 1 matches the single-letter codes I, P, U and A defined below.
            oUserFieldsMD.Size = 1
            ' Add() is called between entries, not after the last one, so each Value and
            ' Description pair fills the entry opened by the Add() before it. A new code goes
            ' after another Add() call, in the same pattern.
            oUserFieldsMD.ValidValues.Value = "I"
            oUserFieldsMD.ValidValues.Description = "Inactive"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "P"
            oUserFieldsMD.ValidValues.Description = "Prompt-Only Manual"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "U"
            oUserFieldsMD.ValidValues.Description = "UDF check"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "A"
            ' After this pair the list holds four entries, in order: I Inactive, P Prompt-Only
            ' Manual, U UDF check, A Automatic-Always. That follows from three Add() calls
            ' separating four Value and Description pairs.
            oUserFieldsMD.ValidValues.Description = "Automatic-Always"
            ' The default has to be one of the four codes defined above, here I. Once valid values
            ' are set, the field accepts only those codes, so a default outside the list would not
            ' be a selectable value.
            oUserFieldsMD.DefaultValue = "I"

            ' cfeemode is the only field in this method that sets ValidValues. Every other
            ' one-character flag accepts any character.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "cfeeudf"
            oUserFieldsMD.Description = "Retail Fee UDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 50
            ' cfeeudf is 50 characters wide with no default, the same shape as cfeeitcod.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "rfco"
            oUserFieldsMD.Description = "Retail Fee Colorado"
            ' Each retail fee state has its own flag, and both default to N.
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "rfmn"
            oUserFieldsMD.Description = "Retail Fee Minnesota"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' rfmn follows the rfco shape exactly: one character, default N.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "drdperafc"
            oUserFieldsMD.Description = "Don't Restore Discount After Calculation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            ' drdperafc and drdpaafc both default to N, so a new row starts with both set to N.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "drdpaafc"
            oUserFieldsMD.Description = "Don't restore DP Amount After Calculation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.DefaultValue = "N"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            ' Both service layer "update twice" flags are mandatory and default to Y, so they are
            ' on unless changed.
            oUserFieldsMD.Name = "sldputw"
            oUserFieldsMD.Description = "Service Layer update twice for DownPayment"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' sldputw sets Mandatory before DefaultValue. Both are in place before AddUDF, so the
            ' definition carries the default required by the mandatory flag.
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "Y"
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)

            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "@VALRABEX_ATX_SETT"
            oUserFieldsMD.Name = "sldputwbz"
            oUserFieldsMD.Description = "Service Layer update twice for balance to zero"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oUserFieldsMD.Mandatory = BoYesNoEnum.tYES
            oUserFieldsMD.DefaultValue = "Y"
            ' sldputwbz is the last field. New fields go after this call and before Catch, so that
            ' an exception in them is still caught and logged by the same handler.
            oCommon.AddUDF(oUserFieldsMD, UDFDescription)
        Catch ex As Exception
            ' Any exception ends the whole method at the field that failed. Fields added before it
            ' stay in the table, and every field after it is skipped for this run.
            Logger.Ex(ex, "", True)
        End Try

    End Sub


End Class
