' Builds user-defined tables and their fields in the company database through the DI API metadata
' objects, then seeds the rows those tables need. Each table routine calls CreateTable first and
' adds fields through oCommon.AddUDF only when it returns True, tagging every field with the
' routine's category string. The two CheckRow routines count rows with a query template from DbRes
' and, when a table is empty, add a header row with Code "1" through the General Service of the
' same name. The entity-use-code table is filled from a fixed list of letter codes, and codes
' already present are skipped. Errors are logged and swallowed, so one failing step does not stop
' the caller from running the next. Option Compare Text makes string comparisons in this file
' case-insensitive.
Option Compare Text
Partial Public Class CreateUserTables


#Region "Create DataBase Structure"

    ''' <summary>
    ''' Creates the expense lines table and its three fields; when CreateTable returns False (add
    ''' failed or exception), the method exits before touching any field.
    ''' </summary>
    Private Sub AvaTaxSettingsLine1()
        Try
            ' A master-data-lines table holds child rows of a master-data UDO (Code, LineId), so each
            ' row is one line under the settings header "1".
            If Not CreateTable("VALRABEX_ATX_SET1", "AvaTax Addon Settings L1", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines) Then Exit Sub

            ' A single variable is reused, but each field gets a fresh UserFieldsMD from
            ' GetBusinessObject, so no property set for one field carries over to the next.
            Dim oUserFieldMd As SAPbobsCOM.UserFieldsMD
            ' Passed to AddUDF with every field of this table, so all three share one category.
            Dim tCategory As String = "Avatax Expenses"

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            ' Field metadata names the table with its "@" prefix, while CreateTable was given the
            ' bare name; user tables are stored under the "@" form.
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET1"
            oUserFieldMd.Name = "Expns"
            oUserFieldMd.Description = "ExpenseCode"
            ' No Size is set for this numeric field, so the metadata object's default size
            ' applies.
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET1"
            oUserFieldMd.Name = "Name"
            oUserFieldMd.Description = "ExpenseName"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 20
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET1"
            oUserFieldMd.Name = "Use"
            oUserFieldMd.Description = "Use to calculate"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' A one-character alpha field, used as a single-letter flag.
            oUserFieldMd.Size = 1
            oCommon.AddUDF(oUserFieldMd, tCategory)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the series lines table with five fields, following the same exit-on-failure rule as
    ''' the other table routines.
    ''' </summary>
    Private Sub AvaTaxSettingsLine2()
        Try
            If Not CreateTable("VALRABEX_ATX_SET2", "AvaTax Addon Settings L2", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines) Then Exit Sub

            Dim oUserFieldMd As SAPbobsCOM.UserFieldsMD
            ' The same category string is used by AvaTaxSettingsLine3, so the fields of both
            ' tables are grouped together.
            Dim tCategory As String = "Avatax Series"

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET2"
            oUserFieldMd.Name = "Series"
            oUserFieldMd.Description = "Series"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET2"
            oUserFieldMd.Name = "SeriesNa"
            oUserFieldMd.Description = "SeriesNa"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 20
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET2"
            oUserFieldMd.Name = "ObjCode"
            oUserFieldMd.Description = "ObjCode"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 20
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET2"
            oUserFieldMd.Name = "ObjName"
            oUserFieldMd.Description = "ObjName"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 20
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET2"
            oUserFieldMd.Name = "Calc"
            oUserFieldMd.Description = "Calc"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 1
            oCommon.AddUDF(oUserFieldMd, tCategory)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the third lines table, holding country and state codes plus a name and a
    ''' one-character flag.
    ''' </summary>
    Private Sub AvaTaxSettingsLine3()
        Try
            If Not CreateTable("VALRABEX_ATX_SET3", "AvaTax Addon Settings L3", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines) Then Exit Sub

            Dim oUserFieldMd As SAPbobsCOM.UserFieldsMD
            Dim tCategory As String = "Avatax Series"

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET3"
            oUserFieldMd.Name = "CtryC"
            oUserFieldMd.Description = "CountryCode"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Country and state codes are capped at three characters each; longer values will not
            ' fit the column.
            oUserFieldMd.Size = 3
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET3"
            oUserFieldMd.Name = "StatC"
            oUserFieldMd.Description = "StateCode"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 3
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET3"
            oUserFieldMd.Name = "Name"
            oUserFieldMd.Description = "ObjCode"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' This field allows 100 characters, five times the 20 used for the name-like fields in
            ' the other lines tables.
            oUserFieldMd.Size = 100
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET3"
            oUserFieldMd.Name = "Calc"
            oUserFieldMd.Description = "Calc"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 1
            oCommon.AddUDF(oUserFieldMd, tCategory)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the branches lines table, which pairs a numeric branch id with its name and an
    ''' expense name.
    ''' </summary>
    Private Sub AvaTaxSettingsLine4()
        Try
            If Not CreateTable("VALRABEX_ATX_SET4", "AvaTax Settings Branches", SAPbobsCOM.BoUTBTableType.bott_MasterDataLines) Then Exit Sub

            Dim oUserFieldMd As SAPbobsCOM.UserFieldsMD
            Dim tCategory As String = "Avatax Branches"

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET4"
            oUserFieldMd.Name = "BPLId"
            oUserFieldMd.Description = "Branch Id"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET4"
            oUserFieldMd.Name = "BPLName"
            oUserFieldMd.Description = "Branch Name"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 100
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SET4"
            oUserFieldMd.Name = "ExpnsName"
            oUserFieldMd.Description = "Expense Name"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 20
            oCommon.AddUDF(oUserFieldMd, tCategory)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

#Region "AvaTaxService Layer Settings"

    ''' <summary>
    ''' Unlike the lines tables, this one is created as a document-type table, and its four fields
    ''' are added only if creation succeeds.
    ''' </summary>
    Private Sub AvaTaxServiceLayerSettings()
        Try
            If Not CreateTable("VALRABEX_ATX_SLSETT", "AvaTax ServiceLayer Settings", SAPbobsCOM.BoUTBTableType.bott_Document) Then Exit Sub

            Dim oUserFieldMd As SAPbobsCOM.UserFieldsMD
            Dim tCategory As String = "Avatax Service Layer Settings"

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SLSETT"
            oUserFieldMd.Name = "Enabled"
            oUserFieldMd.Description = "Enabled"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 1
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SLSETT"
            oUserFieldMd.Name = "URI"
            oUserFieldMd.Description = "URI"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 254 is the largest size a regular alpha field accepts.
            oUserFieldMd.Size = 254
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SLSETT"
            oUserFieldMd.Name = "UserName"
            oUserFieldMd.Description = "UserName"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 50
            oCommon.AddUDF(oUserFieldMd, tCategory)

            oUserFieldMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldMd.TableName = "@VALRABEX_ATX_SLSETT"
            oUserFieldMd.Name = "Password"
            oUserFieldMd.Description = "Password"
            oUserFieldMd.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldMd.Size = 50
            oCommon.AddUDF(oUserFieldMd, tCategory)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Guarantees the service-layer settings table has at least one row: when the count query
    ''' returns zero, AvaTaxServiceLayerSettings_AddRow inserts the header row.
    ''' </summary>
    Private Sub AvaTaxServiceLayerSettings_CheckRow()
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset
            Dim sQuery As String

            oRecordSet = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The DbRes template has a {0} placeholder that receives the "@"-prefixed table name,
            ' making the query database-specific text kept outside the code.
            sQuery = String.Format(GlobalObjects.DbRes.GetString("MasterDataUDOCountRow"), "@VALRABEX_ATX_SLSETT")

            oRecordSet.DoQuery(sQuery)

            ' The first column of the result holds the row count; any count of one or more leaves
            ' the table as it is.
            If oRecordSet.Fields.Item(0).Value < 1 Then

                AvaTaxServiceLayerSettings_AddRow()

            End If

            Util_ReleaseObject(oRecordSet)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the single header row through the General Service; the three objects are declared
    ''' outside the Try so the Finally block can release whichever were obtained.
    ''' </summary>
    Private Sub AvaTaxServiceLayerSettings_AddRow()

        Dim oGeneralService As SAPbobsCOM.GeneralService = Nothing
        Dim oGeneralData As SAPbobsCOM.GeneralData = Nothing
        Dim oCompanyService As SAPbobsCOM.CompanyService = Nothing

        Try
            oCompanyService = GlobalObjects.oCompany.GetCompanyService()

            ' The General Service is looked up by the same name as the table, without the "@"
            ' prefix.
            oGeneralService = oCompanyService.GetGeneralService("VALRABEX_ATX_SLSETT")
            oGeneralData = oGeneralService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)


            'Pk
            oGeneralData.SetProperty("Code", "1")
            ' Code and Name are both "1", matching the one header row the lines tables hang under.
            oGeneralData.SetProperty("Name", "1")

            ' A failed Add, for example a duplicate Code, is logged here and does not reach the
            ' outer handler, so the method still finishes normally and releases its objects.
            Try
                oGeneralService.Add(oGeneralData)
            Catch ex As Exception
                'already exists
                Logger.Ex(ex)
            End Try

        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            ' Release is attempted for all three objects even if only some were created, since
            ' each starts as Nothing.
            Util_ReleaseObject(oGeneralService)
            Util_ReleaseObject(oCompanyService)
            Util_ReleaseObject(oGeneralData)
        End Try
    End Sub
