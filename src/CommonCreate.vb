' Creates and removes user-defined fields through the DI API metadata objects, logging failures
' with the company's last error code and description. AddUDF first asks CheckUDF whether the field
' already exists on the table, and calls Add only when it does not, so it can be run again without
' duplicating fields. Each method that takes a UserFieldsMD releases it on both the success and
' exception paths, so the caller must not reuse that object afterwards.
Imports SAPbobsCOM

Public Class CommonCreate
    Public Sub AddUDF(ByRef pUserField As SAPbobsCOM.UserFieldsMD, ByVal pModule As String)
        Try
            ' A query exception inside CheckUDF makes it return False, so Add is still tried and
            ' any duplicate error is logged rather than thrown.
            If CheckUDF(pUserField.Name, pUserField.TableName) = False Then
                If (pUserField.Add <> 0) Then
                    Logger.ErrorMsg(pModule & ". UDF Field: " & pUserField.Name & " - " & oCompany.GetLastErrorCode & " - " & oCompany.GetLastErrorDescription)
                End If
            End If
            Util_ReleaseObject(pUserField)
        Catch ex As Exception
            Logger.ErrorMsg(pModule & ". UDF Field: " & pUserField.Name & " - " & oCompany.GetLastErrorCode & " - " & oCompany.GetLastErrorDescription)
            Logger.Ex(ex)
            Util_ReleaseObject(pUserField)
        End Try
    End Sub

    Public Function CheckUDF(ByVal pUDF As String, ByVal pTableName As String) As Boolean
        Dim oRecordSet As SAPbobsCOM.Recordset
        Try
            oRecordSet = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                ' The table name is upper-cased before it is formatted into the resource query,
                ' together with the field name, so the existence check does not depend on the
                ' caller's casing.
                oRecordSet.DoQuery(String.Format(DbRes.GetString("CommonCreateCreate01"), pTableName.ToUpper, pUDF))

                If oRecordSet.RecordCount > 0 Then
                    CheckUDF = True

                Else
                    CheckUDF = False
                End If
            Catch ex As Exception
                ' A failing query counts as "field not found" instead of being logged.
                CheckUDF = False

            End Try
            Util_ReleaseObject(oRecordSet)
        Catch ex As Exception
            ' If the recordset cannot be created, the function returns its default of False.
            Logger.Ex(ex)
        End Try
    End Function

    Public Sub RemoveUDF(ByRef pUserField As UserFieldsMD, ByVal pModule As String)
        Try
            ' Remove returns zero on success, and any other value is logged along with the module
            ' name for context.
            If pUserField.Remove <> 0 Then
                Logger.ErrorMsg(pModule & ". Field: " & pUserField.Name & ". " & oCompany.GetLastErrorCode & " - " & oCompany.GetLastErrorDescription)
            End If
            Util_ReleaseObject(pUserField)
        Catch ex As Exception
            Logger.Ex(ex)
            Util_ReleaseObject(pUserField)
        End Try
    End Sub
End Class
