' Client stand-in (UI API): builds forms from the client's batch XML (the add-on's form resources and the
' stand-in's own client forms in stubs/client-forms.xml).
'
' The shape (one place for it; attributes not listed are ignored):
'   <Application><forms><action type="add"><form …>…</form></action></forms></Application>
'   <form uid= FormType= title= ObjectType= SupportedModes= mode= pane= KeyField=>
'       uid: the form's UniqueID (FormType defaults to it); ObjectType: the UDO code of a UDO form, or the
'       client's object type of a client form; mode: a BoFormMode name (default fm_OK_MODE); pane: the
'       pane level shown first (default 1); KeyField: the key column of a client form's records ("open <type> <key>").
'     <datasources>
'       <dbdatasources><action type="add"><datasource tablename="@TABLE"/>…</action></dbdatasources>
'       <userdatasources><action type="add"><datasource uid= type="dt_SHORT_TEXT" size=/>…</action></userdatasources>
'       <DataTables><DataTable Uid=><Columns><Column Uid= Type="ft_AlphaNumeric" MaxLength=/>…</Columns></DataTable>
'                   <DataTable Uid=><Query>SELECT …</Query></DataTable></DataTables>
'     </datasources>
'     <ChooseFromListCollection><action type="add"><ChooseFromList UniqueID= ObjectType= MultiSelection="0|1"/>…</action></ChooseFromListCollection>
'     <items><action type="add"><item …>…</item>…</action></items>
'     <DataBrowser BrowseBy="itemUid"/>
'   <item uid= type= left= top= width= height= from_pane= to_pane= linkto= enabled="0|1" visible="0|1"
'         AffectsFormMode="0|1" description=>
'       type: a BoFormItemTypes name of the stand-in (it_BUTTON, it_EDIT, it_COMBO_BOX, it_CHECK_BOX,
'       it_OPTION_BUTTON, it_STATIC, it_FOLDER, it_LINKED_BUTTON, it_GRID, it_MATRIX) or its number (0-9).
'       from_pane/to_pane: 0/0 = on every pane, else shown only while from_pane <= PaneLevel <= to_pane.
'     <specific caption= val_on= val_off= pane= group_with= ChooseFromListUID= ChooseFromListAlias=
'               LinkedObjectType= DataTable= SelectionMode=>
'       caption: buttons, static texts, check boxes, option buttons, folders; val_on/val_off: check boxes and
'       option buttons (the bound field's value when ticked/chosen); pane + group_with: folders (pressing one
'       shows its pane); DataTable: the data table a grid shows; SelectionMode: a BoMatrixSelect name.
'       <databind databound="1" table= alias=/>  table: a DB data source's table, a data table's Uid, or
'           empty for a user data source (alias = its uid); alias: the field / column.
'       <ValidValues><action type="add"><ValidValue value= description=/>…</action></ValidValues>  (combos)
'       <columns><action type="add"><column uid= type= title= description= editable= visible= width= val_on=
'           val_off= ChooseFromListUID= LinkedObjectType=><databind …/><ValidValues>…</ValidValues></column>…
'           </action></columns>  (matrices)
'     </specific>
Imports System.Xml

Namespace SAPbouiCOM

    Friend NotInheritable Class FormXml

        ''' <summary>Builds and opens the form of a &lt;form&gt; element (uid overrides its uid); a form with
        ''' that UniqueID already open is refused.</summary>
        Friend Shared Function Build(app As Application, f As XmlElement, Optional uid As String = Nothing) As Form
            If String.IsNullOrEmpty(uid) Then uid = f.GetAttribute("uid")
            If uid = "" Then Throw New ArgumentException("LoadBatchActions: a form without uid")
            Dim typeEx = If(f.HasAttribute("FormType"), f.GetAttribute("FormType"), uid)
            Dim form = app.Forms.Open(uid, typeEx)
            Try
                form.Title = f.GetAttribute("title")
                form.ObjectType = f.GetAttribute("ObjectType")
                form.KeyField = f.GetAttribute("KeyField")
                If f.HasAttribute("SupportedModes") Then form.SupportedModes = CInt(f.GetAttribute("SupportedModes"))
                If f.HasAttribute("pane") Then form.PaneLevel = CInt(f.GetAttribute("pane"))
                If f.HasAttribute("mode") Then form.Mode = ParseEnum(Of BoFormMode)(f.GetAttribute("mode"))

                For Each d As XmlElement In f.SelectNodes("datasources/dbdatasources//datasource")
                    form.DataSources.DBDataSources.Add(d.GetAttribute("tablename"))
                Next
                For Each d As XmlElement In f.SelectNodes("datasources/userdatasources//datasource")
                    Dim size = 0
                    Integer.TryParse(d.GetAttribute("size"), size)
                    form.DataSources.UserDataSources.Add(d.GetAttribute("uid"), ParseEnum(Of BoDataType)(d.GetAttribute("type")), size)
                Next
                For Each d As XmlElement In f.SelectNodes("datasources/DataTables//DataTable")
                    Dim t = form.DataSources.DataTables.Add(d.GetAttribute("Uid"))
                    For Each c As XmlElement In d.SelectNodes("Columns//Column")
                        Dim size = 254
                        Integer.TryParse(c.GetAttribute("MaxLength"), size)
                        t.Columns.Add(c.GetAttribute("Uid"), ParseEnum(Of BoFieldsType)(c.GetAttribute("Type")), size)
                    Next
                    Dim q = d.SelectSingleNode("Query")
                    If q IsNot Nothing AndAlso q.InnerText.Trim() <> "" Then t.ExecuteQuery(q.InnerText)
                Next
                For Each c As XmlElement In f.SelectNodes("ChooseFromListCollection//ChooseFromList")
                    Dim cfl = form.ChooseFromLists.Add(c.GetAttribute("UniqueID"), c.GetAttribute("ObjectType"))
                    cfl.MultiSelection = c.GetAttribute("MultiSelection") = "1"
                Next

                Dim groups As New List(Of Tuple(Of Item, String))
                For Each e As XmlElement In f.SelectNodes("items//item")
                    Dim g = AddItem(form, e)
                    If g <> "" Then groups.Add(Tuple.Create(form.Items.Item(e.GetAttribute("uid")), g))
                Next
                For Each g In groups
                    Dim sp = g.Item1.Specific
                    If TypeOf sp Is Folder Then CType(sp, Folder).GroupWith(g.Item2) Else CType(sp, OptionBtn).GroupWith(g.Item2)
                Next
                Dim browse = CType(f.SelectSingleNode("DataBrowser"), XmlElement)
                If browse IsNot Nothing Then form.BrowseBy = browse.GetAttribute("BrowseBy")
            Catch
                app.Forms.Discard(form)
                Throw
            End Try
            Return form
        End Function

        ''' <summary>Adds one item; returns its specific's group_with (or "").</summary>
        Private Shared Function AddItem(form As Form, e As XmlElement) As String
            Dim it = form.Items.Add(e.GetAttribute("uid"), ParseEnum(Of BoFormItemTypes)(e.GetAttribute("type")))
            it.Left = Int(e, "left") : it.Top = Int(e, "top") : it.Width = Int(e, "width") : it.Height = Int(e, "height")
            it.FromPane = Int(e, "from_pane") : it.ToPane = Int(e, "to_pane")
            it.LinkTo = e.GetAttribute("linkto")
            it.Description = e.GetAttribute("description")
            If e.GetAttribute("enabled") = "0" Then it.Enabled = False
            If e.GetAttribute("visible") = "0" Then it.Visible = False
            If e.GetAttribute("AffectsFormMode") = "0" Then it.AffectsFormMode = False
            Dim s = CType(e.SelectSingleNode("specific"), XmlElement)
            Dim sp = CType(it.Specific, ItemSpecific)
            If s Is Nothing Then Return ""
            Dim caption = s.GetAttribute("caption")
            Select Case True
                Case TypeOf sp Is Button : CType(sp, Button).Caption = caption
                Case TypeOf sp Is StaticText : CType(sp, StaticText).Caption = caption
                Case TypeOf sp Is CheckBox
                    Dim c = CType(sp, CheckBox)
                    c.Caption = caption
                    If s.HasAttribute("val_on") Then c.ValOn = s.GetAttribute("val_on")
                    If s.HasAttribute("val_off") Then c.ValOff = s.GetAttribute("val_off")
                Case TypeOf sp Is OptionBtn
                    Dim o = CType(sp, OptionBtn)
                    o.Caption = caption
                    If s.HasAttribute("val_on") Then o.ValOn = s.GetAttribute("val_on")
                    If s.HasAttribute("val_off") Then o.ValOff = s.GetAttribute("val_off")
                Case TypeOf sp Is Folder
                    CType(sp, Folder).Caption = caption
                    CType(sp, Folder).Pane = Int(s, "pane")
                Case TypeOf sp Is LinkedButton : CType(sp, LinkedButton).LinkedObjectType = s.GetAttribute("LinkedObjectType")
                Case TypeOf sp Is EditText
                    CType(sp, EditText).ChooseFromListUID = s.GetAttribute("ChooseFromListUID")
                    CType(sp, EditText).ChooseFromListAlias = s.GetAttribute("ChooseFromListAlias")
                Case TypeOf sp Is ComboBox : AddValidValues(CType(sp, ComboBox).ValidValues, s)
                Case TypeOf sp Is Grid
                    Dim g = CType(sp, Grid)
                    If s.HasAttribute("DataTable") Then g.DataTable = form.DataSources.DataTables.Item(s.GetAttribute("DataTable"))
                    If s.HasAttribute("SelectionMode") Then g.SelectionMode = ParseEnum(Of BoMatrixSelect)(s.GetAttribute("SelectionMode"))
                Case TypeOf sp Is Matrix
                    Dim m = CType(sp, Matrix)
                    If s.HasAttribute("SelectionMode") Then m.SelectionMode = ParseEnum(Of BoMatrixSelect)(s.GetAttribute("SelectionMode"))
                    For Each c As XmlElement In s.SelectNodes("columns//column")
                        AddColumn(m, c)
                    Next
            End Select
            Bind(sp.DataBind, s)
            Return s.GetAttribute("group_with")
        End Function

        Private Shared Sub AddColumn(m As Matrix, c As XmlElement)
            Dim type = If(c.HasAttribute("type"), ParseEnum(Of BoFormItemTypes)(c.GetAttribute("type")), BoFormItemTypes.it_EDIT)
            Dim col = m.Columns.Add(c.GetAttribute("uid"), type)
            If c.HasAttribute("title") Then col.TitleObject.Caption = c.GetAttribute("title")
            col.Description = c.GetAttribute("description")
            If c.GetAttribute("editable") = "0" Then col.Editable = False
            If c.GetAttribute("visible") = "0" Then col.Visible = False
            col.Width = Int(c, "width")
            If c.HasAttribute("val_on") Then col.ValOn = c.GetAttribute("val_on")
            If c.HasAttribute("val_off") Then col.ValOff = c.GetAttribute("val_off")
            col.ChooseFromListUID = c.GetAttribute("ChooseFromListUID")
            col.LinkedObjectType = c.GetAttribute("LinkedObjectType")
            AddValidValues(col.ValidValues, c)
            Bind(col.DataBind, c)
        End Sub

        Private Shared Sub AddValidValues(list As ValidValues, parent As XmlElement)
            For Each v As XmlElement In parent.SelectNodes("ValidValues//ValidValue")
                list.Add(v.GetAttribute("value"), v.GetAttribute("description"))
            Next
        End Sub

        Private Shared Sub Bind(bind As DataBind, parent As XmlElement)
            Dim d = CType(parent.SelectSingleNode("databind"), XmlElement)
            If d IsNot Nothing AndAlso d.GetAttribute("databound") = "1" Then bind.SetBound(True, d.GetAttribute("table"), d.GetAttribute("alias"))
        End Sub

        Private Shared Function Int(e As XmlElement, name As String) As Integer
            Dim v = 0
            Integer.TryParse(e.GetAttribute(name), v)
            Return v
        End Function

        ''' <summary>An enum value of the stand-in by its name or number; anything else is refused.</summary>
        Friend Shared Function ParseEnum(Of T As Structure)(text As String) As T
            Dim v As T = Nothing
            If [Enum].TryParse(text, v) AndAlso [Enum].IsDefined(GetType(T), v) Then Return v
            Throw New ArgumentException("LoadBatchActions: '" & text & "' is no " & GetType(T).Name & " of the stand-in")
        End Function
    End Class

End Namespace
