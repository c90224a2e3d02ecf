' Prepares AvaTax database objects by running a fixed sequence: a status bar notice, the
' table-building methods, then CreateUDO steps interleaved with row checks.
Imports Avatax.DAL
Partial Public Class CreateUserTables
    ''' <summary>
    ''' Holds a CommonCreate instance that exists only while CreateTables runs; it is set to Nothing
    ''' at the end.
    ''' </summary>
    Dim oCommon As CommonCreate
    Public Sub CreateTables()
        oCommon = New CommonCreate()
        AvataxCommonBiz.SetStatusBarMessage("Avatax. Checking Database Objects", "warning", "CreateTables", False, False)
        'Add User Tables

#Region "Continue with UDT"
        AvaTaxSettings()
        AvaTaxSettingsLine1()
        AvaTaxSettingsLine2()
        AvaTaxSettingsLine3()
        AvaTaxSettingsLine4()
        AvaTaxEntityUseCode()
        AvaTaxLogMaster()
        AvaTaxLog1Lines()
        AvaTaxLog2Lines()

        AvaTaxDGWParameters()
        AvaTaxServiceLayerSettings()
        Dim oCreateAddonUDO As New CreateUDO
        oCreateAddonUDO.CreateAvaTaxSettings()
        oCreateAddonUDO.CreateAvaTaxServiceLayerSettings()
        oCreateAddonUDO.CheckUpdateAvaTaxSettingsUDO()
        oCreateAddonUDO.UpdateSettingsUDOChild2()
        oCreateAddonUDO.UpdateSettingsUDOChild3()
        ' These row checks come after the settings UDO steps and before the log and DGW parameter
        ' UDOs.
        AvaTaxSettings_CheckRow()
        AvaTaxServiceLayerSettings_CheckRow()
        oCreateAddonUDO.CreateAvaTaxLog()
        oCreateAddonUDO.CreateAvaTaxDGWParameters()
        oCommon = Nothing
#End Region

    End Sub
End Class
