' Own library class: fills the settings screen's combo boxes whose entries are the add-on's own.
Namespace Global.Valrabex.AvataxLogic

    Public Class ComboData

        ''' <summary>The tax modes; the value is what U_taxMode stores (AvataxSettings.ModeValues).</summary>
        Public Shared Sub ComboFillAvataxModes(pCombo As SAPbouiCOM.ComboBox)
            Fill(pCombo, {"Disabled", "Disabled"}, {"Freight", "Tax as freight"}, {"LineItem", "Tax as line item"},
                 {"ExternalTax", "Sales tax code (third party)"}, {"EventSpecific", "Event specific"})
        End Sub

        ''' <summary>The ERP's five cost accounting dimensions, and 0 for none.</summary>
        Public Shared Sub ComboFillDimensions(pCombo As SAPbouiCOM.ComboBox)
            Fill(pCombo, {"0", "None"}, {"1", "Dimension 1"}, {"2", "Dimension 2"}, {"3", "Dimension 3"}, {"4", "Dimension 4"}, {"5", "Dimension 5"})
        End Sub

        Private Shared Sub Fill(pCombo As SAPbouiCOM.ComboBox, ParamArray entries()() As String)
            Global.Avatax.ComboData.ClearValidValues(pCombo.ValidValues)
            For Each e In entries
                pCombo.ValidValues.Add(e(0), e(1))
            Next
        End Sub

    End Class

End Namespace
