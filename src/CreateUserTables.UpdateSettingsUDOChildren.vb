Option Compare Text
Option Explicit On

Imports SAPbobsCOM
Imports System.Resources

Imports Valrabex
Imports System

Partial Public Class CreateUserTables
#Region "UDO"
#Region "CreateUDO"
    Partial Private Class CreateUDO


        ''' <summary>
        ''' Links table VALRABEX_ATX_SET2 as a child of the VALRABEX_ATX_SETT UDO unless it already
        ''' is one, so a second run changes nothing. When no UDO with that code exists, GetByKey
        ''' returns False and the method does nothing.
        ''' </summary>
        Public Sub UpdateSettingsUDOChild2()
            Dim doc As UserObjectsMD = Nothing
            Try
                doc = DirectCast(GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserObjectsMD), UserObjectsMD)
                If doc.GetByKey("VALRABEX_ATX_SETT") Then
                    If doc.ChildTables.Count > 0 Then
                        ' Each child line is made current before its TableName is read. A match
                        ' leaves through Exit Sub, which still runs the Finally release of doc.
                        For i As Integer = 0 To doc.ChildTables.Count - 1
                            doc.ChildTables.SetCurrentLine(i)
                            If doc.ChildTables.TableName = "VALRABEX_ATX_SET2" Then Exit Sub
                        Next
                    End If

                    ' Add appends a new child line and makes it current, so the TableName set next
                    ' goes to that new line rather than overwriting an existing one.
                    doc.ChildTables.Add()
                    doc.ChildTables.TableName = "VALRABEX_ATX_SET2"
                    ' Update saves the whole UDO definition. A nonzero return code is logged with
                    ' the company's last error rather than thrown.
                    If doc.Update() <> 0 Then Logger.ErrorMsg("UpdateSettingsUDOChild2 - " & GlobalObjects.oCompany.GetLastErrorCode() & " - " & GlobalObjects.oCompany.GetLastErrorDescription())
                End If
            Catch ex As Exception
                Logger.Ex(ex, "", True)
            Finally
                GlobalFunctions.Util_ReleaseObject(doc)
            End Try
        End Sub

        ''' <summary>
        ''' Follows the same steps as UpdateSettingsUDOChild2, here for child table
        ''' VALRABEX_ATX_SET3.
        ''' </summary>
        Public Sub UpdateSettingsUDOChild3()
            Dim doc As UserObjectsMD = Nothing
            Try
                doc = DirectCast(GlobalObjects.oCompany.GetBusinessObject(BoObjectTypes.oUserObjectsMD), UserObjectsMD)
                If doc.GetByKey("VALRABEX_ATX_SETT") Then
                    If doc.ChildTables.Count > 0 Then
                        For i As Integer = 0 To doc.ChildTables.Count - 1
                            doc.ChildTables.SetCurrentLine(i)
                            If doc.ChildTables.TableName = "VALRABEX_ATX_SET3" Then Exit Sub
                        Next
                    End If

                    doc.ChildTables.Add()
                    doc.ChildTables.TableName = "VALRABEX_ATX_SET3"
                    If doc.Update() <> 0 Then Logger.ErrorMsg("UpdateSettingsUDOChild3 - " & GlobalObjects.oCompany.GetLastErrorCode() & " - " & GlobalObjects.oCompany.GetLastErrorDescription())
                End If
            Catch ex As Exception
                Logger.Ex(ex, "", True)
            Finally
                GlobalFunctions.Util_ReleaseObject(doc)
            End Try
        End Sub

    End Class
#End Region

#End Region

End Class
