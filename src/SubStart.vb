Public Module SubStart
#Region "Main Procedures"
    ''' <summary>
    ''' Execute the main Process of checking version and initializing the program.
    ''' </summary>
    ''' <remarks></remarks>
    <STAThread()> _
    Public Sub Main()
        Try
            ' Set first so that SAPStringToDecimal converts SAP's decimal separator to ".".
            My.Application.ChangeCulture("en-US")
            Dim oAvaTaxAddin As New AvaTax
            ' Running without a form keeps the message loop alive until Application.Exit.
            System.Windows.Forms.Application.Run()
        Catch ex As Exception
            MsgBox("Error starting add-on. No SAP Business One Application has been found. (Error: " & ex.Message & ")")
        End Try

    End Sub
#End Region
End Module
