' Tax-service replacement: the exception a refused or failed service call throws.
Namespace Avalara.AvaTax.RestClient

    Public Class AvaTaxError
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
