Imports System.Web.UI

''' <summary>
''' The test's own host page: the example's page, with the user taken from the address (?UserID=0 is a user who
''' is not logged in, ?PermissionsByRoles=true a user whose permissions come from the role), the results of the grid's host calls and the session values written under the form.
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
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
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
