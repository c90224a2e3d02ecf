' The connection to the tax service, built from the saved connection settings.
Imports Avalara.AvaTax.RestClient
Imports Valrabex.Common

Namespace Global.Valrabex.AvataxLogic

    Public Class AvataxCommon

        ''' <summary>Tests the saved login. Succeeds when the service authenticated it; returnObject (or error)
        ''' is the answer as text.</summary>
        Public Shared Function Ping() As FunctionResult
            Dim res As New FunctionResult
            Try
                Dim client = AvataxClientGet()
                If Not client.succeed Then Return client
                Dim answer = DirectCast(client.returnObject, AvaTaxClient).Ping()
                If answer.authenticated Then
                    res.SetSucceed(String.Format("Connection test succeeded: the login was authenticated ({0}, {1}, service version {2}).",
                                                 answer.authenticationType, AvataxSettings.AvataxEnvironment, answer.version))
                Else
                    res.SetFailed(String.Format("Connection test failed: the login was not authenticated ({0}, service version {1}).",
                                                AvataxSettings.AvataxEnvironment, answer.version))
                End If
            Catch ex As Exception
                res.SetFailed("Connection test failed: " & ex.Message)
            End Try
            Return res
        End Function

        ''' <summary>returnObject: List(Of CompanyModel) of the account. A refused login fails.</summary>
        Public Shared Function GetCompanies() As FunctionResult
            Dim res As New FunctionResult
            Try
                Dim client = AvataxClientGet()
                If Not client.succeed Then Return client
                res.SetSucceed(DirectCast(client.returnObject, AvaTaxClient).QueryCompanies().value)
            Catch ex As Exception
                res.SetFailed("Loading the companies failed: " & ex.Message)
            End Try
            Return res
        End Function

        ''' <summary>returnObject: the service client for the saved environment and login (account ID and licence
        ''' key, or user name and password, as the settings choose). Fails when the login is incomplete.</summary>
        Public Shared Function AvataxClientGet() As FunctionResult
            Dim res As New FunctionResult
            Try
                Dim asm = Reflection.Assembly.GetExecutingAssembly().GetName()
                Dim client As New AvaTaxClient(asm.Name, asm.Version.ToString(), Environment.MachineName, AvataxSettings.AvataxEnvironment)
                If AvataxSettings.UseUserName Then
                    If AvataxSettings.UserName = "" OrElse AvataxSettings.Password = "" Then
                        res.SetFailed("The connection settings lack the user name or password.")
                        Return res
                    End If
                    client.WithSecurity(AvataxSettings.UserName, AvataxSettings.Password)
                Else
                    Dim accountId As Integer
                    If Not Integer.TryParse(AvataxSettings.Account, accountId) OrElse AvataxSettings.LicenseKey = "" Then
                        res.SetFailed("The connection settings lack a numeric account ID or the licence key.")
                        Return res
                    End If
                    client.WithSecurity(accountId, AvataxSettings.LicenseKey)
                End If
                res.SetSucceed(client)
            Catch ex As Exception
                res.SetFailed(ex)
            End Try
            Return res
        End Function

    End Class

End Namespace
