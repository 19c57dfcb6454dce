''' <summary>
''' The test's own host page: the example's page, with the user taken from the address (?UserID=0 is a user who
''' is not logged in, ?PermissionsByRoles=true a user whose permissions come from the role), editors of the kinds the
''' example lacks (?Date= and ?Flag= give their first values), the results of the grid's host calls and the session values
''' written under the form.
''' </summary>
Public Class HostCallsPage
    Inherits DalnoTixExample.DefaultPage

    Private m_sResults As String = ""
    Private m_sSession As String = ""

    Protected Overrides Sub OnPreInit(ByVal e As EventArgs)
        ' The session as the previous request left it, before this page's own work.
        For Each sKey As String In Session.Keys
            Dim oValue As Object = Session(sKey)
            m_sSession &= sKey & "=" & If(oValue Is Nothing OrElse TypeOf oValue Is String OrElse oValue.GetType().IsValueType, CStr(oValue), TypeName(oValue)) & vbLf
        Next
        MyBase.OnPreInit(e)
        If Request.QueryString("UserID") IsNot Nothing Then Session("UserID") = CInt(Request.QueryString("UserID"))
        If Request.QueryString("PermissionsByRoles") IsNot Nothing Then Session("PermissionsByRoles") = CBool(Request.QueryString("PermissionsByRoles"))
        If Request.QueryString("UserIdOrRole") IsNot Nothing Then Session("UserIdOrRole") = Request.QueryString("UserIdOrRole")
        If Request.QueryString("WebPageSize") IsNot Nothing Then Session("WebPageSize") = CInt(Request.QueryString("WebPageSize"))
        ' ?Setting=&Value= puts a setting into the store and ?Run= runs an UPDATE on it, as the host's own editors would.
        If Request.QueryString("Setting") IsNot Nothing Then Service.Store.Tables("tblSettings").Rows.Add(Request.QueryString("Setting"), Request.QueryString("Value"))
        If Request.QueryString("Run") IsNot Nothing Then Service.ExecuteSQL(Request.QueryString("Run"))
    End Sub

    Protected phRuleBoxes As PlaceHolder
    Private ReadOnly m_oDateBox As New DalnoTix.MyBox()
    Private ReadOnly m_oCheckBox As New DalnoTix.MyBox()
    Private ReadOnly m_oViewBox As New DalnoTix.MyBox()

    ''' <summary>Editors of the kinds the example's table lacks: a date editor, a check box and a read-only view.</summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' ?Navigate= : the host's navigator sends the grid to another table.
        If Request.QueryString("Navigate") IsNot Nothing Then Session("DbTable") = Request.QueryString("Navigate")
        phRuleBoxes.Controls.Add(m_oDateBox)
        phRuleBoxes.Controls.Add(m_oCheckBox)
        phRuleBoxes.Controls.Add(m_oViewBox)
        m_oDateBox.Init("tblOrders", "ShipDate", "DateTime", 0, "Отгрузка", "", 0, False, "", False)
        m_oDateBox.MainType = DalnoTix.MyBox.enMainType.DateOrTime
        m_oDateBox.NumberFormat = "dd.mm.yyyy"
        m_oCheckBox.Init("tblOrders", "Flag", "Boolean", 0, "Флаг", "", 0, False, "", False)
        m_oViewBox.Init("tblOrders", "Viewed", "String", 0, "Просмотр", "", 0, False, "", False, oValue:="только чтение", bOnlyView:=True)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        If IsPostBack Then
            Add("DateValue", m_oDateBox.Value)
        Else
            m_oDateBox.Value = Request.QueryString("Date")
            m_oCheckBox.Value = Request.QueryString("Flag")
        End If
        If Grid1.MainGrid.Items.Count < 2 Then Return
        Dim sKey, sCaption, sTip, sImage, sCommand, sParameter, sHotKey As String
        Dim bVisible, bEnabled As Boolean
        Grid1.ParseToolbarButtonLine("Add|ДОБАВИТЬ|Добавить|ADD|1|0|Cmd|Par|Ctrl+A", sKey, sCaption, sTip, sImage, bVisible, bEnabled, sCommand, sParameter, sHotKey)
        Dim dsItems As Data.DataSet = Grid1.BuildDatasetOnItems()
        Dim ds As New Data.DataSet()
        ds.Tables.Add(CType(Grid1.MainGrid.DataSource, Data.DataSet).Tables(Grid1.DbTable).Copy())
        Add("Fields", Grid1.GetFieldsFullString())
        Add("FieldNames", Grid1.GetFieldsFullString(True, False, False))
        Add("ItemRows", dsItems.Tables(0).Rows.Count)
        Add("ItemDate", CDate(dsItems.Tables(0).Rows(0)("OrderDate")).ToString("yyyy-MM-dd"))
        Add("ItemAmount", dsItems.Tables(0).Rows(0)("Amount"))
        Add("Customers", Join(Grid1.GetArrayOfRows(3), ","))
        Add("CellValue", Grid1.CellValue(Grid1.MainGrid.Items(1).Cells(4)))
        Add("CellText", Grid1.CellText(2, 1))
        Add("ColumnText", Grid1("Customer") & "/" & Grid1("4"))
        Add("MyColumns", Grid1.MyColumns("Amount").HeaderText)
        Add("SortByView", Grid1.SortByView(ds, "Amount DESC")(0)("ID"))
        Add("Toolbar", Join(New String() {sKey, sCaption, sTip, sImage, bVisible, bEnabled, sCommand, sParameter, sHotKey}, ","))
        Add("SelectedKey", Grid1.SelectedKey & "/" & Grid1.KeyFieldValue)
    End Sub

    Private Sub Add(ByVal sName As String, ByVal oValue As Object)
        m_sResults &= sName & "=" & CStr(oValue) & vbLf
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        MyBase.Render(writer)
        writer.Write("<pre id=""hostcalls"">" & Server.HtmlEncode(m_sResults) & "</pre>")
        writer.Write("<pre id=""session"">" & Server.HtmlEncode(m_sSession) & "</pre>")
    End Sub
End Class
