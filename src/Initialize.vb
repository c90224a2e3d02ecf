Option Compare Text

Imports System
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Valrabex
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Data
Imports System.Xml.XPath
Imports System.Security
Imports System.Threading

''' <summary>
''' Holds the add-on's start-up sequence: it connects to the running client, checks localization,
''' registers event filters, loads settings, creates database objects and adds the main menu.
''' </summary>
Public Class Initialize

#Region "events"

    ''' <summary>
    ''' Runs the start-up steps in a fixed order. SetApplication must come first because every later
    ''' step reads GlobalObjects.oCompany or HandleSAPB1.SBO_Application, which it assigns. Any
    ''' exception in a step skips the remaining steps and leaves GlobalObjects.oStarted unset.
    ''' </summary>
    Public Sub StartAddon()
        Try
            ' Uses the invariant culture for both the default culture of new threads and the
            ' current thread's culture. Number and date text is then formatted and parsed the same
            ' way whatever the user's regional settings are.
            Dim ci = Globalization.CultureInfo.InvariantCulture
            Globalization.CultureInfo.DefaultThreadCurrentCulture = ci
            Globalization.CultureInfo.DefaultThreadCurrentUICulture = ci
            Thread.CurrentThread.CurrentCulture = ci
            Thread.CurrentThread.CurrentUICulture = ci

            Me.SetApplication()

            ' Globals.Init receives the DI company and the UI application only after
            ' SetApplication has replaced oCompany with the client's own DI company.
            AvataxLogic.Globals.Init(GlobalObjects.oCompany, HandleSAPB1.SBO_Application)
            ' An unsupported localization stops here, before any filters, tables, fields or menus
            ' are created.
            If AvataxLogic.Globals.SapCompanyLocalization = AvataxLogic.Globals.CompanyLocalization.US_ARGN Then
                AvataxCommonBiz.SetStatusBarMessage(String.Format("AvaTax. Your SAP localization {0} is not supported", AvataxLogic.Globals.SapCompanyLocalization), "error", "StartAddon", False, False)
                System.Windows.Forms.Application.Exit()
                Exit Sub
            End If

            AvataxCommonBiz.SetStatusBarMessage("Starting AvaTax add-on...", "warning", "StartAddon", False, False)

            ' The choice of resource set depends on DbServerType, so it must run after
            ' SetApplication has connected oCompany.
            Me.SetDatabaseResource()
            Me.FilterEvents()

            Valrabex.AvataxLogic.AvataxSettings.Load()

            AvataxCommonBiz.SetStatusBarMessage("Starting AvaTax add-on. Checking database objects. Database type: " & GlobalObjects.oCompany.DbServerType.ToString(), "warning", "StartAddon", False, False)
            ' Tables are checked before user-defined fields, and both are checked before
            ' permissions and the menu are added.
            Dim oTables = New CreateUserTables()
            oTables.CreateTables()

            AvataxCommonBiz.SetStatusBarMessage("Starting AvaTax add-on. Checking user defined fields.", "warning", "StartAddon", False, False)
            Dim oudf = New CreateUDF()
            oudf.CreateUDFs()

            AvataxLogic.DBObjects.UserPermissionsCreate()
            Me.AddMainMenu()

            ' This flag is set only when every earlier step has completed without throwing.
            GlobalObjects.oStarted = True
            AvataxCommonBiz.SetStatusBarMessage("AvaTax add-on successfully started", "success", "StartAddon", False, True)

        Catch ex As Exception
            ' A failure at any step is logged and reported on the status bar. The add-on keeps
            ' running with oStarted still unset.
            Logger.Ex(ex, "", True)
            AvataxCommonBiz.SetStatusBarMessage("AvaTax add-on failed to start", "error", "StartAddon", False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the resource set that matches the connected server type: HANA servers get
    ''' "AvaTax.HANA" and every other server type gets "AvaTax.SQL", both from this assembly.
    ''' </summary>
    Private Sub SetDatabaseResource()
        If GlobalObjects.oCompany.DbServerType = BoDataServerTypes.dst_HANADB Then
            'get resource file for HANA
            GlobalObjects.DbRes = New System.Resources.ResourceManager("AvaTax.HANA", Me.GetType().Assembly)
        Else
            'get resource file for SQL
            GlobalObjects.DbRes = New System.Resources.ResourceManager("AvaTax.SQL", Me.GetType().Assembly)
        End If
    End Sub

    ''' <summary>
    ''' Attaches to the running client through the connection string passed as the second
    ''' command-line argument. It then takes the client's own DI company connection, so no separate
    ''' login is needed.
    ''' </summary>
    Private Sub SetApplication()
        Try
            Dim SboGuiApi As New SAPbouiCOM.SboGuiApi
            Dim sConnectionString As String
            ' A Company object is created up front so that the outer Catch can still call
            ' GetLastErrorDescription if a failure happens before the DI company is obtained.
            GlobalObjects.oCompany = New SAPbobsCOM.Company
            ' GetValue(1) throws if the process was started without a connection-string argument;
            ' the outer Catch then shows the message and exits.
            sConnectionString = System.Environment.GetCommandLineArgs.GetValue(1).ToString

            ' A failed Connect is reported and Application.Exit is requested, but execution then
            ' continues to GetApplication below.
            Try
                SboGuiApi.Connect(sConnectionString)
            Catch ex As Exception
                Logger.Ex(ex, "", True)
                MsgBox("Cannot connect to SAP Business One Application")
                System.Windows.Forms.Application.Exit()
            End Try

            ' -1 asks for the application tied to the connection string used in Connect.
            HandleSAPB1.SBO_Application = SboGuiApi.GetApplication(-1)
            GlobalObjects.oCompany.AddonIdentifier = "YOUR_ADDON_IDENTIFIER"

            ' Any connection held by the temporary Company is closed before the reference is
            ' replaced by the client's DI company.
            If GlobalObjects.oCompany.Connected Then GlobalObjects.oCompany.Disconnect()
            GlobalObjects.oCompany = HandleSAPB1.SBO_Application.Company.GetDICompany
            Logger.Log.Info(String.Format("SAP Company {0} Version {1}", GlobalObjects.oCompany.CompanyDB, GlobalObjects.oCompany.Version))
            Logger.Log.Info(String.Format("DB Server Type is {0}", GlobalObjects.oCompany.DbServerType.ToString))

        Catch ex As Exception
            Logger.Ex(ex, "", True)
            MsgBox("Cannot connect to SAP Business One Application. " & GlobalObjects.oCompany.GetLastErrorDescription)
            System.Windows.Forms.Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Registers which event types the client delivers to this add-on and for which form types.
    ''' Once SetFilter is called, an event type is delivered only for the forms listed under it, and
    ''' event types with no filter entry are not delivered. A form that needs a new event must be
    ''' added under that event type here.
    ''' </summary>
    Private Sub FilterEvents()
        Dim eventFilters As New EventFilters
        Dim eventFilter As EventFilter

        Try
            ' Item-pressed events are the widest list. They cover the add-on's own forms, several
            ' system form types and the numeric types annotated beside each entry.
            eventFilter = eventFilters.Add(BoEventTypes.et_ITEM_PRESSED)
            eventFilter.AddEx("62") ' SAP_CopyTo
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("134") ' SAP_CreateData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("140") ' SAP_RowAddDelete_InDt
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("180") ' SAP_EditReport
            eventFilter.AddEx("60090") ' USER_SHPGEXP
            eventFilter.AddEx("60091") ' USER_SHPGLST

            ' Both the positive and the negative ID of a form type are listed in several groups;
            ' each ID is matched separately.
            eventFilter.AddEx("65300") ' LINK_SALESPERSON
            eventFilter.AddEx("-65300") ' LINK_SALESPERSON
            eventFilter.AddEx("13000000") ' UDO Add-On Manager - Perm OFF
            eventFilter.AddEx("234234567") 'cancel intant ds_each 1 row
            eventFilter.AddEx("VALRABEX_ATX_CONN")
            eventFilter.AddEx("VALRABEX_ATX_SETT")
            eventFilter.AddEx("VALRABEX_ATX_SLSETT")
            eventFilter.AddEx("VALRABEX_ATX_VADD")
            eventFilter.AddEx("VALRABEX_ATX_BPBV")
            eventFilter.AddEx("VALRABEX_ATX_DGW")
            eventFilter.AddEx("VALRABEX_ATX_RCH")
            eventFilter.AddEx("VALRABEX_ATX_RCP")
            eventFilter.AddEx("VALRABEX_ATX_ECM_CERT")
            eventFilter.AddEx("VALRABEX_ATX_ECM_CUST")
            eventFilter.AddEx("VALRABEX_ATX_ECM_VWDT")
            eventFilter.AddEx("VALRABEX_ATX_ECM_REQ")
            eventFilter.AddEx("VALRABEX_ATX_ECM_NREQ")
            eventFilter.AddEx("VALRABEX_ATX_CFL")
            eventFilter.AddEx("65021")

            ' Menu clicks are filtered by menu UID rather than by form type, so only these two
            ' menu entries reach the add-on.
            eventFilter = eventFilters.Add(BoEventTypes.et_MENU_CLICK)
            eventFilter.AddEx("VALRABEX_AvaTaxMnConn")
            eventFilter.AddEx("VALRABEX_AvaTaxMnSett")

            ' Choose-from-list events are delivered for four of the add-on's own settings and data
            ' forms as well as the listed system form types.
            eventFilter = eventFilters.Add(BoEventTypes.et_CHOOSE_FROM_LIST)
            eventFilter.AddEx("VALRABEX_ATX_SETT")
            eventFilter.AddEx("VALRABEX_ATX_BPBV")
            eventFilter.AddEx("VALRABEX_ATX_DGW")
            eventFilter.AddEx("VALRABEX_ATX_RCP")
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("140") 'SAP_RowAddDelete_InDt
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("180") ' SAP_EditReport
            eventFilter.AddEx("60090") ' USER_SHPGEXP
            eventFilter.AddEx("60091") ' USER_SHPGLST
            eventFilter.AddEx("65300") 'Search/Filters
            eventFilter.AddEx("-65300") 'Search/Filters
            eventFilter.AddEx("234234567") 'cancel intant ds_each 1 row
            eventFilter.AddEx("VALRABEX_ATX_ECM_CERT")
            eventFilter.AddEx("VALRABEX_ATX_ECM_CUST")
            eventFilter.AddEx("VALRABEX_ATX_ECM_NREQ")

            ' Only this group lists "VALRABEX_ATX_Cert"; it is registered for data-add events
            ' alone.
            eventFilter = eventFilters.Add(BoEventTypes.et_FORM_DATA_ADD)
            eventFilter.AddEx("VALRABEX_ATX_Cert")
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("60090") ' USER_SHPGEXP
            eventFilter.AddEx("60091") ' USER_SHPGLST
            eventFilter.AddEx("65300") 'Search/Filters
            eventFilter.AddEx("-65300") 'Search/Filters
            eventFilter.AddEx("234234567") 'cancel intant ds_each 1 row

            eventFilter = eventFilters.Add(BoEventTypes.et_FORM_DATA_UPDATE)
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("60090") ' USER_SHPGEXP
            eventFilter.AddEx("60091") ' USER_SHPGLST
            eventFilter.AddEx("65300") 'Search/Filters
            eventFilter.AddEx("234234567") 'cancel intant ds_each 1 row
            eventFilter.AddEx("VALRABEX_ATX_CONN")
            eventFilter.AddEx("VALRABEX_ATX_SLSETT")

            eventFilter = eventFilters.Add(BoEventTypes.et_FORM_DATA_LOAD)
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("140") 'rowadddelete
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("234234567") 'cancel intant ds_each 1 row

            ' Form-load events are registered for "3007" and for system form types, but for none
            ' of the VALRABEX forms.
            eventFilter = eventFilters.Add(BoEventTypes.et_FORM_LOAD)
            eventFilter.AddEx("62") ' SAP_CopyTo
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("134") ' SAP_CreateData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("140") ' SAP_RowAddDelete_InDt
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("180") ' SAP_EditReport
            eventFilter.AddEx("60090") ' USER_SHPGEXP
            eventFilter.AddEx("60091") ' USER_SHPGLST
            eventFilter.AddEx("65300") 'Search/Filters
            eventFilter.AddEx("-65300") 'Search/Filters
            eventFilter.AddEx("13000000") ' UDO Add-On Manager - Perm OFF
            eventFilter.AddEx("65021")
            eventFilter.AddEx("234234567") 'cancel intant ds_each 1 row
            eventFilter.AddEx("3007") ' SAP_Toolbar button matrix adding

            ' Form type "3007" is registered for print-layout-key, resize, load and unload events.
            eventFilter = eventFilters.Add(BoEventTypes.et_PRINT_LAYOUT_KEY)
            eventFilter.AddEx("3007") ' SAP_Toolbar button matrix adding

            eventFilter = eventFilters.Add(BoEventTypes.et_FORM_RESIZE)
            eventFilter.AddEx("3007") ' SAP_Toolbar button matrix adding

            ' Key-down events are registered for each ID in both its positive and negative form.
            eventFilter = eventFilters.Add(BoEventTypes.et_KEY_DOWN)
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("-133") 'SAP_FindData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("-139") 'SAP_BoDelete
            eventFilter.AddEx("140") ' SAP_RowAddDelete_InDt
            eventFilter.AddEx("-140") ' SAP_RowAddDelete_InDt
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("-149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("-179") ' SAP_FindReport
            eventFilter.AddEx("180") ' SAP_EditReport
            eventFilter.AddEx("-180") ' SAP_EditReport
            eventFilter.AddEx("60090") ' USER_SHPGEXP
            eventFilter.AddEx("-60090") ' USER_SHPGEXP
            eventFilter.AddEx("60091") ' USER_SHPGLST
            eventFilter.AddEx("-60091") ' USER_SHPGLST
            eventFilter.AddEx("65300") 'Search/Filters
            eventFilter.AddEx("-65300") 'Search/Filters
            eventFilter.AddEx("234234567") 'cancel intant ds_each 1 row
            eventFilter.AddEx("-234234567")

            eventFilter = eventFilters.Add(BoEventTypes.et_VALIDATE)
            eventFilter.AddEx("VALRABEX_ATX_DGW")
            eventFilter.AddEx("133") ' SAP_FindData
            eventFilter.AddEx("134") ' SAP_CreateData
            eventFilter.AddEx("139") ' SAP_BoDelete
            eventFilter.AddEx("140") ' SAP_RowAddDelete_InDt
            eventFilter.AddEx("149") ' SAP_Report_Matrix
            eventFilter.AddEx("179") ' SAP_FindReport
            eventFilter.AddEx("180") ' SAP_EditReport
            eventFilter.AddEx("60090") ' USER_SHPGEXP
            eventFilter.AddEx("60091") ' USER_SHPGLST
            eventFilter.AddEx("65300") 'Search/Filters

            ' Close events are delivered only for these three add-on forms.
            eventFilter = eventFilters.Add(BoEventTypes.et_FORM_CLOSE)
            eventFilter.AddEx("VALRABEX_ATX_BPBV") ' Business Partner Bank Validation
            eventFilter.AddEx("VALRABEX_ATX_DGW") 'form DataGateway
            eventFilter.AddEx("VALRABEX_ATX_CFL")

            eventFilter = eventFilters.Add(BoEventTypes.et_MATRIX_LINK_PRESSED)
            eventFilter.AddEx("VALRABEX_ATX_DGW") ' Data Gateway
            eventFilter.AddEx("VALRABEX_ATX_RCH") ' Reconciliation
            eventFilter.AddEx("VALRABEX_ATX_RCP") ' RC Config
            eventFilter.AddEx("VALRABEX_ATX_ECM_CERT") ' ECM:Add Modify Certificate
            eventFilter.AddEx("VALRABEX_ATX_ECM_CUST") ' ECM:Add Modify Customer Add New

            ' Combo-select events are delivered only for these four add-on forms.
            eventFilter = eventFilters.Add(BoEventTypes.et_COMBO_SELECT)
            eventFilter.AddEx("VALRABEX_ATX_CONN")
            eventFilter.AddEx("VALRABEX_ATX_SETT")
            eventFilter.AddEx("VALRABEX_ATX_DGW")
            eventFilter.AddEx("VALRABEX_ATX_ECM_NREQ")

            eventFilter = eventFilters.Add(BoEventTypes.et_FORM_UNLOAD)
            eventFilter.AddEx("3007")

            ' The filters take effect only with this call, so every Add above must come before it.
            ' An exception anywhere in the list is logged and skips this call.
            HandleSAPB1.SBO_Application.SetFilter(eventFilters)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Converts date text to a Date using the company's date format through
    ''' SBObob.Format_StringToDate. An empty string gives the current date and time. If the
    ''' conversion throws, the error is logged and the function returns the default Date value.
    ''' </summary>
    Private Function Util_ToSystemDateNew(ByRef aCompany As SAPbobsCOM.Company, ByVal pVal As String) As Date
        Try
            Dim rs As SAPbobsCOM.Recordset
            Dim sboBob As SAPbobsCOM.SBObob
            sboBob = aCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
            rs = aCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' When pVal is not empty, the recordset created above is released before the variable
            ' is given the recordset returned by Format_StringToDate.
            If pVal <> "" Then
                GlobalFunctions.Util_ReleaseObject(rs)
                rs = sboBob.Format_StringToDate(pVal)
                ' The converted date is read from the first field of the returned recordset.
                Util_ToSystemDateNew = CDate(rs.Fields.Item(0).Value)
            Else
                ' Now() includes the time of day. For example, an empty pVal yields today's date
                ' with the current clock time rather than midnight.
                Util_ToSystemDateNew = Now()
            End If

            ' Both COM objects are released explicitly once the value has been read; this step is
            ' skipped if an earlier line throws.
            GlobalFunctions.Util_ReleaseObject(rs)
            GlobalFunctions.Util_ReleaseObject(sboBob)
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Function

#End Region

#Region "menus"

    ''' <summary>
    ''' Loads the main menu from the XML object named "VALRABEX_AvaTaxMenu", then sets its icon.
    ''' </summary>
    Public Sub AddMainMenu()
        Try
            ' The icon file is expected in the application's install directory next to the
            ' executable.
            Dim img = My.Application.Info.DirectoryPath & "\" & "VALRABEX.AvaTaxIcon.png"
            GlobalFunctions.LoadXmlObject("VALRABEX_AvaTaxMenu")
            ' Menus.Item throws if the load above did not create a menu with this UID. The
            ' exception is logged, and the menu, if present, keeps no image.
            HandleSAPB1.SBO_Application.Menus.Item("VALRABEX_AvaTaxMenu").Image = img
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads an XML batch-action file from the application directory and applies it to the client.
    ''' </summary>
    Private Sub Util_LoadXMLMenu(ByRef FileName As String)
        Try
            Dim Doc As XmlDocument
            Doc = New XmlDocument()
            Doc.Load(My.Application.Info.DirectoryPath & "\" & FileName)
            ' LoadBatchActions takes the XML as a string, so the whole document is passed as
            ' OuterXml.
            HandleSAPB1.SBO_Application.LoadBatchActions(Doc.OuterXml)
            ' The batch results are requested, but the returned value is not used. Load or batch
            ' errors that throw are logged.
            HandleSAPB1.SBO_Application.GetLastBatchResults()
        Catch ex As Exception
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#End Region

End Class
