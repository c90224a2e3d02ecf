' The add-on's objects in the ERP database that are not user tables or fields
' (its user permissions).
Namespace Global.Valrabex.AvataxLogic

    Public Class DBObjects

        ''' <summary>Every permission id the screens check (Data.CheckUserHasPermission) and its name.</summary>
        Private Shared ReadOnly Permissions As String()() = {
            New String() {"AvataxSettings", "AvaTax settings"},
            New String() {"AvataxBulkAddress", "AvaTax bulk address validation"},
            New String() {"AvataxReconcile", "AvaTax reconcile"},
            New String() {"AvataxDGW", "AvaTax document generation wizard"},
            New String() {"AvataxCertCapture", "AvaTax exemption certificates"}}

        ''' <summary>
        ''' Registers the permissions that the ERP does not hold yet, so a second start adds nothing.
        ''' Only superusers hold a new permission until it is granted.
        ''' </summary>
        Public Shared Sub UserPermissionsCreate()
            For Each p In Permissions
                Try
                    Dim rs = Globals.RunQuery("DBObjectsPermissionFind", p(0))
                    Dim found = rs.RecordCount > 0
                    Globals.ReleaseObject(rs)
                    If Not found Then Globals.ReleaseObject(Globals.RunQuery("DBObjectsPermissionAdd", p(0), p(1)))
                Catch ex As Exception
                    Global.Avatax.Logger.Ex(ex, "UserPermissionsCreate " & p(0), True)
                End Try
            Next
        End Sub

    End Class

End Namespace
