' Registers, in the SAP Business One company reached through GlobalObjects.oCompany, a master-data
' user table and the user fields that hold one named set of document-generation parameters per
' row. The single method first asks CreateTable for the table, then builds one UserFieldsMD
' metadata object per field. For each one it fills in name, description, type and size, and passes
' it together with one shared description string to oCommon.AddUDF. Fields are submitted in source
' order, and the table has to exist before any of them, which is why CreateTable runs first and
' gates everything else. Any exception ends the run and goes to Logger.Ex, and nothing already
' submitted is undone by this code.
Imports SAPbobsCOM
Imports Valrabex.Common

Partial Public Class CreateUserTables
    ''' <summary>
    ''' Private, so it is reached only from inside CreateUserTables. It is a Sub with no result, so
    ''' a caller cannot learn from it whether the table or any field was created; failures show only
    ''' through Logger.Ex. Calling it again repeats every step, and what CreateTable and AddUDF do
    ''' with a table or field that already exists decides the outcome of such a rerun.
    ''' </summary>
    Private Sub AvaTaxDGWParameters()
        ' A single Try covers the table and every field, so the first exception skips all later
        ' blocks. For example, a throw while adding TargetSeries leaves TargetSeries and every
        ' field after it unattempted, while SetName through TargetDocDate stay as AddUDF left
        ' them.
        Try
            ' CreateTable takes the table name without "@", while each TableName below uses
            ' "@VALRABEX_DGWPARAM", the DI API form for a user table. When CreateTable returns
            ' False, the method adds no field at all. With bott_MasterData, each parameter set is
            ' held as one row of a master-data table.
            If CreateTable("VALRABEX_DGWPARAM", "AvaTax Addon DGW Parameters", BoUTBTableType.bott_MasterData) = False Then Return

            ' The same text goes to every AddUDF call below as its second argument. It never
            ' becomes a field's Description; each block sets its own Description property
            ' separately.
            Dim sDescr = "AvaTax Addon Message Log"
            ' Declared once and then reassigned before every field, so after each AddUDF call the
            ' variable just points at the next freshly requested metadata object.
            Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
            ' Each field gets its own object from GetBusinessObject(oUserFields) instead of
            ' reusing the previous one, so properties never carry over between fields. If one
            ' object were reused, the DefaultValue "N" set for ChkQtyZe would still be set when
            ' UpdFrghtsTax is filled in.
            oUserFieldsMD = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Every block repeats this exact TableName string. Renaming the table means changing
            ' the CreateTable argument, without the "@", and every one of these assignments, with
            ' it, so that all of them keep matching.
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' Name is the column key. User fields are exposed through the DI API with a U_ prefix,
            ' so code that reads this one uses U_SetName. Description is the label users see, and
            ' here it simply repeats the name.
            oUserFieldsMD.Name = "SetName"
            oUserFieldsMD.Description = "SetName"
            ' db_Alpha with Size 100 stores free text of up to 100 characters. SetName and
            ' SetDescription are the only identifying text in the row that this method defines.
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            ' The call is used as a statement and nothing it returns is checked. A field that
            ' fails inside AddUDF therefore stops the fields after it only if AddUDF throws;
            ' otherwise the next block runs.
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' From here on the Object returned by GetBusinessObject is converted explicitly with
            ' CType to IUserFieldsMD. Apart from that, each block follows the same pattern as
            ' SetName: TableName, Name, Description, Type, a width, then AddUDF.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SetDescription"
            oUserFieldsMD.Description = "SetDescription"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "BaseSalesQuotation"
            oUserFieldsMD.Description = "BaseSalesQuotation"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' Size 1 makes this a single-character column. Besides ChkQtyZe, no one-character
            ' field in this method is given a DefaultValue, so this code supplies no starting
            ' value for BaseSalesQuotation or the others like it.
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' BaseSalesOrder has the same one-character layout as BaseSalesQuotation. A reader
            ' should treat both as a single character and not as longer text.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "BaseSalesOrder"
            oUserFieldsMD.Description = "BaseSalesOrder"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "BaseDelivery"
            oUserFieldsMD.Description = "BaseDelivery"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' BaseDraft completes the run of one-character Base fields that started with
            ' BaseSalesQuotation. The 100-character posting-date bounds follow.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "BaseDraft"
            oUserFieldsMD.Description = "BaseDraft"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' PostingDateFrom and PostingDateTo are db_Alpha text of up to 100 characters, not
            ' date columns. The database therefore does not check that a stored value is a date,
            ' and whatever reads them has to parse the text and handle blanks itself.
            oUserFieldsMD.Name = "PostingDateFrom"
            oUserFieldsMD.Description = "PostingDateFrom"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' PostingDateTo mirrors PostingDateFrom exactly. Nothing here relates the two values,
            ' so a To value earlier than its From value can be stored.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "PostingDateTo"
            oUserFieldsMD.Description = "PostingDateTo"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' Description differs from Name here. Users see "Posting Day of Month", while code
            ' refers to the column as PostingDoM.
            oUserFieldsMD.Name = "PostingDoM"
            oUserFieldsMD.Description = "Posting Day of Month"
            ' This and DeliveryDoM are the only db_Numeric fields in the method; every other field
            ' is db_Alpha.
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            ' For db_Numeric the width comes from EditSize rather than Size. EditSize 2 allows at
            ' most two digits, so values run up to 99. That covers day numbers 1 to 31, but the
            ' width alone does not reject 32 to 99.
            oUserFieldsMD.EditSize = 2
            oCommon.AddUDF(oUserFieldsMD, sDescr)


            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' DeliveryDateFrom, DeliveryDateTo and DeliveryDoM repeat the posting trio's layout
            ' exactly: two 100-character text bounds and a two-digit number. Changing the type of
            ' one trio leaves the two no longer matching.
            oUserFieldsMD.Name = "DeliveryDateFrom"
            oUserFieldsMD.Description = "DeliveryDateFrom"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "DeliveryDateTo"
            oUserFieldsMD.Description = "DeliveryDateTo"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' Same two-digit numeric width and separate user label as PostingDoM, so the same 0 to
            ' 99 range holds.
            oUserFieldsMD.Name = "DeliveryDoM"
            oUserFieldsMD.Description = "Delivery Day of Month"
            oUserFieldsMD.Type = BoFieldTypes.db_Numeric
            oUserFieldsMD.EditSize = 2
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' BasePrinted and BaseAvaTaxCode go back to the one-character layout and are added
            ' after both date trios, not next to the other Base fields near the top.
            oUserFieldsMD.Name = "BasePrinted"
            oUserFieldsMD.Description = "BasePrinted"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "BaseAvaTaxCode"
            oUserFieldsMD.Description = "BaseAvaTaxCode"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' From TargetTargetDoc through TargetSeries every field is db_Alpha of size 100.
            ' Whatever these hold, document kinds, dates or series, is kept as text and must be
            ' interpreted by the code that reads it.
            oUserFieldsMD.Name = "TargetTargetDoc"
            oUserFieldsMD.Description = "TargetTargetDoc"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "TargetPostDate"
            oUserFieldsMD.Description = "TargetPostDate"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' TrgtDelDueDtMde and TrgtDelDDateVal use shortened names while their neighbours spell
            ' theirs out. Because Name is the column key, any query or reader must use these exact
            ' spellings.
            oUserFieldsMD.Name = "TrgtDelDueDtMde"
            oUserFieldsMD.Description = "TrgtDelDueDtMde"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "TrgtDelDDateVal"
            oUserFieldsMD.Description = "TrgtDelDDateVal"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' TargetDocDate, like the other date-named fields, is text of up to 100 characters,
            ' not a date type.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "TargetDocDate"
            oUserFieldsMD.Description = "TargetDocDate"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' TargetSeries closes the 100-character Target group. The one-character fields that
            ' follow start with CreateDraftDoc.
            oUserFieldsMD.Name = "TargetSeries"
            oUserFieldsMD.Description = "TargetSeries"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' CreateDraftDoc through CopyAvFf are single-character columns, each added in its own
            ' block with no default value.
            oUserFieldsMD.Name = "CreateDraftDoc"
            oUserFieldsMD.Description = "CreateDraftDoc"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "UseBsDocPstDate"
            oUserFieldsMD.Description = "UseBsDocPstDate"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "AddCptToTrgtDoc"
            oUserFieldsMD.Description = "AddCptToTrgtDoc"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' Description and Name differ here too: the label reads "Close base Doc" while the
            ' column key is CloBaseDoc.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "CloBaseDoc"
            oUserFieldsMD.Description = "Close base Doc"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' The column key CopyAvFf and its label "Copy Avatax Freights" differ. Lookups must
            ' use CopyAvFf.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "CopyAvFf"
            oUserFieldsMD.Description = "Copy Avatax Freights"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' ChkQtyZe is the only field in this method given a DefaultValue.
            oUserFieldsMD.Name = "ChkQtyZe"
            oUserFieldsMD.Description = "Check line quantity zero"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            ' The value "N" is one character long, so it fits the Size 1 set on the next line. The
            ' order of these two assignments does not matter, because nothing is sent to the
            ' database until AddUDF.
            oUserFieldsMD.DefaultValue = "N"
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' UpdFrghtsTax gets a fresh metadata object, so the default "N" from ChkQtyZe does not
            ' reach it; this field has no default.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "UpdFrghtsTax"
            oUserFieldsMD.Description = "UpdFrghtsTax"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' CopyBaseUDF, BaseUDF and TargetFreight form one group: a one-character field
            ' followed by two 100-character text fields. CopyBaseUDF2, BaseUDF2 and TargetFreight2
            ' repeat that group with a 2 suffix. A third group would need all three blocks copied
            ' with new names.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "CopyBaseUDF"
            oUserFieldsMD.Description = "CopyBaseUDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' BaseUDF is 100-character text, matching TargetFreight after it.
            oUserFieldsMD.Name = "BaseUDF"
            oUserFieldsMD.Description = "BaseUDF"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "TargetFreight"
            oUserFieldsMD.Description = "TargetFreight"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' This second group keeps the same types and sizes as the first. Only the names
            ' change, by the trailing 2.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "CopyBaseUDF2"
            oUserFieldsMD.Description = "CopyBaseUDF2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "BaseUDF2"
            oUserFieldsMD.Description = "BaseUDF2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "TargetFreight2"
            oUserFieldsMD.Description = "TargetFreight2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)


            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' BsnssPartnerCns, DefaultCons and ShpToAddrssCns are one-character columns added one
            ' after another.
            oUserFieldsMD.Name = "BsnssPartnerCns"
            oUserFieldsMD.Description = "BsnssPartnerCns"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "DefaultCons"
            oUserFieldsMD.Description = "DefaultCons"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "ShpToAddrssCns"
            oUserFieldsMD.Description = "ShpToAddrssCns"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' CustomerRefNo breaks the run of one-character fields with 100-character text, and
            ' the four ConsField columns that follow use the same width.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "CustomerRefNo"
            oUserFieldsMD.Description = "CustomerRefNo"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' ConsField1 through ConsField4 are four separate numbered text columns, each up to
            ' 100 characters. Supporting a fifth means adding another full block with the next
            ' number.
            oUserFieldsMD.Name = "ConsField1"
            oUserFieldsMD.Description = "ConsField1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "ConsField2"
            oUserFieldsMD.Description = "ConsField2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "ConsField3"
            oUserFieldsMD.Description = "ConsField3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "ConsField4"
            oUserFieldsMD.Description = "ConsField4"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            ' DontConsBlanks is a single character, added after the four ConsField columns.
            oUserFieldsMD.Name = "DontConsBlanks"
            oUserFieldsMD.Description = "DontConsBlanks"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)


            ' SortField1 through SortField3 are 100-character text. Each number lines up with a
            ' one-character SortOrder column further down.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SortField1"
            oUserFieldsMD.Description = "SortField1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SortField2"
            oUserFieldsMD.Description = "SortField2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SortField3"
            oUserFieldsMD.Description = "SortField3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' The SortOrder columns are single characters, so each can hold one character per row
            ' and nothing longer.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SortOrder1"
            oUserFieldsMD.Description = "SortOrder1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SortOrder2"
            oUserFieldsMD.Description = "SortOrder2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SortOrder3"
            oUserFieldsMD.Description = "SortOrder3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "SortOrder3"
            oUserFieldsMD.Description = "SortOrder3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' Five numbered filter groups follow, each made of the same four blocks in the same
            ' order. Each has a one-character FilterNotN, then FiltrFldNameN, FilterFromN and
            ' FilterToN as 100-character text. A new group would need all four blocks, keeping the
            ' FiltrFldName spelling.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterNot1"
            oUserFieldsMD.Description = "FilterNot1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FiltrFldName1"
            oUserFieldsMD.Description = "FiltrFldName1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' FilterFromN and FilterToN are text columns, so the table keeps their values exactly
            ' as entered. Any ordering or range meaning comes only from the code that reads them.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterFrom1"
            oUserFieldsMD.Description = "FilterFrom1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterTo1"
            oUserFieldsMD.Description = "FilterTo1"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' The second filter group repeats the first one's types and sizes with suffix 2.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterNot2"
            oUserFieldsMD.Description = "FilterNot2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FiltrFldName2"
            oUserFieldsMD.Description = "FiltrFldName2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterFrom2"
            oUserFieldsMD.Description = "FilterFrom2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterTo2"
            oUserFieldsMD.Description = "FilterTo2"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' Third filter group, with the same four-block layout as groups 1 and 2.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterNot3"
            oUserFieldsMD.Description = "FilterNot3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FiltrFldName3"
            oUserFieldsMD.Description = "FiltrFldName3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterFrom3"
            oUserFieldsMD.Description = "FilterFrom3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterTo3"
            oUserFieldsMD.Description = "FilterTo3"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' Fourth filter group, laid out exactly as the earlier ones.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterNot4"
            oUserFieldsMD.Description = "FilterNot4"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FiltrFldName4"
            oUserFieldsMD.Description = "FiltrFldName4"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterFrom4"
            oUserFieldsMD.Description = "FilterFrom4"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterTo4"
            oUserFieldsMD.Description = "FilterTo4"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            ' The fifth filter group is the last in this method. FilterNot5 is one character, like
            ' each FilterNot before it.
            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterNot5"
            oUserFieldsMD.Description = "FilterNot5"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FiltrFldName5"
            oUserFieldsMD.Description = "FiltrFldName5"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterFrom5"
            oUserFieldsMD.Description = "FilterFrom5"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            oCommon.AddUDF(oUserFieldsMD, sDescr)

            oUserFieldsMD = CType(GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.IUserFieldsMD)
            oUserFieldsMD.TableName = "@VALRABEX_DGWPARAM"
            oUserFieldsMD.Name = "FilterTo5"
            oUserFieldsMD.Description = "FilterTo5"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            ' This is the last field submitted. A new field belongs after this call and still
            ' inside the Try, so its exceptions reach the same handler and its block runs only
            ' when every earlier block has not thrown.
            oCommon.AddUDF(oUserFieldsMD, sDescr)

        Catch ex As Exception
            ' The exception is passed on with an empty second argument and True, and it is not
            ' rethrown. The caller therefore continues as if the method had finished, even when
            ' the table or some fields were never added.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

End Class
