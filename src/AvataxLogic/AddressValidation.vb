' Validates business-partner and warehouse addresses with the tax service and writes the results back to the form or to the business partner.
Imports System.Globalization
Imports Avalara.AvaTax.RestClient
Imports Valrabex.AvataxLogic.Models
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic

    Public Class AddressValidation

        ''' <summary>Validates the address of the open form (button btnValAdd) and writes the service's address back to it.</summary>
        Public Shared Sub InvokeAvalaraVerifyAddress(form As SAPbouiCOM.Form)
            Dim res = ResolveFormAddress(form)
            If Not res.succeed Then Return
            SetFormAddress(form, res.returnObject.validatedAddresses(0))
            Global.Avatax.AvataxCommonBiz.SetStatusBarMessage("Address validated.", "success", "InvokeAvalaraVerifyAddress")
        End Sub

        ''' <summary>
        ''' Validates the address of the open form (button AisValAdd): shows the service's address information
        ''' and writes it back to the form only when the user applies it.
        ''' </summary>
        Public Shared Sub InvokeAvalaraVerifyAddressAIS(form As SAPbouiCOM.Form)
            Dim res = ResolveFormAddress(form)
            If Not res.succeed Then Return
            Dim v As ValidatedAddressInfo = res.returnObject.validatedAddresses(0)
            Dim text = String.Format("Address information: {0}, {1}, {2} {3}, {4} (latitude {5}, longitude {6}). Apply it to the address?",
                                     v.line1, v.city, v.region, v.postalCode, v.country, Coordinate(v.latitude), Coordinate(v.longitude))
            If Globals.SBOApplication.MessageBox(text, 1, "Apply", "Cancel") = 1 Then
                SetFormAddress(form, v)
                Global.Avatax.AvataxCommonBiz.SetStatusBarMessage("Address validated.", "success", "InvokeAvalaraVerifyAddressAIS")
            End If
        End Sub

        ''' <summary>
        ''' Writes the resolved address (street, zip, city, state, country, validation date, coordinates) to the
        ''' business partner's address, then the tax code / entity use code when asked; sets item.updateSucceed/updateMessage.
        ''' </summary>
        Public Shared Function BpAddressUpdate(item As AddressValidationModel, mustUpdateTaxCode As Boolean, mustUpdateEntity As Boolean, entityUseCode As String) As Task
            Try
                Dim v As ValidatedAddressInfo = item.resp.validatedAddresses(0)
                Globals.ReleaseObject(Globals.RunQuery("AddressValidationBpAddressUpdate", item.cardCode, item.addressCode, item.addressType,
                    v.line1, v.postalCode, v.city, v.region, v.country, Coordinate(v.latitude), Coordinate(v.longitude)))
                item.updateSucceed = True
                item.updateMessage = "Address updated."
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "BpAddressUpdate", False)
                item.updateSucceed = False
                item.updateMessage = "Address update failed. " & ex.Message
                Return Task.CompletedTask
            End Try
            If mustUpdateTaxCode Or mustUpdateEntity Then
                Dim message = item.updateMessage
                BpAddressTaxCodeEuCodeUpdate(item, mustUpdateTaxCode, mustUpdateEntity, entityUseCode)
                item.updateMessage = message & " " & item.updateMessage
            End If
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' Writes only the tax code (the settings' address tax code) and/or the entity use code to the business
        ''' partner's address; sets item.updateSucceed/updateMessage.
        ''' </summary>
        Public Shared Function BpAddressTaxCodeEuCodeUpdate(item As AddressValidationModel, mustUpdateTaxCode As Boolean, mustUpdateEntity As Boolean, entityUseCode As String) As Task
            Try
                If mustUpdateTaxCode Then
                    Globals.ReleaseObject(Globals.RunQuery("AddressValidationBpTaxCodeUpdate", item.cardCode, item.addressCode, item.addressType, AvataxSettings.AvataxTaxCode))
                End If
                If mustUpdateEntity Then
                    Globals.ReleaseObject(Globals.RunQuery("AddressValidationBpEntityCodeUpdate", item.cardCode, item.addressCode, item.addressType, If(entityUseCode, "")))
                End If
                item.updateSucceed = True
                item.updateMessage = (If(mustUpdateTaxCode, "Tax code updated. ", "") & If(mustUpdateEntity, "Entity use code updated.", "")).Trim()
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "BpAddressTaxCodeEuCodeUpdate", False)
                item.updateSucceed = False
                item.updateMessage = "Tax code / entity use code update failed. " & ex.Message
            End Try
            Return Task.CompletedTask
        End Function

        ''' <summary>
        ''' The address data source of the form: the warehouse (62, OWHS) or the business partner's address
        ''' (134 and 13000000, CRD1), at its current row.
        ''' </summary>
        Private Shared Function AddressSource(form As SAPbouiCOM.Form) As SAPbouiCOM.DBDataSource
            Return form.DataSources.DBDataSources.Item(If(form.TypeEx = "62", "OWHS", "CRD1"))
        End Function

        ''' <summary>Resolves the form's address; a failure is shown on the status bar.</summary>
        Private Shared Function ResolveFormAddress(form As SAPbouiCOM.Form) As FunctionResult
            Dim res As New FunctionResult
            Try
                Dim ds = AddressSource(form)
                Dim row = ds.Offset
                Dim req As New AvataxAddressRequestModel With {
                    .Line1 = ds.GetValue("Street", row).Trim, .City = ds.GetValue("City", row).Trim, .Region = ds.GetValue("State", row).Trim,
                    .PostalCode = ds.GetValue("ZipCode", row).Trim, .Country = ds.GetValue("Country", row).Trim}
                res = AvataxCommon.AvataxClientGet()
                If res.succeed Then res = TaxBiz.ResolveAddress(req, res.returnObject)
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "ResolveFormAddress", False)
                res.SetFailed(ex)
            End Try
            If Not res.succeed Then Global.Avatax.AvataxCommonBiz.SetStatusBarMessage("Address validation failed. " & res.error, "error", "ResolveFormAddress")
            Return res
        End Function

        ''' <summary>
        ''' Writes the service's address to the form's address row: street, zip, city, state, country, coordinates;
        ''' on a business partner's address also the validation date and, when the settings say so, the tax code.
        ''' </summary>
        Private Shared Sub SetFormAddress(form As SAPbouiCOM.Form, v As ValidatedAddressInfo)
            Dim ds = AddressSource(form)
            Dim row = ds.Offset
            ds.SetValue("Street", row, v.line1)
            ds.SetValue("ZipCode", row, v.postalCode)
            ds.SetValue("City", row, v.city)
            ds.SetValue("State", row, v.region)
            ds.SetValue("Country", row, v.country)
            ds.SetValue("U_VALRABEX_LAT", row, Coordinate(v.latitude))
            ds.SetValue("U_VALRABEX_LON", row, Coordinate(v.longitude))
            If ds.TableName = "CRD1" Then
                ds.SetValue("U_VALRABEX_VALDATE", row, Date.Today.ToString("yyyyMMdd"))
                If AvataxSettings.AddressValidationSetTaxCode AndAlso AvataxSettings.AvataxTaxCode <> "" Then ds.SetValue("TaxCode", row, AvataxSettings.AvataxTaxCode)
            End If
            If form.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE Then form.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
        End Sub

        Private Shared Function Coordinate(value As Decimal?) As String
            Return If(value.HasValue, value.Value.ToString(CultureInfo.InvariantCulture), "")
        End Function

    End Class

End Namespace
