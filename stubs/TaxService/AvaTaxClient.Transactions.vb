' Tax-service replacement: transactions. Creating one computes each line's tax from the ship-to address and the line
' amount with the rates per jurisdiction (state, county, city, special) of tax-rates.csv beside this dll; invoice types
' are stored (Saved or Committed) with their request; commit and void work on the stored ones.
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json

Namespace Avalara.AvaTax.RestClient

    Partial Public Class AvaTaxClient

        ''' <summary>
        ''' Calculates the transaction. Exempt lines (an exemption code), non-taxable tax codes (starting "NT") and
        ''' exempt customers (an entity use code or an exemption number) pay none. SalesInvoice/ReturnInvoice are stored
        ''' (Committed when model.commit, else Saved; a Saved one with the same code is replaced); SalesOrder/ReturnOrder
        ''' are estimates (Temporary, not stored).
        ''' </summary>
        Public Function CreateTransaction(model As CreateTransactionModel) As TransactionModel
            Dim store = TaxServiceStore.Load()
            Dim company = TransactionCompany(store, model.companyCode)
            If model.lines Is Nothing OrElse model.lines.Count = 0 Then Throw New AvaTaxError("MissingLine: A transaction must have at least one line")
            Dim shipTo = If(model.addresses?.shipTo, model.addresses?.shipFrom)
            If shipTo Is Nothing Then Throw New AvaTaxError("MissingAddress: The transaction has no ship-to address")
            ' Jurisdictions and rates come only from the tax-rates.csv row matched by country,
            ' region and five-digit postal code, and an address missing from that file is refused;
            ' the real service works out jurisdictions from the address itself.
            Dim rates = TransactionRatesFor(shipTo)
            Dim stored = model.type = DocumentType.SalesInvoice OrElse model.type = DocumentType.ReturnInvoice

            Dim code = If(String.IsNullOrEmpty(model.code), Guid.NewGuid().ToString(), model.code)
            Dim existing = TransactionFind(store, company, code, model.type)
            If stored AndAlso existing IsNot Nothing Then
                If existing.status <> DocumentStatus.Saved Then
                    Throw New AvaTaxError("DocumentCodeConflict: A " & existing.status.ToString() & " transaction with code '" & code & "' exists already")
                End If
                store.transactions.Remove(existing)
            End If

            Dim customerExempt = Not String.IsNullOrEmpty(model.entityUseCode) OrElse Not String.IsNullOrEmpty(model.exemptionNo)
            Dim t As New TransactionModel With {
                .code = code, .companyId = company.id, .type = model.type, .date = model.date, .customerCode = model.customerCode,
                .entityUseCode = model.entityUseCode, .exemptionNo = model.exemptionNo, .addresses = model.addresses,
                .lines = New List(Of TransactionLineModel), .summary = New List(Of TransactionSummary)}
            For Each l In model.lines
                Dim exempt = customerExempt OrElse Not String.IsNullOrEmpty(l.exemptionCode)
                ' Only a tax code starting with NT counts as non-taxable here, so every other code
                ' is taxed at the full rate; the real service decides taxability from its own tax
                ' code catalogue.
                Dim nonTaxable = Not exempt AndAlso If(l.taxCode, "").Trim().ToUpperInvariant().StartsWith("NT")
                Dim line As New TransactionLineModel With {
                    .lineNumber = l.number, .itemCode = l.itemCode, .taxCode = l.taxCode, .quantity = l.quantity, .lineAmount = l.amount,
                    .exemptAmount = If(exempt, l.amount, 0D), .nonTaxableAmount = If(nonTaxable, l.amount, 0D),
                    .taxableAmount = If(exempt OrElse nonTaxable, 0D, l.amount), .details = New List(Of TransactionLineDetailModel)}
                For Each r In rates
                    Dim d As New TransactionLineDetailModel With {
                        .jurisdictionType = r.Type, .jurisCode = r.Code, .jurisName = r.Name, .country = r.Country, .region = r.Region,
                        .rate = r.Rate, .taxableAmount = line.taxableAmount, .nonTaxableAmount = line.nonTaxableAmount,
                        .exemptAmount = line.exemptAmount, .taxName = r.Name & " " & r.Type.ToString().ToUpperInvariant() & " TAX",
                        .tax = Math.Round(line.taxableAmount * r.Rate, 2, MidpointRounding.AwayFromZero)}
                    line.details.Add(d)
                    line.tax += d.tax
                Next
                t.lines.Add(line)
            Next
            For Each g In t.lines.SelectMany(Function(l) l.details).GroupBy(Function(d) d.jurisdictionType.ToString() & "|" & d.jurisCode)
                Dim f = g.First()
                t.summary.Add(New TransactionSummary With {
                    .jurisType = f.jurisdictionType, .jurisCode = f.jurisCode, .jurisName = f.jurisName, .country = f.country, .region = f.region,
                    .rate = f.rate, .taxName = f.taxName, .taxable = g.Sum(Function(d) d.taxableAmount), .nonTaxable = g.Sum(Function(d) d.nonTaxableAmount),
                    .exemption = g.Sum(Function(d) d.exemptAmount), .tax = g.Sum(Function(d) d.tax)})
            Next
            t.totalAmount = t.lines.Sum(Function(l) l.lineAmount)
            t.totalExempt = t.lines.Sum(Function(l) l.exemptAmount + l.nonTaxableAmount)
            t.totalTaxable = t.lines.Sum(Function(l) l.taxableAmount)
            t.totalTax = t.lines.Sum(Function(l) l.tax)

            If Not stored Then
                t.status = DocumentStatus.Temporary
                Return t
            End If
            t.status = If(model.commit, DocumentStatus.Committed, DocumentStatus.Saved)
            t.id = If(store.transactions.Count = 0, 1, store.transactions.Max(Function(x) x.id) + 1)
            If store.transactionCalls.Count > 0 Then t.id = Math.Max(t.id, store.transactionCalls.Max(Function(c) c.response.id) + 1)
            store.transactions.Add(t)
            store.transactionCalls.Add(New AuditApiCallModel With {.request = model, .response = TransactionCopy(t)})
            store.Save()
            Return TransactionCopy(t)
        End Function

        ''' <summary>Commits the stored transaction; refuses an unknown or voided one.</summary>
        Public Function CommitTransaction(companyCode As String, transactionCode As String, documentType As DocumentType) As TransactionModel
            Dim store = TaxServiceStore.Load()
            Dim t = TransactionStored(store, companyCode, transactionCode, documentType)
            If t.status = DocumentStatus.Cancelled Then Throw New AvaTaxError("CannotModifyVoidedTransaction: Transaction '" & transactionCode & "' is voided")
            t.status = DocumentStatus.Committed
            store.Save()
            Return TransactionCopy(t)
        End Function

        ' The account's company with this code (the credentials are checked first).
        Private Function TransactionCompany(store As TaxServiceStore, companyCode As String) As CompanyModel
            Dim account = Authenticate(store)
            Dim company = store.companies.FirstOrDefault(Function(c) c.accountId = account.accountId AndAlso String.Equals(c.companyCode, companyCode, StringComparison.OrdinalIgnoreCase))
            If company Is Nothing Then Throw New AvaTaxError("CompanyNotFoundError: Company '" & companyCode & "' not found in account " & account.accountId)
            Return company
        End Function

        Private Shared Function TransactionFind(store As TaxServiceStore, company As CompanyModel, code As String, type As DocumentType) As TransactionModel
            Return store.transactions.FirstOrDefault(Function(x) x.companyId = company.id AndAlso x.code = code AndAlso x.type = type)
        End Function

        Private Function TransactionStored(store As TaxServiceStore, companyCode As String, code As String, type As DocumentType) As TransactionModel
            Dim t = TransactionFind(store, TransactionCompany(store, companyCode), code, type)
            If t Is Nothing Then Throw New AvaTaxError("EntityNotFoundError: Transaction '" & code & "' (" & type.ToString() & ") not found in company '" & companyCode & "'")
            Return t
        End Function

        Private Shared Function TransactionCopy(t As TransactionModel) As TransactionModel
            Return JsonConvert.DeserializeObject(Of TransactionModel)(JsonConvert.SerializeObject(t))
        End Function

        ''' <summary>One jurisdiction that taxes an address, with its rate.</summary>
        Private Class TransactionJurisdiction
            Public Type As JurisdictionType
            Public Code As String
            Public Name As String
            Public Country As String
            Public Region As String
            Public Rate As Decimal
        End Class

        ''' <summary>
        ''' The jurisdictions of the address's row in tax-rates.csv (by country, region and 5-digit postal code): the state
        ''' always, county, city and special where their rate is not zero. An address not in the file is refused.
        ''' </summary>
        Private Shared Function TransactionRatesFor(address As AddressLocationInfo) As List(Of TransactionJurisdiction)
            Dim country = If(address.country, "").Trim().ToUpperInvariant()
            If country = "" OrElse country = "USA" Then country = "US"
            Dim region = If(address.region, "").Trim().ToUpperInvariant()
            Dim zip = If(address.postalCode, "").Trim()
            If zip.Length > 5 Then zip = zip.Substring(0, 5)
            Dim row = AddressPlaces().FirstOrDefault(Function(p) p(0) = country AndAlso p(1) = region AndAlso p(2) = zip)
            If row Is Nothing Then
                Throw New AvaTaxError("JurisdictionNotFoundError: Unable to determine the taxing jurisdictions for the address " &
                                      If(address.line1, "") & ", " & If(address.city, "") & ", " & region & " " & If(address.postalCode, "") & ", " & country)
            End If
            Dim rate = Function(i As Integer) Decimal.Parse(row(i), CultureInfo.InvariantCulture)
            Dim result As New List(Of TransactionJurisdiction) From {
                New TransactionJurisdiction With {.Type = JurisdictionType.State, .Code = region, .Name = region, .Rate = rate(5)}}
            If rate(6) <> 0 Then result.Add(New TransactionJurisdiction With {.Type = JurisdictionType.County, .Code = row(3), .Name = row(3), .Rate = rate(6)})
            If rate(7) <> 0 Then result.Add(New TransactionJurisdiction With {.Type = JurisdictionType.City, .Code = row(4), .Name = row(4), .Rate = rate(7)})
            If rate(8) <> 0 Then result.Add(New TransactionJurisdiction With {.Type = JurisdictionType.Special, .Code = row(9), .Name = row(9), .Rate = rate(8)})
            For Each j In result
                j.Country = country
                j.Region = region
            Next
            Return result
        End Function

    End Class

End Namespace
