' Own library class: look-ups cached during a run of the add-on.
Namespace Global.Valrabex.AvataxLogic

    Public Class Cache

        ''' <summary>Warehouses read during a run, by warehouse code.</summary>
        Public Shared ReadOnly CachedWarehouses As New Dictionary(Of String, Object)

        Public Shared Sub CachedWarehousesClear()
            CachedWarehouses.Clear()
        End Sub

    End Class

End Namespace
