' Look-ups cached during a run of the add-on.
Namespace Global.Valrabex.AvataxLogic

    Public Class Cache

        ''' <summary>Warehouses read during a run, by warehouse code.</summary>
        Public Shared ReadOnly CachedWarehouses As New Dictionary(Of String, Object)

        Public Shared Sub CachedWarehousesClear()
            CachedWarehouses.Clear()
        End Sub

        ''' <summary>The freights (OEXD) by expense code: their name (Key) and tax code (Value, U_VALRABEX_TAXCODE); Data.FreightsCacheLoad fills it.</summary>
        Public Shared ReadOnly CachedFreights As New Dictionary(Of String, KeyValuePair(Of String, String))

    End Class

End Namespace
