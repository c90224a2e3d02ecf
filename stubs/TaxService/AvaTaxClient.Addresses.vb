' Tax-service replacement: address resolution. Normalises the address and places it by the rates file's places
' (tax-rates.csv beside this dll: country, region, postal code → county, city, coordinates).
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Avalara.AvaTax.RestClient

    Partial Public Class AvaTaxClient

        ''' <summary>Street words written out in full: suffixes (at the end of the street), directions (after the number or at the end) and unit words.</summary>
        Private Shared ReadOnly AddressSuffixes As New Dictionary(Of String, String) From {
            {"ST", "STREET"}, {"STR", "STREET"}, {"AVE", "AVENUE"}, {"AV", "AVENUE"}, {"RD", "ROAD"}, {"BLVD", "BOULEVARD"},
            {"DR", "DRIVE"}, {"LN", "LANE"}, {"CT", "COURT"}, {"PL", "PLACE"}, {"HWY", "HIGHWAY"}, {"PKWY", "PARKWAY"},
            {"SQ", "SQUARE"}, {"TER", "TERRACE"}, {"CIR", "CIRCLE"}, {"WY", "WAY"}}
        Private Shared ReadOnly AddressDirections As New Dictionary(Of String, String) From {
            {"N", "NORTH"}, {"S", "SOUTH"}, {"E", "EAST"}, {"W", "WEST"}, {"NE", "NORTHEAST"}, {"NW", "NORTHWEST"}, {"SE", "SOUTHEAST"}, {"SW", "SOUTHWEST"}}
        Private Shared ReadOnly AddressUnits As New Dictionary(Of String, String) From {{"STE", "SUITE"}, {"APT", "APARTMENT"}, {"FL", "FLOOR"}}

        ''' <summary>
        ''' Resolves the address: upper case, trimmed, street words written out, the city, county and coordinates of
        ''' its postal code. Refuses (AvaTaxError) an empty street and a region/postal code pair it cannot place.
        ''' </summary>
        Public Function ResolveAddressPost(model As AddressValidationInfo) As AddressResolutionModel
            Authenticate(TaxServiceStore.Load())
            Dim line1 = AddressStreetNormalise(model.line1)
            If line1 = "" Then Throw New AvaTaxError("InvalidAddress: The address needs a street (line1)")
            Dim country = AddressText(model.country)
            If country = "" OrElse country = "USA" OrElse country = "UNITED STATES" Then country = "US"
            Dim region = AddressText(model.region)
            Dim zip = Regex.Match(AddressText(model.postalCode), "^(\d{5})(-\d{4})?$")
            Dim place = If(zip.Success, AddressPlaces().FirstOrDefault(Function(p) p(0) = country AndAlso p(1) = region AndAlso p(2) = zip.Groups(1).Value), Nothing)
            If place Is Nothing Then
                Throw New AvaTaxError("AddressNotGeocoded: The address cannot be placed: no postal code " & AddressText(model.postalCode) & " in " & region & ", " & country)
            End If
            Dim info = Globalization.CultureInfo.InvariantCulture
            Dim validated As New ValidatedAddressInfo With {
                .line1 = line1, .city = place(4), .region = region, .postalCode = zip.Value, .country = country,
                .latitude = Decimal.Parse(place(10), info), .longitude = Decimal.Parse(place(11), info)}
            Return New AddressResolutionModel With {.address = model, .validatedAddresses = New List(Of ValidatedAddressInfo) From {validated}}
        End Function

        ''' <summary>Upper case, trimmed, inner blanks made single.</summary>
        Private Shared Function AddressText(text As String) As String
            Return Regex.Replace(If(text, "").Trim().ToUpperInvariant(), "\s+", " ")
        End Function

        Private Shared Function AddressStreetNormalise(street As String) As String
            Dim words = AddressText(Regex.Replace(If(street, ""), "[.,]", " ")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To words.Length - 1
                Dim w = words(i)
                Dim isLast = i = words.Length - 1
                Dim nextWord = If(isLast, "", words(i + 1))
                If AddressDirections.ContainsKey(w) AndAlso (i = 1 OrElse isLast) Then
                    words(i) = AddressDirections(w)
                ElseIf AddressSuffixes.ContainsKey(w) AndAlso i > 0 AndAlso (isLast OrElse AddressDirections.ContainsKey(nextWord) OrElse AddressUnits.ContainsKey(nextWord) OrElse nextWord.StartsWith("#")) Then
                    words(i) = AddressSuffixes(w)
                ElseIf AddressUnits.ContainsKey(w) AndAlso i > 0 Then
                    words(i) = AddressUnits(w)
                End If
            Next
            Return String.Join(" ", words)
        End Function

        ''' <summary>The rows of tax-rates.csv (upper case), without its comment and header lines: country, region, postal
        ''' code, county, city, state/county/city/special rates, special name, latitude, longitude.</summary>
        Friend Shared Function AddressPlaces() As List(Of String())
            Dim file = Path.Combine(Path.GetDirectoryName(GetType(AvaTaxClient).Assembly.Location), "tax-rates.csv")
            Return IO.File.ReadAllLines(file).Where(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith("#")).Skip(1).
                Select(Function(l) l.Split(","c).Select(Function(v) v.Trim().ToUpperInvariant()).ToArray()).ToList()
        End Function

    End Class

End Namespace
