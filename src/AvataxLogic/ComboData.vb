' Fills the settings screen's combo boxes of the tax modes and of the company's dimensions.
Namespace Global.Valrabex.AvataxLogic

    Public Class ComboData

        ''' <summary>The tax modes; the value is what U_taxMode stores (AvataxSettings.ModeValues).</summary>
        Public Shared Sub ComboFillAvataxModes(pCombo As SAPbouiCOM.ComboBox)
            Fill(pCombo, {"Disabled", "Disabled"}, {"Freight", "Tax as freight"}, {"LineItem", "Tax as line item"},
                 {"ExternalTax", "Sales tax code (third party)"}, {"EventSpecific", "Event specific"})
        End Sub

        ''' <summary>The company's active cost accounting dimensions (ODIM), after 0 for none.</summary>
        Public Shared Sub ComboFillDimensions(pCombo As SAPbouiCOM.ComboBox)
            Dim rs As SAPbobsCOM.Recordset = Nothing
            Try
                Fill(pCombo, {"0", "None"})
                rs = Globals.RunQuery("ComboDataDimensionsGet")
                While Not rs.EoF
                    pCombo.ValidValues.Add(rs.Fields.Item("DimCode").Value.ToString, rs.Fields.Item("DimDesc").Value.ToString)
                    rs.MoveNext()
                End While
            Catch ex As Exception
                Global.Avatax.Logger.Ex(ex, "ComboFillDimensions", False)
            Finally
                Globals.ReleaseObject(rs)
            End Try
        End Sub

        Private Shared Sub Fill(pCombo As SAPbouiCOM.ComboBox, ParamArray entries()() As String)
            Global.Avatax.ComboData.ClearValidValues(pCombo.ValidValues)
            For Each e In entries
                pCombo.ValidValues.Add(e(0), e(1))
            Next
        End Sub

    End Class

End Namespace
