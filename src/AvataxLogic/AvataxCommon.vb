' The connection to the tax service, built from the saved connection settings.
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic

    Public Class AvataxCommon

        ''' <summary>returnObject: the service's answer as text.</summary>
        Public Shared Function Ping() As FunctionResult
            Throw New NotImplementedException("AvataxCommon.Ping: comes with the connection issue")
        End Function

        ''' <summary>returnObject: List(Of CompanyModel) of the account.</summary>
        Public Shared Function GetCompanies() As FunctionResult
            Throw New NotImplementedException("AvataxCommon.GetCompanies: comes with the connection issue")
        End Function

        ''' <summary>returnObject: a connected AvaTaxClient.</summary>
        Public Shared Function AvataxClientGet() As FunctionResult
            Throw New NotImplementedException("AvataxCommon.AvataxClientGet: comes with the connection issue")
        End Function

    End Class

End Namespace
