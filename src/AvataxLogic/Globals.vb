' The add-on's shared state (ERP company and application, company localization,
' freight window) and the running of the library's query resources.
Imports System.Resources
Imports System.Runtime.InteropServices

Namespace Global.Valrabex.AvataxLogic

    Public Module Globals

        ''' <summary>The company's localization (OADM's laws set): "US" is LocUS (= USA), "GB" is LocGB.</summary>
        Public Enum CompanyLocalization
            Other = 0
            LocUS = 1
            USA = LocUS
            LocGB = 2
            US_ARGN = 3
        End Enum

        Public SBOCompany As SAPbobsCOM.Company
        Public SBOApplication As SAPbouiCOM.Application
        Public SapCompanyLocalization As CompanyLocalization = CompanyLocalization.Other

        ' Set while the add-on itself drives the freight window (form type 3007), which is then kept hidden.
        Public FreightWindowHide As Boolean
        Public FreightForm As SAPbouiCOM.Form

        Public LastFormDataEventObjectKey As String
        Public VisualCalculationBubbleEvent As Boolean = True

        ' The library's query texts: HANA.resx or SQL.resx by the company's database server type.
        Friend DbRes As ResourceManager

        Public Sub Init(company As SAPbobsCOM.Company, application As SAPbouiCOM.Application)
            SBOCompany = company
            SBOApplication = application
            DbRes = New ResourceManager(If(company.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB, "Avatax.HANA", "Avatax.SQL"), GetType(Globals).Assembly)

            Dim rs = RunQuery("GlobalsLocalizationGet")
            Dim code = If(rs.RecordCount > 0, rs.Fields.Item(0).Value.ToString.Trim.ToUpper, "")
            ReleaseObject(rs)
            ' "US" -> LocUS, "GB" -> LocGB; a code that is itself a member name (e.g. "US_ARGN") is that member.
            Dim loc As CompanyLocalization
            If Not IsNumeric(code) AndAlso ([Enum].TryParse("Loc" & code, True, loc) OrElse [Enum].TryParse(code, True, loc)) Then
                SapCompanyLocalization = loc
            Else
                SapCompanyLocalization = CompanyLocalization.Other
            End If
        End Sub

        ''' <summary>
        ''' Runs the query resource <paramref name="key"/> with {0}, {1}… filled from args (text
        ''' values with their quotes doubled) and returns the recordset.
        ''' </summary>
        Friend Function RunQuery(key As String, ParamArray args() As Object) As SAPbobsCOM.Recordset
            Dim values = args.Select(Function(a) If(TypeOf a Is String, CStr(a).Replace("'", "''"), a)).ToArray()
            Dim rs As SAPbobsCOM.Recordset = SBOCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(String.Format(DbRes.GetString(key), values))
            Return rs
        End Function

        Public Sub ReleaseObject(obj As Object)
            If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then Marshal.ReleaseComObject(obj)
        End Sub

    End Module

End Namespace
