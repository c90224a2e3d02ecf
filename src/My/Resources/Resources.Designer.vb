Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class SQL
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Avatax.SQL", GetType(SQL).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property AvaTaxBiz01() As String
            Get
                Return ResourceManager.GetString("AvaTaxBiz01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvataxCommonBiz01() As String
            Get
                Return ResourceManager.GetString("AvataxCommonBiz01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvataxCommonBiz23() As String
            Get
                Return ResourceManager.GetString("AvataxCommonBiz23", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvataxCommonBiz55() As String
            Get
                Return ResourceManager.GetString("AvataxCommonBiz55", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvataxCommonBiz56() As String
            Get
                Return ResourceManager.GetString("AvataxCommonBiz56", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvataxCommonBiz57() As String
            Get
                Return ResourceManager.GetString("AvataxCommonBiz57", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property avataxSettingsBranches() As String
            Get
                Return ResourceManager.GetString("avataxSettingsBranches", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvaTaxUtils02() As String
            Get
                Return ResourceManager.GetString("AvaTaxUtils02", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvaTaxUtils03() As String
            Get
                Return ResourceManager.GetString("AvaTaxUtils03", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvaTaxUtils04() As String
            Get
                Return ResourceManager.GetString("AvaTaxUtils04", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BPAddressFilterValDateLE() As String
            Get
                Return ResourceManager.GetString("BPAddressFilterValDateLE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BPAddressFind() As String
            Get
                Return ResourceManager.GetString("BPAddressFind", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BPCount() As String
            Get
                Return ResourceManager.GetString("BPCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BpEcmFilter1() As String
            Get
                Return ResourceManager.GetString("BpEcmFilter1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BpEcmFilter2() As String
            Get
                Return ResourceManager.GetString("BpEcmFilter2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BpEcmFind() As String
            Get
                Return ResourceManager.GetString("BpEcmFind", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BpEcmGet() As String
            Get
                Return ResourceManager.GetString("BpEcmGet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BpGroupsGet() As String
            Get
                Return ResourceManager.GetString("BpGroupsGet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BpGroupsGetAll() As String
            Get
                Return ResourceManager.GetString("BpGroupsGetAll", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ComboData01() As String
            Get
                Return ResourceManager.GetString("ComboData01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ComboData02() As String
            Get
                Return ResourceManager.GetString("ComboData02", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentSeriesByObjectCode() As String
            Get
                Return ResourceManager.GetString("DocumentSeriesByObjectCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ComboData04() As String
            Get
                Return ResourceManager.GetString("ComboData04", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ComboData05() As String
            Get
                Return ResourceManager.GetString("ComboData05", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CommonCreateCreate01() As String
            Get
                Return ResourceManager.GetString("CommonCreateCreate01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CompanyUseBranches() As String
            Get
                Return ResourceManager.GetString("CompanyUseBranches", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DateFormat() As String
            Get
                Return ResourceManager.GetString("DateFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DgwParametersGetCodeByName() As String
            Get
                Return ResourceManager.GetString("DgwParametersGetCodeByName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DgwParametersSetFind() As String
            Get
                Return ResourceManager.GetString("DgwParametersSetFind", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FilterIn() As String
            Get
                Return ResourceManager.GetString("FilterIn", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FilterNumberEqual() As String
            Get
                Return ResourceManager.GetString("FilterNumberEqual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FilterStrEqual() As String
            Get
                Return ResourceManager.GetString("FilterStrEqual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FilterStrLike() As String
            Get
                Return ResourceManager.GetString("FilterStrLike", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FilterStrNotEqual() As String
            Get
                Return ResourceManager.GetString("FilterStrNotEqual", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FreightForBranchGet() As String
            Get
                Return ResourceManager.GetString("FreightForBranchGet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FreightsForBranches() As String
            Get
                Return ResourceManager.GetString("FreightsForBranches", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz01() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz02() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz02", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz03() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz03", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz04() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz04", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz05() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz05", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz06() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz06", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz07() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz07", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz11() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz11", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz12() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz12", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz13() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz13", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz14() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz14", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz15() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz15", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz16() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz16", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz17() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz17", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz18() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz18", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz19() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz19", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWiz20() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWiz20", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWizFilterDayOfMonth() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWizFilterDayOfMonth", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxDocGenWizFilterObjType() As String
            Get
                Return ResourceManager.GetString("frmAvataxDocGenWizFilterObjType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcileHistory01() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcileHistory01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcileHistory02() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcileHistory02", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments01() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments02() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments02", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments03() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments03", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments04() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments04", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments05() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments05", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments06() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments06", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments07() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments07", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments08() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments08", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments09() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments09", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments10() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments10", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments11() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments11", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments14() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments14", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxReconcilePostingDocuments15() As String
            Get
                Return ResourceManager.GetString("frmAvataxReconcilePostingDocuments15", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxSettings01() As String
            Get
                Return ResourceManager.GetString("frmAvataxSettings01", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxSettings02() As String
            Get
                Return ResourceManager.GetString("frmAvataxSettings02", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxSettings03() As String
            Get
                Return ResourceManager.GetString("frmAvataxSettings03", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxSettings04() As String
            Get
                Return ResourceManager.GetString("frmAvataxSettings04", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property frmAvataxSettings05() As String
            Get
                Return ResourceManager.GetString("frmAvataxSettings05", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property fromTableAsT0() As String
            Get
                Return ResourceManager.GetString("fromTableAsT0", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetBPDefaultShipToAddress() As String
            Get
                Return ResourceManager.GetString("GetBPDefaultShipToAddress", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetData06() As String
            Get
                Return ResourceManager.GetString("GetData06", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetData07() As String
            Get
                Return ResourceManager.GetString("GetData07", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetData08() As String
            Get
                Return ResourceManager.GetString("GetData08", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MasterDataUDOCountRow() As String
            Get
                Return ResourceManager.GetString("MasterDataUDOCountRow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReconcileFilterTaxCodeGB() As String
            Get
                Return ResourceManager.GetString("ReconcileFilterTaxCodeGB", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReconcileFilterTaxCodeUS() As String
            Get
                Return ResourceManager.GetString("ReconcileFilterTaxCodeUS", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UdfFromTableGetList() As String
            Get
                Return ResourceManager.GetString("UdfFromTableGetList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidateMarketingFieldExists() As String
            Get
                Return ResourceManager.GetString("ValidateMarketingFieldExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterEq() As String
            Get
                Return ResourceManager.GetString("WhereFilterEq", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterFullyPaid() As String
            Get
                Return ResourceManager.GetString("WhereFilterFullyPaid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterGt() As String
            Get
                Return ResourceManager.GetString("WhereFilterGt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterLt() As String
            Get
                Return ResourceManager.GetString("WhereFilterLt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterNe() As String
            Get
                Return ResourceManager.GetString("WhereFilterNe", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterNum() As String
            Get
                Return ResourceManager.GetString("WhereFilterNum", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterNumNe() As String
            Get
                Return ResourceManager.GetString("WhereFilterNumNe", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterPartiallyPaid() As String
            Get
                Return ResourceManager.GetString("WhereFilterPartiallyPaid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhereFilterUnpaid() As String
            Get
                Return ResourceManager.GetString("WhereFilterUnpaid", resourceCulture)
            End Get
        End Property
    End Class
End Namespace

Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Avatax.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property VALRABEX_Avatax_Cfl() As String
            Get
                Return ResourceManager.GetString("VALRABEX_Avatax_Cfl", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_AvaTaxBulkBpAddressValidator() As String
            Get
                Return ResourceManager.GetString("VALRABEX_AvaTaxBulkBpAddressValidator", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_AvaTaxConnSettings() As String
            Get
                Return ResourceManager.GetString("VALRABEX_AvaTaxConnSettings", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_AvaTaxDocGenWizard() As String
            Get
                Return ResourceManager.GetString("VALRABEX_AvaTaxDocGenWizard", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_AvaTaxMenu() As String
            Get
                Return ResourceManager.GetString("VALRABEX_AvaTaxMenu", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_AvaTaxReconcilePostingDocuments() As String
            Get
                Return ResourceManager.GetString("VALRABEX_AvaTaxReconcilePostingDocuments", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_AvaTaxSettings() As String
            Get
                Return ResourceManager.GetString("VALRABEX_AvaTaxSettings", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_AvaTaxValidateAddress() As String
            Get
                Return ResourceManager.GetString("VALRABEX_AvaTaxValidateAddress", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_EcmCertificates() As String
            Get
                Return ResourceManager.GetString("VALRABEX_EcmCertificates", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_EcmCustomers() As String
            Get
                Return ResourceManager.GetString("VALRABEX_EcmCustomers", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_EcmNewReq() As String
            Get
                Return ResourceManager.GetString("VALRABEX_EcmNewReq", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_EcmReq() As String
            Get
                Return ResourceManager.GetString("VALRABEX_EcmReq", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property VALRABEX_EcmViewData() As String
            Get
                Return ResourceManager.GetString("VALRABEX_EcmViewData", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