#End Region


#Region "Avatax Settings"
    ''' <summary>
    ''' Same check-and-insert pattern as the service-layer settings, applied to the main settings
    ''' table: zero rows leads to AvaTaxSettings_AddRow.
    ''' </summary>
    Private Sub AvaTaxSettings_CheckRow()
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset
            Dim sQuery As String

            oRecordSet = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            sQuery = String.Format(GlobalObjects.DbRes.GetString("MasterDataUDOCountRow"), "@VALRABEX_ATX_SETT")

            oRecordSet.DoQuery(sQuery)

            If oRecordSet.Fields.Item(0).Value < 1 Then

                AvaTaxSettings_AddRow()

            End If

            Util_ReleaseObject(oRecordSet)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the header row with Code "1" to the main settings table through its General Service,
    ''' logging rather than raising a failed insert.
    ''' </summary>
    Private Sub AvaTaxSettings_AddRow()

        Dim oGeneralService As SAPbobsCOM.GeneralService = Nothing
        Dim oGeneralData As SAPbobsCOM.GeneralData = Nothing
        Dim oCompanyService As SAPbobsCOM.CompanyService = Nothing

        Try
            oCompanyService = GlobalObjects.oCompany.GetCompanyService()

            oGeneralService = oCompanyService.GetGeneralService("VALRABEX_ATX_SETT")
            oGeneralData = oGeneralService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)


            'Pk
            oGeneralData.SetProperty("Code", "1")
            oGeneralData.SetProperty("Name", "1")

            Try
                oGeneralService.Add(oGeneralData)
            Catch ex As Exception
                'already exists
                Logger.Ex(ex)
            End Try


        Catch ex As Exception
            Logger.Ex(ex)
        Finally
            Util_ReleaseObject(oGeneralService)
            Util_ReleaseObject(oCompanyService)
            Util_ReleaseObject(oGeneralData)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' Returns True when the table already exists or was added, and False when Add fails; for
    ''' example, with "VALRABEX_ATX_EUC" absent and Add returning 0 the result is True, while a
    ''' non-zero Add code is logged and gives False.
    ''' </summary>
    Private Function CreateTable(pName As String, pDesc As String, pType As SAPbobsCOM.BoUTBTableType) As Boolean
        Try

            Dim oUserTableMd As SAPbobsCOM.UserTablesMD
            Dim lRetCode As Integer
            oUserTableMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            Util_ReleaseObject(oUserTableMd)

            ' A fresh metadata object is fetched for the lookup and the possible add.
            oUserTableMd = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            ' If the table not exists
            If Not oUserTableMd.GetByKey(pName) Then
                oUserTableMd.TableName = pName
                oUserTableMd.TableDescription = pDesc
                oUserTableMd.TableType = pType

                ' Add returns 0 on success; any other value means the company's last error code
                ' and description explain the failure.
                lRetCode = oUserTableMd.Add()

                ' check if the table add state
                If lRetCode <> 0 Then
                    Logger.ErrorMsg("Create Table " & pName & " - " & GlobalObjects.oCompany.GetLastErrorCode() & " - " & GlobalObjects.oCompany.GetLastErrorDescription())
                    CreateTable = False
                Else
                    CreateTable = True
                End If
            Else
                CreateTable = True
            End If
            Util_ReleaseObject(oUserTableMd)

        Catch ex As Exception
            ' On an exception the return value is never assigned, so the function yields the
            ' Boolean default False and the caller skips its fields.
            Logger.Ex(ex)
        End Try
    End Function

#End Region

#Region "Entity use Code"

    ''' <summary>
    ''' Creates a no-object table, which has only Code and Name columns, then seeds its default
    ''' codes.
    ''' </summary>
    Private Sub AvaTaxEntityUseCode()
        Try
            If Not CreateTable("VALRABEX_ATX_EUC", "Avatax Entity Use Code", SAPbobsCOM.BoUTBTableType.bott_NoObject) Then Exit Sub
            ' Runs whenever CreateTable returns True, including when the table already existed;
            ' existing codes are skipped, so reruns add no duplicates.
            AvaTaxEntityUseCodeAddDefaults()
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds twelve code/name pairs, letters A through L, and hands them to AddBasicUDTData in
    ''' that order.
    ''' </summary>
    Private Sub AvaTaxEntityUseCodeAddDefaults()
        Dim oBasicUDTVO As BasicUDTVO
        Dim lstBasicUDTVO As New List(Of BasicUDTVO)

        Try

            oBasicUDTVO = New BasicUDTVO("A", "Federal Government")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("B", "State or Local Government")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("C", "Tribal Government")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("D", "Foreign Diplomat")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("E", "Charitable Organization")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("F", "Religious or Education Org")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("G", "Resale")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("H", "Agricultural Production")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("I", "Industrial Production/Manu")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("J", "Direct Pay Permit")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("K", "Direct Mail")
            lstBasicUDTVO.Add(oBasicUDTVO)

            oBasicUDTVO = New BasicUDTVO("L", "Other")
            lstBasicUDTVO.Add(oBasicUDTVO)

            ' The table name is passed without the "@" prefix, as UserTables.Item expects.
            AddBasicUDTData("VALRABEX_ATX_EUC", lstBasicUDTVO)

        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts each pair whose Code is not yet in the table, reusing one UserTable object for every
    ''' lookup and insert.
    ''' </summary>
    Private Sub AddBasicUDTData(pUserTable As String, pData As List(Of BasicUDTVO))
        Dim oUserTable As SAPbobsCOM.UserTable = Nothing
        Dim iRow As Integer

        Try
            oUserTable = GlobalObjects.oCompany.UserTables.Item(pUserTable)
            For iRow = 0 To pData.Count - 1
                ' If the key not exists
                If Not oUserTable.GetByKey(pData(iRow).Code) Then
                    oUserTable.Code = pData(iRow).Code
                    oUserTable.Name = pData(iRow).Name
                    ' A failed Add is logged with the table, the code and the company's last
                    ' error, and the loop moves on to the next pair.
                    If oUserTable.Add() <> 0 Then Logger.ErrorMsg("AddBasicUDTData " & pUserTable & " " & pData(iRow).Code & " - " & GlobalObjects.oCompany.GetLastErrorCode() & " - " & GlobalObjects.oCompany.GetLastErrorDescription())
                End If
            Next

        Catch ex As Exception
            ' An exception ends the loop, so pairs after the failing one are not inserted in this
            ' run.
            Logger.Ex(ex)
        Finally
            ' Runs even after an exception, releasing the UserTable object obtained before the
            ' loop.
            Util_ReleaseObject(oUserTable)
        End Try

    End Sub

#End Region

End Class
