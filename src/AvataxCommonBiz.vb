' Shared helpers for SAP Business One sales forms. They read add-on settings through DI API
' recordsets, using query text kept in the DbRes resource, and map a form's type to its database
' tables or to its auto-calculation setting. They also read form fields, rewrite installment
' amounts and post status-bar messages. Every recordset is released in a Finally block. Most
' failures go to Logger.Ex, which calls SetStatusBarMessage, so errors are logged and shown
' instead of thrown. Option Compare Text makes every string comparison and Select Case here
' case-insensitive.
Option Compare Text

Imports Valrabex.AvataxLogic.AvataxSettings
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Avatax.GlobalObjects
Imports Avatax.GlobalFunctions

''' <summary>
''' Class to store common functions
''' </summary>
Public Class AvataxCommonBiz

    ''' <summary>
    ''' Get distance from price per unit to calculation per unit for automatic total line calculation
    ''' </summary>
    ''' <param name="fromItem">item to start from</param>
    ''' <param name="distance">Distance to fromItem item</param>
    ''' <param name="button">Button - validate or calculate</param>
    ''' <returns>Boolean - result of operation</returns>
    Public Shared Function GetButtonDisplayLocation(ByRef fromItem As String, ByRef distance As Integer, ByVal button As String) As Boolean
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        ' Any button value other than validate leaves the prefix at c, so unknown values query the
        ' calculate setting; Option Compare Text also lets Validate or VALIDATE pick av.
        Dim buttonPrefix As String = "c"
        Try
            If button = "validate" Then
                buttonPrefix = "av"
            End If
            If button = "calculate" Then
                buttonPrefix = "c"
            End If
            oRs = DirectCast(oCompany.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' The prefix fills both placeholders of the stored query, which must return columns
            ' named item and distance.
            Dim stQ As String = String.Format(DbRes.GetString("AvataxCommonBiz01"), buttonPrefix, buttonPrefix)
            oRs.DoQuery(stQ)

            ' With no matching row the ByRef arguments keep whatever the caller passed in, and the
            ' function still returns True; False means only that the query or a conversion threw.
            If oRs.RecordCount > 0 Then
                fromItem = oRs.Fields.Item("item").Value.ToString()
                ' A fractional distance is rounded by CInt to the nearest even integer, so 12.5
                ' becomes 12; non-numeric text throws and makes the function return False.
                distance = CInt(oRs.Fields.Item("distance").Value.ToString())
            End If
            Return True
        Catch ex As Exception
            Logger.Ex(ex)
            Return False
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function

    'Item price mode
    Public Enum ItemPriceMode
        ''' <summary>
        ''' Document is the first member, so it is also the value an unassigned ItemPriceMode holds.
        ''' </summary>
        Document
        PriceList
    End Enum

    ''' <summary>
    ''' Get item price mode
    ''' </summary>
    ''' <returns>ItemPriceMode.PriceList if the price list is numeric, else ItemPriceMode.Document</returns>
    ''' <remarks>if numeric then current mode is price list else ItemPriceMode.Document</remarks>
    Public Shared Function GetItemPriceMode(Optional ByRef pPriceList As String = "") As ItemPriceMode

        ' Setting 1 uses the configured price list only when its code is numeric; a non-numeric
        ' code falls back to Document, but pPriceList still receives it. Any setting other than 1
        ' or 2 reaches End Function without a Return and yields the default value, Document.
        Select Case Valrabex.AvataxLogic.AvataxSettings.ItemPriceMode
            Case "1"
                pPriceList = ItemPriceList
                If IsNumeric(pPriceList) Then
                    Return ItemPriceMode.PriceList
                End If
                Return ItemPriceMode.Document

            Case "2"
                Return ItemPriceMode.Document

        End Select

    End Function

    ''' <summary>
    ''' Get info about do we need to calculate tax automatically
    ''' </summary>
    ''' <param name="pFormTypeEx">Form id</param>
    ''' <returns>Boolean - result</returns>
    Public Shared Function GetAvaTaxAutoCalculation(ByVal pFormTypeEx As String) As Boolean
        Dim Field As String
        Dim oRs As SAPbobsCOM.Recordset = Nothing
        Dim StQ As String
        Try
            ' Each handled form type maps to one settings column; 133 and 60091 share a column,
            ' and the pseudo type WARNING selects a separate flag. Any other type returns False
            ' before any query runs.
            Select Case pFormTypeEx
                Case "139"
                    Field = "U_autCal1"
                Case "149"
                    Field = "U_autCal2"
                Case "140"
                    Field = "U_autCal3"
                Case "180"
                    Field = "U_autCal4"
                Case "133", "60091"
                    Field = "U_autCal5"
                Case "179"
                    Field = "U_autCal6"
                Case "65300"
                    Field = "U_autCal7"
                Case "234234567"
                    Field = "U_autCal8"
                Case "WARNING"
                    Field = "U_aucawr"
                Case Else
                    Return False
            End Select

            oRs = DirectCast(oCompany.GetBusinessObject(BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' The chosen column name is put into the stored query, which must alias its result as
            ' AutoCal.
            StQ = String.Format(DbRes.GetString("AvataxCommonBiz23"), Field)
            oRs.DoQuery(StQ)

            ' No row means the settings record is missing; this is reported on the status bar and
            ' treated as auto-calculation off.
            If oRs.RecordCount < 1 Then
                SetStatusBarMessage("Missing AvaTax Connection Settings. Configure from AvaTax Connection Setup", "error", "GetAvaTaxAutoCalculation")
                Return False
            End If

            ' Only Y after trimming turns the feature on, and under Option Compare Text a
            ' lower-case y does too; blank or any other text returns False.
            If oRs.Fields.Item("AutoCal").Value.ToString.Trim = "Y" Then
                Return True
            End If

            Return False

        Catch ex As Exception
            Logger.Ex(ex)
            Return False
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function

    ''' <summary>
    ''' Set status bar message
    ''' </summary>
    ''' <param name="text">String</param>
    ''' <param name="msgType">Message type - error, warning, success, info, none</param>
    ''' <param name="functionName">String - name of calling function</param>
    ''' <param name="excludeFromLog">Boolean</param>
    ''' <param name="forceToLog">Boolean</param>
    Public Shared Sub SetStatusBarMessage(ByVal text As String, Optional ByVal msgType As String = "error", Optional ByVal functionName As String = "", Optional ByVal excludeFromLog As Boolean = False, Optional ByVal forceToLog As Boolean = False)
        Dim stMsgType As SAPbouiCOM.BoStatusBarMessageType

        ' Matching is case-insensitive under Option Compare Text; info, none and any unrecognised
        ' type all fall to -1.
        Select Case msgType
            Case "warning"
                stMsgType = BoStatusBarMessageType.smt_Warning
            Case "success"
                stMsgType = BoStatusBarMessageType.smt_Success
            Case "error"
                stMsgType = BoStatusBarMessageType.smt_Error
            Case "none"
                stMsgType = -1
            Case Else
                stMsgType = -1
        End Select

        ' Every message uses the medium display time whatever its type.
        HandleSAPB1.SBO_Application.StatusBar.SetText(text, BoMessageTime.bmt_Medium, stMsgType)

    End Sub

    ''' <summary>
    ''' Check if draft beeing created
    ''' </summary>
    ''' <param name="form">Base Document Form</param>
    ''' <returns>Boolean</returns>
    Public Shared Function isDraftBeingCreated(ByVal form As SAPbouiCOM.Form) As Boolean
        Try

            ' Item 81 is read through late binding and converted with CDbl, and only a value of
            ' exactly 6 returns True. A missing item or non-numeric text throws, is shown on the
            ' status bar as an error, and the method returns False.
            If CDbl(form.Items.Item("81").Specific.Value.ToString()) = 6 Then
                Return True
            End If
        Catch ex As Exception
            SetStatusBarMessage("isDraftBeingCreated: " + ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Get application datasurce dependig on form type
    ''' </summary>
    ''' <param name="pForm">Form instance</param>
    ''' <param name="dataSourceType">AP/AR Invoice/Credit Note reserve invoice master</param>
    ''' <returns>Dbdatasource name</returns>
    Public Shared Function GetDataSource(ByRef pForm As SAPbouiCOM.Form, ByVal dataSourceType As String) As DBDataSource
        Dim masterDS As String = ""
        Dim FormTable As String = ""
        Dim FormTableAddress As String = ""
        Dim FormTableFreight As String = ""
        Dim FormTableItem As String = ""

        Dim formType As String = pForm.TypeEx

        ' Form types 133, 60090 and 60091 all resolve to the same four tables; an unlisted form
        ' type leaves every table name empty.
        Select Case formType
            Case "133", "60090", "60091"
                FormTable = "OINV" 'Marketing document - A/R invoice
                FormTableAddress = "INV12"
                FormTableFreight = "INV3"
                FormTableItem = "INV1"

            Case "139"
                FormTable = "ORDR" 'Marketing document - Sales order
                FormTableAddress = "RDR12"
                FormTableFreight = "RDR3"
                FormTableItem = "RDR1"

            Case "140"
                FormTable = "ODLN" 'Marketing document - A/R delivery note
                FormTableAddress = "DLN12"
                FormTableFreight = "DLN3"
                FormTableItem = "DLN1"

            Case "149"
                FormTable = "OQUT" 'Quotation
                FormTableAddress = "QUT12"
                FormTableFreight = "QUT3"
                FormTableItem = "QUT1"

            Case "179"
                FormTable = "ORIN" 'A/R credit memo
                FormTableAddress = "RIN12"
                FormTableFreight = "RIN3"
                FormTableItem = "RIN1"

            Case "180"
                FormTable = "ORDN" 'Marketing document - Returns
                FormTableAddress = "RDN12"
                FormTableFreight = "RDN3"
                FormTableItem = "RDN1"

            Case "234234567"
                FormTable = "ORRR" 'Return request
                FormTableAddress = "RRR12"
                FormTableFreight = "RRR3"
                FormTableItem = "RRR1"

            Case "65300" 'Down payment Invice
                FormTable = "ODPI" 'Marketing document - A/R DPI
                FormTableAddress = "DPI12"
                FormTableFreight = "DPI3"
                FormTableItem = "DPI1"
        End Select

        ' For example, form 139 with dataSourceType item asks the form for RDR1. An unknown
        ' dataSourceType, or a form type that matched nothing above, leaves masterDS empty.
        Select Case dataSourceType
            Case "master"
                masterDS = FormTable

            Case "item"
                masterDS = FormTableItem

            Case "address"
                masterDS = FormTableAddress

            Case "freight"
                masterDS = FormTableFreight
        End Select
        Try
            ' Only data sources already attached to the form can be returned; a failed lookup is
            ' logged through Logger.Ex, reported again here, and yields Nothing, which callers
            ' must handle.
            Return pForm.DataSources.DBDataSources.Item(masterDS)
        Catch ex As Exception
            Logger.Ex(ex)
            SetStatusBarMessage("GetDataSource: " + ex.Message, "error", "GetDataSource")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calculate instalaments amount from tax header and doc total in invice form
    ''' </summary>
    ''' <param name="oForm">Base document form</param>
    Public Shared Sub calculateInstallments(ByRef oForm As SAPbouiCOM.Form)
        Dim i As Integer
        Dim installmentCount As Integer
        Dim amount_inst As Double = 0
        Dim amount_inst2 As Double = 0
        Dim taxAmount As Double
        Dim total As Double
        Try
            Dim oMatrix As SAPbouiCOM.Matrix = CType(oForm.Items.Item("3").Specific, SAPbouiCOM.Matrix)
            ' Matrix 3 holds one row per installment and item 5 the installment count; a count of
            ' zero or less skips the loop, and non-numeric text throws.
            installmentCount = Integer.Parse(oForm.Items.Item("5").Specific.String.ToString())
            ' taxAmount holds the document tax. The form must carry an OINV data
            ' source, or this throws and is only logged.
            taxAmount = Double.Parse(oForm.DataSources.DBDataSources.Item("OINV").GetValue("U_VALRABEX_TAXSATAX", 0).Trim()) 'tax
            ' Double.Parse uses the current culture, so the stored text must fit that format or
            ' the method stops at the catch.
            total = Double.Parse(oForm.DataSources.DBDataSources.Item("OINV").GetValue("DocTotal", 0).Trim()) 'total

            ' Calculation only necessary in case it result in rounding differences
            If total > taxAmount Then
                For i = 1 To installmentCount
                    ' With VATFirst Y the whole tax goes into the first installment and the rest
                    ' is split evenly: total 100, tax 10 and three installments give 90/3+10 = 40,
                    ' then 30 and 30. Later rows take the branch below, since Y is not N, and get
                    ' (total - tax)/n.
                    If i = 1 And oForm.DataSources.DBDataSources.Item("OINV").GetValue("VATFirst", 0) = "Y" Then ' taxAmount>instalments
                        oMatrix.Columns.Item("19").Cells.Item(i).Specific.String = ToSAPPrice(((total - taxAmount) / installmentCount + taxAmount).ToString())
                        ' The running sum reads amounts back from the cells after ToSAPPrice has
                        ' formatted them, so the final correction works on the figures the form
                        ' displays.
                        amount_inst += SAPStringToDecimal(oMatrix.Columns.Item("19").Cells.Item(i).Specific.String, "")
                        amount_inst2 += SAPStringToDecimal(oMatrix.Columns.Item("2").Cells.Item(i).Specific.String, "")
                    Else
                        ' With VATFirst N every installment gets total/n, tax included; any other
                        ' value, and rows after the first under Y, get only the net share (total -
                        ' tax)/n.
                        If oForm.DataSources.DBDataSources.Item("OINV").GetValue("VATFirst", 0) = "N" Then
                            oMatrix.Columns.Item("19").Cells.Item(i).Specific.String = ToSAPPrice((total / installmentCount).ToString())
                            amount_inst += SAPStringToDecimal(oMatrix.Columns.Item("19").Cells.Item(i).Specific.String, "")
                            amount_inst2 += SAPStringToDecimal(oMatrix.Columns.Item("2").Cells.Item(i).Specific.String, "")
                        Else
                            oMatrix.Columns.Item("19").Cells.Item(i).Specific.String = ToSAPPrice(((total - taxAmount) / installmentCount).ToString())
                            amount_inst += SAPStringToDecimal(oMatrix.Columns.Item("19").Cells.Item(i).Specific.String, "")
                            amount_inst2 += SAPStringToDecimal(oMatrix.Columns.Item("2").Cells.Item(i).Specific.String, "")
                        End If
                    End If
                    ' On the last row any gap between the running sum and the total is added to
                    ' that row. If three payments of 100/3 were each stored as 33.33, the sum is
                    ' 99.99 and the last becomes 33.34. With neither Y nor N, total 100 and tax 10
                    ' give 30, 30, 30, so the last becomes 40.
                    If (i = installmentCount) AndAlso amount_inst <> total Then
                        oMatrix.Columns.Item("19").Cells.Item(i).Specific.String = ToSAPPrice((CDbl(SAPStringToDecimal(oMatrix.Columns.Item("19").Cells.Item(i).Specific.String, "")) + (total - amount_inst)).ToString())
                    End If
                Next
                SetStatusBarMessage("AvaTax: installments adjusted", "success", "calculateInstallments")
            Else
                SetStatusBarMessage("AvaTax: installments adjusted", "success", "calculateInstallments")
            End If

        Catch ex As Exception
            ' Cells written before a failure keep their new values, and Logger.Ex also shows the
            ' error on the status bar.
            Logger.Ex(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Get information, if company uses branches
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Shared Function CompanyUseBranches() As Boolean
        Dim oRs As Recordset = Nothing

        Try
            oRs = DirectCast(oCompany.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
            oRs.DoQuery(DbRes.GetString("CompanyUseBranches"))
            ' Only the first row's MltpBrnchs flag is read; after trimming and upper-casing only Y
            ' means branches are in use, and any query error counts as no branches.
            If oRs.Fields.Item("MltpBrnchs").Value.ToString().Trim().ToUpper() = "Y" Then

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Logger.Ex(ex)
            Return False
        Finally
            Util_ReleaseObject(oRs)
        End Try
    End Function

End Class
