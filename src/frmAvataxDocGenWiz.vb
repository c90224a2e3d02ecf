' Drives the opening and settings persistence of the document generation wizard form in the SAP
' Business One UI. MenuEvent either re-shows the already open wizard or, when none exists, builds
' it from its XML definition, seeds row 0 of the "dt" data table with defaults and fills its combo
' boxes and parameter set list. WinRegWriteSettings later reads that same row 0 of "dt" and hands
' every value, under a settings key, to WinRegWrite. Both methods find the form by the unique ID
' "VALRABEX_ATX_DGW", so they depend on that ID and on the column names of "dt" staying in step.
Imports Valrabex.AvataxLogic

Partial Public Class frmAvataxDocGenWiz

    Private gData As DocGenProcessModel
    Private gDataServiceLayer As DocGenProcessModelServiceLayer
    Private gCountTotalRows As Integer
    Private gCountActualRow As Integer
    Private gProcessThread As Threading.Thread

#Region "Events"

    ''' <summary>
    ''' Handles the menu click that opens the wizard; the existing form and a newly created one are
    ''' reached through the same form ID.
    ''' </summary>
    Public Sub MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)

        ' Work is done only in the after-action pass, so the before-action pass leaves BubbleEvent
        ' untouched.
        If pVal.BeforeAction = False Then
            Dim oForm As SAPbouiCOM.Form

            Try
                ' A user without the "AvataxDGW" permission gets a status bar error, and
                ' BubbleEvent is cleared so the menu action goes no further.
                If Data.CheckUserHasPermission("AvataxDGW") = False Then
                    HandleSAPB1.SBO_Application.StatusBar.SetText("You don't have authorization for this module", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    BubbleEvent = False
                    Exit Sub
                End If
                ' Forms.Item throws when no form with this ID is open, so the Catch below doubles
                ' as the creation path; when the form already exists it is only made visible
                ' again, keeping the user's current entries.
                oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
                oForm.Visible = True
            Catch ex As Exception
                Dim oDt As SAPbouiCOM.DataTable
                Dim oWizardForm As SAPbouiCOM.Form
                Try
                    ' After the XML form is loaded it is looked up by ID again; if it still can't
                    ' be found, the method returns without any message.
                    LoadXmlObject("VALRABEX_AvaTaxDocGenWizard")
                    Try
                        oWizardForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
                    Catch ex6 As Exception
                        Exit Sub
                    End Try

                    'Sets default values into fields
                    oDt = oWizardForm.DataSources.DataTables.Item("dt")
                    ' Row 0 must be added before SetValue can write to it; every default below and
                    ' every read in WinRegWriteSettings uses row 0.
                    oDt.Rows.Add(1)
                    oDt.SetValue("flag", 0, 2)
                    ' Now() carries the current time as well as the date into the three date
                    ' fields.
                    oDt.SetValue("postdate", 0, Now())
                    oDt.SetValue("deldate", 0, Now())
                    oDt.SetValue("docdate", 0, Now())
                    oDt.SetValue("consbp", 0, "N")
                    oDt.SetValue("chkAddCapt", 0, "Y")
                    oDt.SetValue("chkQtyZe", 0, "Y")
                    oDt.SetValue("chkUpdUDF", 0, "N")
                    oDt.SetValue("chkCloBas", 0, "Y")
                    oDt.SetValue("chkKeepDrf", 0, "N")
                    oDt.SetValue("chkCpAvF", 0, "N")

                    'Load ComboBoxes
                    ComboData.LoadTargetDocumentTypes(oWizardForm.Items.Item("cmbTarDoc").Specific, True)
                    ComboData.LoadSortCombos(oWizardForm.Items.Item("cmbSelSrt1").Specific, False)
                    ComboData.LoadSortCombos(oWizardForm.Items.Item("cmbSelSrt2").Specific, False)
                    ComboData.LoadSortCombos(oWizardForm.Items.Item("cmbSelSrt3").Specific, False)
                    ComboData.LoadDueDateModes(oWizardForm.Items.Item("cmbDelMod").Specific)
                    ComboData.LoadMarketingDocumentUDFs(oWizardForm.Items.Item("cmbBaseUdf").Specific, "B")
                    ComboData.LoadMarketingDocumentUDFs(oWizardForm.Items.Item("cmbBasUdf2").Specific, "B")
                    ComboData.LoadAdditionalExpenses(New List(Of SAPbouiCOM.ComboBox) From {oWizardForm.Items.Item("cmbTarFre").Specific,
                                                                                            oWizardForm.Items.Item("cmbTarFre2").Specific}, False)

                    ' The wizard starts on pane 1 in OK mode, and Back is disabled because there
                    ' is no earlier pane to return to.
                    oWizardForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    oWizardForm.PaneLevel = 1
                    oWizardForm.Items.Item("btnBack").Enabled = False

                    'Fill Data Combo Parameters Set
                    oWizardForm.DataSources.DataTables.Item("dtParaSet").ExecuteQuery(DbRes.GetString("DgwParametersSetFind").ToString())

                    oWizardForm.Visible = True


                Catch ex7 As Exception
                    ' An error in any setup step is logged, and the steps after it are skipped, so
                    ' the form can remain hidden or only partly set up.
                    Logger.Ex(ex7, "", True)
                End Try
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Collects the wizard's current settings from row 0 of "dt" and passes them to WinRegWrite as
    ''' one dictionary.
    ''' </summary>
    Private Sub WinRegWriteSettings()
        Dim oForm As SAPbouiCOM.Form
        Dim odt As SAPbouiCOM.DataTable
        Dim odic As Dictionary(Of String, Object)
        odic = New Dictionary(Of String, Object)
        Try
            oForm = HandleSAPB1.SBO_Application.Forms.Item("VALRABEX_ATX_DGW")
            odt = oForm.DataSources.DataTables.Item("dt")

            ' Each key is the storage name and the second argument is the "dt" column;
            ' Dictionary.Add throws on a repeated key, so any new setting needs a key not already
            ' used here.
            odic.Add("ConsolidateUdf", odt.GetValue("consudf", 0))
            odic.Add("ConsolidateUdf_BaseUdf", odt.GetValue("baseudf", 0))
            odic.Add("ConsolidateUdf_TargetFreight", odt.GetValue("tarfreight", 0))

            odic.Add("ConsolidateUdf2", odt.GetValue("consudf2", 0))
            odic.Add("ConsolidateUdf_BaseUdf2", odt.GetValue("baseudf2", 0))
            odic.Add("ConsolidateUdf_TargetFreight2", odt.GetValue("tarfreight2", 0))

            odic.Add("DueDateMode", odt.GetValue("delmode", 0))
            odic.Add("TargetDocument", odt.GetValue("tardoc", 0))
            odic.Add("ConsolidateBP", odt.GetValue("consbp", 0))
            odic.Add("ConsolidateDefault", odt.GetValue("consdef", 0))
            odic.Add("ConsolidateNumAtCard", odt.GetValue("consnac", 0))
            odic.Add("ConsolidateShipTo", odt.GetValue("consst", 0))

            odic.Add("chkDRAFT", odt.GetValue("chkDRAFT", 0))
            odic.Add("ChkSQ", odt.GetValue("chkSQ", 0))
            odic.Add("ChkSO", odt.GetValue("chkSO", 0))
            odic.Add("ChkDLV", odt.GetValue("chkDLV", 0))
            odic.Add("ChkARI", odt.GetValue("chkARI", 0))
            odic.Add("ChkPrinted", odt.GetValue("chkPrinted", 0))
            odic.Add("ChkTaxCode", odt.GetValue("chkTaxCode", 0))
            odic.Add("chkCloBas", odt.GetValue("chkCloBas", 0))
            odic.Add("chkKeepDrf", odt.GetValue("chkKeepDrf", 0))
            odic.Add("chkCpAvF", odt.GetValue("chkCpAvF", 0))

            odic.Add("ChkUpdUDF", odt.GetValue("chkUpdUDF", 0))

            odic.Add("PosDFrom", odt.GetValue("posDFrom", 0))
            odic.Add("PosDTo", odt.GetValue("posDTo", 0))
            odic.Add("DelDFrom", odt.GetValue("delDFrom", 0))
            odic.Add("DelDTo", odt.GetValue("delDTo", 0))

            odic.Add("posdom", odt.GetValue("posdom", 0))
            odic.Add("deldom", odt.GetValue("deldom", 0))

            odic.Add("ConsBy1", odt.GetValue("consby1", 0))
            odic.Add("ConsBy2", odt.GetValue("consby2", 0))
            odic.Add("ConsBy3", odt.GetValue("consby3", 0))
            odic.Add("ConsBy4", odt.GetValue("consby4", 0))

            odic.Add("noconsblank", odt.GetValue("noconsblank", 0))

            odic.Add("Sort1", odt.GetValue("sort1", 0))
            odic.Add("Sort2", odt.GetValue("sort2", 0))
            odic.Add("Sort3", odt.GetValue("sort3", 0))

            odic.Add("SelSrt1", odt.GetValue("selSrt1", 0))
            odic.Add("SelSrt2", odt.GetValue("selSrt2", 0))
            odic.Add("SelSrt3", odt.GetValue("selSrt3", 0))

            odic.Add("ChkNot1", odt.GetValue("chkNot1", 0))
            odic.Add("ChkNot2", odt.GetValue("chkNot2", 0))
            odic.Add("ChkNot3", odt.GetValue("chkNot3", 0))
            odic.Add("ChkNot4", odt.GetValue("chkNot4", 0))
            odic.Add("ChkNot5", odt.GetValue("chkNot5", 0))

            odic.Add("Field1", odt.GetValue("field1", 0))
            odic.Add("Field2", odt.GetValue("field2", 0))
            odic.Add("Field3", odt.GetValue("field3", 0))
            odic.Add("Field4", odt.GetValue("field4", 0))
            odic.Add("Field5", odt.GetValue("field5", 0))

            odic.Add("From1", odt.GetValue("from1", 0))
            odic.Add("From2", odt.GetValue("from2", 0))
            odic.Add("From3", odt.GetValue("from3", 0))
            odic.Add("From4", odt.GetValue("from4", 0))
            odic.Add("From5", odt.GetValue("from5", 0))

            odic.Add("To1", odt.GetValue("to1", 0))
            odic.Add("To2", odt.GetValue("to2", 0))
            odic.Add("To3", odt.GetValue("to3", 0))
            odic.Add("To4", odt.GetValue("to4", 0))
            odic.Add("To5", odt.GetValue("to5", 0))

            ' WinRegWrite is called only after every value has been read, so it receives the full
            ' set of keys.
            WinRegWrite(odic)
        Catch ex As Exception
            ' An exception from any GetValue, for example a renamed column, skips WinRegWrite
            ' entirely, so none of these settings are written on that call.
            Logger.Ex(ex, "", True)
        End Try
    End Sub

#End Region

End Class
