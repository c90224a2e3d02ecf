' Validates business-partner addresses with the tax service and writes the results back to the business partner.
Imports System.Threading.Tasks
Imports Valrabex.AvataxLogic.Models

Namespace Global.Valrabex.AvataxLogic

    Public Class AddressValidation

        ''' <summary>Validates the address of the open form (button btnValAdd).</summary>
        Public Shared Sub InvokeAvalaraVerifyAddress(form As SAPbouiCOM.Form)
            Throw New NotImplementedException("AddressValidation.InvokeAvalaraVerifyAddress: comes with the address validation issue")
        End Sub

        ''' <summary>Validates the address of the open form (button AisValAdd).</summary>
        Public Shared Sub InvokeAvalaraVerifyAddressAIS(form As SAPbouiCOM.Form)
            Throw New NotImplementedException("AddressValidation.InvokeAvalaraVerifyAddressAIS: comes with the address validation issue")
        End Sub

        ''' <summary>Writes the resolved address (and the tax code / entity use code when asked) to the business partner; sets item.updateSucceed/updateMessage.</summary>
        Public Shared Function BpAddressUpdate(item As AddressValidationModel, mustUpdateTaxCode As Boolean, mustUpdateEntity As Boolean, entityUseCode As String) As Task
            Throw New NotImplementedException("AddressValidation.BpAddressUpdate: comes with the bulk address validation issue")
        End Function

        ''' <summary>Writes only the tax code and/or entity use code to the business-partner address; sets item.updateSucceed/updateMessage.</summary>
        Public Shared Function BpAddressTaxCodeEuCodeUpdate(item As AddressValidationModel, mustUpdateTaxCode As Boolean, mustUpdateEntity As Boolean, entityUseCode As String) As Task
            Throw New NotImplementedException("AddressValidation.BpAddressTaxCodeEuCodeUpdate: comes with the bulk address validation issue")
        End Function

    End Class

End Namespace
