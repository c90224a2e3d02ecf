' Client stand-in (UI API): opening a client form of a business object from the add-on (Application.OpenForm),
' activating a client menu from the add-on (Application.ActivateMenuItem) and the client's print (menu "520"),
' which here prints a line naming the active form's record instead of a document.
Namespace SAPbouiCOM

    ''' <summary>The client's business object forms by their object type (the ERP's object codes).</summary>
    Public Enum BoFormObjectEnum
        fo_Invoice = 13
        fo_InvoiceCreditMemo = 14
        fo_DeliveryNotes = 15
        fo_Return = 16
        fo_Order = 17
        fo_Quotation = 23
        fo_Drafts = 112
    End Enum

    Partial Public Class Application

        Shared Sub New()
            StandInConsole.ClientMenuActions("520") = AddressOf PrintActiveForm
        End Sub

        ''' <summary>Opens the client form of the object (the form of client-forms.xml with that ObjectType) with
        ''' the record of the key; an object without a client form is refused.</summary>
        Public Function OpenForm(formType As BoFormObjectEnum, objectType As String, objectKey As String) As Form
            Dim code = CStr(CInt(formType))
            Dim def = ClientForms.Definitions().Values.FirstOrDefault(Function(d) d.GetAttribute("ObjectType") = code)
            If def Is Nothing Then Throw New ArgumentException("Application.OpenForm: no client form of object " & code & " in client-forms.xml")
            Dim f = ClientForms.Open(Me, def.GetAttribute("FormType"), objectKey)
            If f Is Nothing Then Throw New InvalidOperationException("Application.OpenForm: the add-on cancelled the form's load")
            f.Select()
            Return f
        End Function

        ''' <summary>Clicks a menu as the user does: menu event before (the add-on may cancel), the client's
        ''' action of the menu, menu event after.</summary>
        Public Sub ActivateMenuItem(menuUid As String)
            If Not Menus.Exists(menuUid) AndAlso Not StandInConsole.ClientMenuActions.ContainsKey(menuUid) Then Throw New ArgumentException("Application.ActivateMenuItem: no menu " & menuUid)
            If Not RaiseMenuEvent(menuUid, True) Then Return
            Dim action As Action = Nothing
            If StandInConsole.ClientMenuActions.TryGetValue(menuUid, action) Then action()
            RaiseMenuEvent(menuUid, False)
        End Sub

        ''' <summary>The client's print of the active form's record (menu "520").</summary>
        Private Shared Sub PrintActiveForm()
            Dim f = Current.Forms.ActiveOrNothing
            If f Is Nothing Then Throw New InvalidOperationException("print: no active form")
            Dim key = ""
            Dim header = f.DataSources.DBDataSources.All.FirstOrDefault()
            If header IsNot Nothing AndAlso f.KeyField <> "" AndAlso header.Size > 0 Then key = header.GetValue(f.KeyField, header.Offset)
            Console.WriteLine("[print] {0} (form {1}): object {2} {3} {4}", f.Title, f.TypeEx, f.ObjectType, f.KeyField, key)
        End Sub

    End Class

End Namespace
