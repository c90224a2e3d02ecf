' Registers SAP Business One user-defined objects through the DI API UserObjectsMD metadata
' object, with one public method per object. Each Create method asks CheckUDO whether the code is
' already registered and exits if it is. Otherwise it fills a new UserObjectsMD with code, name,
' main table, master-data type, capability flags and any child tables, then hands it to AddUDO,
' which calls Add, logs the company's last error on a nonzero result and releases the COM object.
' CheckUpdateAvaTaxSettingsUDO patches an existing settings object in place. Exceptions in the
' public methods and in AddUDO go to Logger.Ex and are not rethrown.
Option Compare Text

Imports System.Exception
Imports SAPbobsCOM

Partial Public Class CreateUserTables

    Partial Private Class CreateUDO

#Region "Nested class for all UDO addition"

#Region "AvaTaxSettings"
        Public Sub CreateAvaTaxSettings()
            Try
                ' The early exit lets this run on every start without re-adding the object.
                ' CheckUDO also returns True when the metadata object cannot be obtained, so
                ' creation is skipped in that case too.
                If CheckUDO("VALRABEX_ATX_SETT") = True Then Exit Sub

                Dim oUDO As UserObjectsMD
                oUDO = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                oUDO.Code = "VALRABEX_ATX_SETT"
                oUDO.Name = "AvaTaxSettings"
                oUDO.TableName = "VALRABEX_ATX_SETT"
                ' Master data objects are keyed by Code. Of the capability flags, only Find is
                ' enabled here; delete, cancel, close, log, year transfer and the default form are
                ' all off.
                oUDO.ObjectType = BoUDOObjType.boud_MasterData
                oUDO.CanCancel = BoYesNoEnum.tNO
                oUDO.CanClose = BoYesNoEnum.tNO
                oUDO.CanCreateDefaultForm = BoYesNoEnum.tNO
                oUDO.CanDelete = BoYesNoEnum.tNO
                oUDO.CanFind = BoYesNoEnum.tYES
                oUDO.CanLog = BoYesNoEnum.tNO
                oUDO.CanYearTransfer = BoYesNoEnum.tNO

                ' Child rows are filled by naming the current row and then calling Add to move to
                ' a fresh row. The last name, SET4, has no Add after it, so the four names fill
                ' four rows.
                oUDO.ChildTables.TableName = "VALRABEX_ATX_SET1"
                oUDO.ChildTables.Add()
                oUDO.ChildTables.TableName = "VALRABEX_ATX_SET2"
                oUDO.ChildTables.Add()
                oUDO.ChildTables.TableName = "VALRABEX_ATX_SET3"
                oUDO.ChildTables.Add()
                oUDO.ChildTables.TableName = "VALRABEX_ATX_SET4"
                AddUDO(oUDO, "CreateAvaTaxSettings")
            Catch ex As System.Exception
                Logger.Ex(ex, "", True)
            End Try
        End Sub
#End Region

#Region "AvaTaxServiceLayerSettings"
        Public Sub CreateAvaTaxServiceLayerSettings()
            Try
                If CheckUDO("VALRABEX_ATX_SLSETT") = True Then Exit Sub

                Dim oUDO As UserObjectsMD
                oUDO = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                oUDO.Code = "VALRABEX_ATX_SLSETT"
                oUDO.Name = "AvaTax Service Layer Settings"
                oUDO.TableName = "VALRABEX_ATX_SLSETT"
                oUDO.ObjectType = BoUDOObjType.boud_MasterData
                oUDO.CanCancel = BoYesNoEnum.tNO
                oUDO.CanClose = BoYesNoEnum.tNO
                oUDO.CanCreateDefaultForm = BoYesNoEnum.tNO
                oUDO.CanDelete = BoYesNoEnum.tNO
                oUDO.CanFind = BoYesNoEnum.tYES
                oUDO.CanLog = BoYesNoEnum.tNO
                oUDO.CanYearTransfer = BoYesNoEnum.tNO
                ' No child tables are set, so the object consists of its header table alone.
                AddUDO(oUDO, "CreateAvaTaxServiceLayerSettings")
            Catch ex As System.Exception
                Logger.Ex(ex, "", True)
            End Try
        End Sub

