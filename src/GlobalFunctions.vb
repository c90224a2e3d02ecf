' Shared helpers for the add-on: COM object release, conversions between SAP Business One text
' formats and .NET dates and numbers, grid and registry utilities, and loading batch-action XML
' into the client. The number helpers read the module-level oCompany connection, so it must be set
' before they are called. On failure they log through Logger and return 0 or an empty string
' instead of throwing. Option Compare Text makes string comparisons here case-insensitive.
Option Compare Text

Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Xml

Module GlobalFunctions

    ''' <summary>
    ''' Takes the variable ByRef so the caller's reference is cleared too. Passing Nothing does
    ''' nothing, and errors from the release or the reset are swallowed.
    ''' </summary>
    Public Sub Util_ReleaseObject(ByRef Obj As Object)
        If Not Obj Is Nothing Then
            Try
                If (System.Runtime.InteropServices.Marshal.IsComObject(Obj)) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(Obj)
                End If
            Catch et As Exception
            End Try
            Try
                If (Not Obj Is Nothing) Then
                    Obj = Nothing
                End If
            Catch et As Exception
            End Try
            ' A full garbage collection runs on every call with a non-Nothing object, which makes
            ' calls in loops costly.
            GC.Collect()
        End If
    End Sub

    ''' <summary>
    ''' Expects a yyyyMMdd string: the first four characters give the year, the fifth and sixth the
    ''' month, and the last two the day. WithHour sets the time to 23:59:59, covering the whole day.
    ''' An empty or Nothing string returns the current date and time.
    ''' </summary>
    Public Function ToSystemDate(ByVal pVal As String, Optional ByVal WithHour As Boolean = False) As Date
        If pVal <> "" Then
            If WithHour Then
                Return New DateTime(Left(pVal, 4), pVal.Substring(4, 2), Right(pVal, 2), 23, 59, 59)
            Else
                Return New DateTime(Left(pVal, 4), pVal.Substring(4, 2), Right(pVal, 2))
            End If
        Else
            ToSystemDate = Now()
        End If
    End Function

    Public Function SAPStringToDecimal(ByVal pString As String, Optional ByVal pCurrency As String = "") As Decimal
        Try
            Dim osv As AdminInfo
            osv = oCompany.GetCompanyService().GetAdminInfo
            ' Thousands separators are removed before the decimal separator is mapped. So with "."
            ' for thousands and "," for decimals, "1.234,50" becomes "1234,50" and then "1234.50"
            ' under a culture that uses ".".
            pString = pString.Replace("%", "")
            pString = pString.Replace(osv.ThousandsSeparator, "")
            pString = pString.Replace(osv.LocalCurrency, "")
            pString = pString.Replace(osv.SystemCurrency, "")
            If pCurrency <> "" Then
                pString = pString.Replace(pCurrency, "")
            End If
            pString = pString.Replace(osv.DecimalSeparator, My.Application.Culture.NumberFormat.NumberDecimalSeparator)
            ' Leftover non-numeric text yields 0, as does any exception, so callers cannot tell
            ' bad input from a real zero.
            If Not IsNumeric(pString) Then Return 0
            Return Decimal.Parse(pString.Trim)
        Catch ex As Exception
            Logger.Ex(ex)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The company's SBObob bridge formats the value with price precision and returns a one-row
    ''' recordset whose first field holds the string.
    ''' </summary>
    Public Function ToSAPPrice(ByVal pVal As Double) As String
        Try

            Dim sboBob As SBObob
            sboBob = oCompany.GetBusinessObject(BoObjectTypes.BoBridge)
            Dim oRs As SAPbobsCOM.Recordset
            oRs = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            Util_ReleaseObject(oRs)
            oRs = sboBob.Format_MoneyToString(pVal, SAPbobsCOM.BoMoneyPrecisionTypes.mpPrice)
            ToSAPPrice = oRs.Fields.Item(0).Value
            Util_ReleaseObject(oRs)
            Util_ReleaseObject(sboBob)
        Catch ex As Exception
            Logger.Ex(ex)
            ToSAPPrice = ""
        End Try
    End Function

    ''' <summary>
    ''' Same path as ToSAPPrice, with measure precision.
    ''' </summary>
    Public Function ToSAPMeasure(ByVal pVal As Double) As String
        Try

            Dim sboBob As SBObob
            sboBob = oCompany.GetBusinessObject(BoObjectTypes.BoBridge)
            Dim oRs As SAPbobsCOM.Recordset
            oRs = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            Util_ReleaseObject(oRs)
            oRs = sboBob.Format_MoneyToString(pVal, SAPbobsCOM.BoMoneyPrecisionTypes.mpMeasure)
            ToSAPMeasure = oRs.Fields.Item(0).Value
            Util_ReleaseObject(oRs)
            Util_ReleaseObject(sboBob)
        Catch ex As Exception
            Logger.Ex(ex)
            ToSAPMeasure = ""
        End Try
    End Function

    ''' <summary>
    ''' Same path as ToSAPPrice, with rate precision.
    ''' </summary>
    Public Function ToSAPRate(ByVal pVal As Double) As String
        Try

            Dim sboBob As SBObob
            sboBob = oCompany.GetBusinessObject(BoObjectTypes.BoBridge)
            Dim oRs As SAPbobsCOM.Recordset
            oRs = oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)
            Util_ReleaseObject(oRs)
            oRs = sboBob.Format_MoneyToString(pVal, SAPbobsCOM.BoMoneyPrecisionTypes.mpRate)
            ToSAPRate = oRs.Fields.Item(0).Value
            Util_ReleaseObject(oRs)
            Util_ReleaseObject(sboBob)
        Catch ex As Exception
            Logger.Ex(ex)
            ToSAPRate = ""
        End Try
    End Function
    ''' <summary>
    ''' An unknown column name throws; the error is logged and nothing changes.
    ''' </summary>
    Public Sub SetGridColumnEditable(ByVal pGrid As Grid, ByVal pCol As String, ByVal pEditable As Boolean)
        Try
            pGrid.Columns.Item(pCol).Editable = pEditable
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Matches the display name case-insensitively; both invoice variants map to SalesInvoice, and
    ''' any other text returns 0, the Integer default.
    ''' </summary>
    Public Function GetDocumentType(ByVal pDocument As String) As Integer
        Select Case pDocument.ToLower
            Case "a/r invoice", "a/r reserve invoice"
                Return DocumentTypeEnum.SalesInvoice
            Case "a/r credit memo"
                Return DocumentTypeEnum.ReturnCreditMemo
            Case "delivery"
                Return DocumentTypeEnum.Delivery
            Case "return"
                Return DocumentTypeEnum.Return
            Case "sales order"
                Return DocumentTypeEnum.SalesOrder
        End Select
    End Function
    ''' <summary>
    ''' Nothing becomes an empty string; a value that cannot convert to String is logged and gives
    ''' the text ''.
    ''' </summary>
    Public Function clearNothings(ByVal pValue As Object) As String
        Try
            If pValue Is Nothing Then Return ""
            Return pValue
        Catch ex As Exception
            Logger.Ex(ex)
            Return "''"
        End Try
    End Function
    Public Sub WinRegWrite(ByVal data As Dictionary(Of String, Object))
        Try
            Dim registryKey As Microsoft.Win32.RegistryKey

            Dim stKey As String = ""
            Dim stValue As String = ""

            ' Opens the subkey under the current user's hive with write access, creating it if
            ' absent.
            registryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Rentevio\Avatax", True)
            If registryKey Is Nothing Then
                registryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Rentevio\Avatax")
            End If

            For Each item As KeyValuePair(Of String, Object) In data
                stKey = item.Key

                ' Each value is stored as a string; Nothing, or a value whose ToString throws, is
                ' written as a single space.
                Try
                    If Not item.Value Is Nothing Then
                        stValue = item.Value.ToString()
                    Else
                        stValue = " "
                    End If
                Catch ex As Exception
                    stValue = " "
                End Try

                registryKey.SetValue(item.Key, stValue)
            Next

            registryKey.Close()
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub
    ''' <summary>
    ''' resourceName names a resource. Its XML is parsed before it reaches LoadBatchActions, so malformed XML
    ''' is logged and never sent.
    ''' </summary>
    Public Sub LoadXmlObject(ByVal resourceName As String)
        Dim xmlData = New XmlDocument
        Try
            ' GetObject returns Nothing for an unknown resource name, so ToString throws and the
            ' error is only logged.
            xmlData.LoadXml(My.Resources.ResourceManager.GetObject(resourceName).ToString)
            HandleSAPB1.SBO_Application.LoadBatchActions(xmlData.OuterXml)
        Catch ex As Exception
            Logger.Ex(ex)
        End Try
    End Sub
End Module