#End Region

#Region "CheckUpdateAvaTaxSettingsUDO"
        ''' <summary>
        ''' Brings existing databases up to date. If the settings object is registered but lacks
        ''' VALRABEX_ATX_SET4, that child table is appended. Nothing happens when the object is not
        ''' registered.
        ''' </summary>
        Public Sub CheckUpdateAvaTaxSettingsUDO()
            Dim oUDO As UserObjectsMD = Nothing

            Try
                oUDO = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                Dim bfound As Boolean = False

                ' GetByKey loads the registered definition and returns False when the code is
                ' absent, in which case nothing is changed.
                If (oUDO.GetByKey("VALRABEX_ATX_SETT")) Then
                    ' Every row is scanned without breaking out early, so bfound is True if any
                    ' row names SET4.
                    For x As Integer = 0 To oUDO.ChildTables.Count - 1
                        oUDO.ChildTables.SetCurrentLine(x)
                        If (oUDO.ChildTables.TableName = "VALRABEX_ATX_SET4") Then
                            bfound = True
                        End If
                    Next

                    If (bfound = False) Then
                        ' On a loaded definition the rows are already filled, so Add comes before
                        ' naming the new row. This is the reverse of the creation order used
                        ' above.
                        oUDO.ChildTables.Add()
                        oUDO.ChildTables.TableName = "VALRABEX_ATX_SET4"
                        ' Update writes the amended definition back. A nonzero result is logged
                        ' with the company's last error code and description and is not raised.
                        If oUDO.Update() <> 0 Then Logger.ErrorMsg("CheckUpdateAvaTaxSettingsUDO - " & GlobalObjects.oCompany.GetLastErrorCode() & " - " & GlobalObjects.oCompany.GetLastErrorDescription())
                    End If
                End If
            Catch ex As System.Exception
                Logger.Ex(ex, "", True)
            Finally
                ' Runs whether the object was found, updated or threw, so the COM object is
                ' released on every path.
                GlobalFunctions.Util_ReleaseObject(oUDO)
            End Try

        End Sub
#End Region

#Region "AvaTaxLog"
        ''' <summary>
        ''' VALRABEX_ATX_LOG2 is the lines table built by AvaTaxLog2Lines, so that table has to
        ''' exist before this object is added.
        ''' </summary>
        Public Sub CreateAvaTaxLog()
            Try
                If CheckUDO("VALRABEX_ATX_LOG") = True Then Exit Sub

                Dim oUDO As UserObjectsMD
                oUDO = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                oUDO.Code = "VALRABEX_ATX_LOG"
                oUDO.Name = "AvaTaxLog"
                oUDO.TableName = "VALRABEX_ATX_LOG"
                oUDO.ObjectType = BoUDOObjType.boud_MasterData
                oUDO.CanCancel = BoYesNoEnum.tNO
                oUDO.CanClose = BoYesNoEnum.tNO
                oUDO.CanCreateDefaultForm = BoYesNoEnum.tNO
                oUDO.CanDelete = BoYesNoEnum.tNO
                oUDO.CanFind = BoYesNoEnum.tYES
                oUDO.CanLog = BoYesNoEnum.tNO
                oUDO.CanYearTransfer = BoYesNoEnum.tNO

                ' The log object gets two child tables, LOG1 and LOG2, filled with the same
                ' name-then-Add pattern.
                oUDO.ChildTables.TableName = "VALRABEX_ATX_LOG1"
                oUDO.ChildTables.Add()
                oUDO.ChildTables.TableName = "VALRABEX_ATX_LOG2"
                AddUDO(oUDO, "CreateAvaTaxLog")
            Catch ex As System.Exception
                Logger.Ex(ex, "", True)
            End Try
        End Sub
#End Region

#Region "AvaTaxMessage"
        Public Sub CreateAvaTaxMessage()
            Try
                If CheckUDO("VALRABEX_ATX_MSGLOG") = True Then Exit Sub

                Dim oUDO As UserObjectsMD
                oUDO = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                oUDO.Code = "VALRABEX_ATX_MSGLOG"
                oUDO.Name = "AvaTaxMessage"
                oUDO.TableName = "VALRABEX_ATX_MSGLOG"
                oUDO.ObjectType = BoUDOObjType.boud_MasterData
                oUDO.CanCancel = BoYesNoEnum.tNO
                oUDO.CanClose = BoYesNoEnum.tNO
                oUDO.CanCreateDefaultForm = BoYesNoEnum.tNO
                ' Unlike the settings objects, message records may be deleted.
                oUDO.CanDelete = BoYesNoEnum.tYES
                oUDO.CanFind = BoYesNoEnum.tYES
                oUDO.CanLog = BoYesNoEnum.tNO
                oUDO.CanYearTransfer = BoYesNoEnum.tNO
                AddUDO(oUDO, "CreateAvaTaxMessage")
            Catch ex As System.Exception
                Logger.Ex(ex, "", True)
            End Try
        End Sub
#End Region


#Region "AvaTaxDGWParameters"
        Public Sub CreateAvaTaxDGWParameters()
            Try
                If CheckUDO("VALRABEX_DGWPARAM") = True Then Exit Sub

                Dim oUDO As UserObjectsMD
                oUDO = GlobalObjects.oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserObjectsMD)
                oUDO.Code = "VALRABEX_DGWPARAM"
                ' Name is set to the same string as the code and table.
                oUDO.Name = "VALRABEX_DGWPARAM"
                oUDO.TableName = "VALRABEX_DGWPARAM"
                oUDO.ObjectType = BoUDOObjType.boud_MasterData
                oUDO.CanCancel = BoYesNoEnum.tNO
                oUDO.CanClose = BoYesNoEnum.tNO
                oUDO.CanCreateDefaultForm = BoYesNoEnum.tNO
                oUDO.CanDelete = BoYesNoEnum.tYES
                oUDO.CanFind = BoYesNoEnum.tYES
                oUDO.CanLog = BoYesNoEnum.tNO
                oUDO.CanYearTransfer = BoYesNoEnum.tNO
                AddUDO(oUDO, "CreateAvaTaxDGWParameters")
            Catch ex As System.Exception
                Logger.Ex(ex, "", True)
            End Try
        End Sub
#End Region

        ''' <summary>
        ''' The object is taken ByRef and released here, so callers must not use it after this call.
        ''' </summary>
        Private Sub AddUDO(ByRef pUserObjectMD As UserObjectsMD, ByVal pModule As String)
            Try
                ' Add returns 0 on success. Any other value is logged with the calling method's
                ' name, the object code and the company's last error code and description.
                If (pUserObjectMD.Add() <> 0) Then
                    Logger.ErrorMsg(pModule & ". UDO Field: " & pUserObjectMD.Code & " / " & CStr(GlobalObjects.oCompany.GetLastErrorCode()) & " - " & GlobalObjects.oCompany.GetLastErrorDescription())
                End If
                ' The release follows the result check, so it happens after both a successful and
                ' a failed Add.
                GlobalFunctions.Util_ReleaseObject(pUserObjectMD)
            Catch ex As System.Exception
                Logger.Ex(ex, "", True)
            End Try

        End Sub

        ''' <summary>
        ''' Returns True when the code is registered, and also when the metadata object cannot be
        ''' created. Callers therefore treat that failure as "already exists" and skip creation.
        ''' </summary>
        Private Function CheckUDO(ByVal pCode As String) As Boolean
            Dim exists As Boolean
            Dim oUDO As SAPbobsCOM.UserObjectsMD

            Try
                oUDO = GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserObjectsMD)
            Catch ex As System.Exception
                Return True
            End Try
            ' GetByKey sits outside the Try, so an exception here reaches the caller's handler
            ' instead of returning a value.
            exists = oUDO.GetByKey(pCode)
            GlobalFunctions.Util_ReleaseObject(oUDO)
            Return exists
        End Function

#End Region
    End Class
End Class
