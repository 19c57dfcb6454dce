''' <summary>
''' The host's part for a page with one grid: the session values a logged-in application keeps, the data service
''' in Application("WS"), and the answer to the grid's ReQuery. The table comes from the page's address.
''' </summary>
Public Class GridPage
    Inherits Page

    Protected WithEvents Grid1 As MyDataGrid

    ''' <summary>
    ''' This is True once Grid1_ReQuery has run in this request. OnLoadComplete reads it so that a
    ''' request whose grid raised no ReQuery is still queried.
    ''' </summary>
    Private m_bQueried As Boolean

    Protected ReadOnly Property Service() As DataService.DataService
        Get
            Return DirectCast(Application("WS"), DataService.DataService)
        End Get
    End Property

    Protected Overrides Sub OnPreInit(ByVal e As EventArgs)
        MyBase.OnPreInit(e)
        ' The lock makes the check and the creation one step, so concurrent first requests build a
        ' single DataService that every session then shares.
        Application.Lock()
        If Application("WS") Is Nothing Then Application("WS") = New DataService.DataService(SampleData.Build(), Server.MapPath("~/Mail"))
        Application.UnLock()
        ' SetDefault fills only keys that are still empty, so values a session already holds
        ' survive. With user 1 and PermissionsByRoles False, the grid builds settings keys such as
        ' 1.tblCustomers.ToolbarFullString.
        SetDefault("UserID", 1)
        SetDefault("UserIdOrRole", "1")
        SetDefault("UserRole", "Admin")
        SetDefault("PermissionsByRoles", False)
        SetDefault("WebPageSize", 10)
        SetDefault("AppFolder", Server.MapPath("~/"))
        SetDefault("ImagesFolder", Server.MapPath("~/Images"))
        SetDefault("DocumentsFolder", Server.MapPath("~/Documents"))
        SetDefault("TemplatesFolder", Server.MapPath("~/Templates"))
        SetDefault("Browser", Request.Browser.Browser)
        SetDefault("SelectRowByDblClick", True)
        ' Unlike the defaults, this is rewritten on every request, so the address decides the
        ' table. If gives tblOrders only when the DbTable parameter is absent; an empty value is
        ' kept as is.
        Session("DbTable") = If(Request.QueryString("DbTable"), "tblOrders")
    End Sub

    Private Sub SetDefault(ByVal sKey As String, ByVal oValue As Object)
        If Session(sKey) Is Nothing Then Session(sKey) = oValue
    End Sub

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        ' This runs after OnPreInit has stored the table. DefaultPage's OnInit calls this base
        ' first and only then lets BuildBoxes read Grid1.DbTable.
        Grid1.DbTable = CStr(Session("DbTable"))
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' The returned script is discarded. The call makes the page emit __doPostBack, which the
        ' grid's generated functions call.
        ClientScript.GetPostBackEventReference(Grid1, "")
    End Sub

    ''' <summary>
    ''' LoadComplete follows the raising of postback events, so by now any ReQuery the grid raised
    ''' has already set m_bQueried.
    ''' </summary>
    Protected Overrides Sub OnLoadComplete(ByVal e As EventArgs)
        MyBase.OnLoadComplete(e)
        ' A postback that asked the grid nothing (an editor, the picker's answer) still needs the grid's rows.
        If Not m_bQueried Then Grid1_ReQuery(Grid1, New MyDataGrid.ReQueryEventArgs("Refresh"))
    End Sub

    Protected Sub Grid1_ReQuery(ByVal sender As Object, ByVal e As MyDataGrid.ReQueryEventArgs) Handles Grid1.ReQuery
        m_bQueried = True
        ' A user-defined ExecuteSQL button: its statement, the bookmarks filled by the grid, runs on the store first.
        If e.Procedure Like "UDB_ExecuteSQL_*" Then
            Dim sButtonName As String = "", sOption As String = "", sStatement As String = "", sLastID As String = ""
            PSCommon.ParseUdbButtonLine(e.Procedure, sButtonName, sOption, sStatement, sLastID)
            Service.ExecuteSQL(Replace(sStatement, Chr(145), "'"))
        End If
        ' The SubTableSort_ prefix is 13 characters long, so Mid from 14 keeps the rest.
        ' SubTableSort_tblOrderItems|Price passes tblOrderItems|Price to Query.
        Grid1.Refresh(Query(Grid1.DbTable, Grid1.Filters, Grid1.SortedField, If(e.Procedure Like "SubTableSort_*", Mid(e.Procedure, 14), "")))
    End Sub

    ''' <summary>
    ''' The rows of a table after the grid's filters and sort, with what the grid reads beside them: its settings and
    ''' its sub-tables, one of them ordered when the grid asks for it ("tblOrderItems|Price").
    ''' </summary>
    Private Function Query(ByVal sTable As String, ByVal sFilters As String, ByVal sSortedField As String, ByVal sSubTableSort As String) As DataSet
        Dim ds As New DataSet()
        ' The lock is held across every read of the shared store, so other code locking the same
        ' DataSet cannot change it mid-query.
        SyncLock Service.Store
            Dim dtStore As DataTable = Service.Store.Tables(sTable)
            Dim sWhere As String = FiltersToWhere(sFilters, dtStore)
            Dim dt As DataTable = dtStore.Clone()
            For Each oRow As DataRow In dtStore.Select(sWhere)
                dt.ImportRow(oRow)
            Next
            ds.Tables.Add(dt)
            ' The sort is applied only when the field, minus a trailing DESC, is a column. Amount
            ' DESC checks Amount, and an unknown field keeps the store's order.
            If sSortedField > "" AndAlso dt.Columns.Contains(Replace(sSortedField, " DESC", "")) Then
                Dim dtSorted As DataTable = Grid1.SortByView(ds, sSortedField).ToTable()
                dt.Rows.Clear()
                For Each oRow As DataRow In dtSorted.Rows
                    dt.ImportRow(oRow)
                Next
            End If
            dt.ExtendedProperties("SQL") = "SELECT * FROM " & sTable & If(sSortedField > "", " ORDER BY " & sSortedField, "")
            dt.ExtendedProperties("WHERE") = sWhere
            Dim sFields As String = ""
            For Each oColumn As DataColumn In dt.Columns
                sFields &= If(sFields > "", "~", "") & oColumn.ColumnName & "|" & oColumn.Caption & "|1"
            Next
            dt.ExtendedProperties("FieldsFullString") = sFields
            dt.ExtendedProperties("TotalsLine") = TotalsLine(dt)
            If dtStore.ExtendedProperties.Contains("SubTables") Then
                ds.ExtendedProperties("SubTables") = dtStore.ExtendedProperties("SubTables")
                ' Only the first |-field of each ~ entry, the table name, is read here. The
                ' tblOrders setting adds copies of tblOrderItems and tblCustomers after the main
                ' table.
                For Each sEntry As String In Split(CStr(dtStore.ExtendedProperties("SubTables")), "~")
                    Dim dtSub As DataTable = Service.Store.Tables(Split(sEntry, "|")(0)).Copy()
                    ds.Tables.Add(dtSub)
                    ' Only DefaultView is sorted, so the rows keep their order. The value
                    ' tblOrderItems|Price matches the tblOrderItems pattern and sets the sort to
                    ' Price.
                    If sSubTableSort Like dtSub.TableName & "|*" Then dtSub.DefaultView.Sort = Split(sSubTableSort, "|")(1)
                Next
            End If
            ds.Tables.Add(Service.Store.Tables("tblSettings").Copy())
        End SyncLock
        Return ds
    End Function

    ''' <summary>"Amount=1234,5~Qty=12": the sums of the numeric columns, in the page's culture.</summary>
    Private Shared Function TotalsLine(ByVal dt As DataTable) As String
        Dim sLine As String = ""
        For Each oColumn As DataColumn In dt.Columns
            If oColumn.DataType Is GetType(Decimal) OrElse (oColumn.DataType Is GetType(Integer) AndAlso oColumn.ColumnName <> "ID") Then
                ' SUM over no rows yields DBNull, which CStr cannot convert, so an empty table
                ' writes 0 instead.
                sLine &= If(sLine > "", "~", "") & oColumn.ColumnName & "=" & CStr(If(dt.Rows.Count > 0, dt.Compute("SUM(" & oColumn.ColumnName & ")", ""), 0))
            End If
        Next
        Return sLine
    End Function

    ''' <summary>
    ''' Turns the grid's Filters ("1|AND||Name|Contains|abc|~...") into a DataTable filter expression: the checked
    ''' lines, values quoted as literals of their column's type.
    ''' </summary>
    Private Shared Function FiltersToWhere(ByVal sFilters As String, ByVal dt As DataTable) As String
        Dim sWhere As String = ""
        ' A line's fields by position are 0 the on flag, 1 AND or OR, 3 the column, 4 the operator
        ' and 5 the value. A Nothing Filters string becomes one empty line, which is skipped.
        For Each sLine As String In Split(If(sFilters, ""), "~")
            Dim aParts() As String = Split(sLine, "|")
            ' Lines with fewer than six fields, unchecked lines and columns the table lacks are
            ' all skipped.
            If UBound(aParts) < 5 OrElse aParts(0) <> "1" OrElse Not dt.Columns.Contains(aParts(3)) Then Continue For
            Dim oColumn As DataColumn = dt.Columns(aParts(3))
            Dim sField As String = "[" & oColumn.ColumnName & "]"
            Dim sValue As String = aParts(5)
            Dim sText As String = "Convert(" & sField & ", 'System.String')"
            ' Apostrophes are doubled, and [ * % are bracketed so they match literally. The [ is
            ' replaced first so brackets added later are not escaped again; for example, 50%
            ' becomes 50[%].
            Dim sLike As String = Replace(Replace(Replace(Replace(sValue, "'", "''"), "[", "[[]"), "*", "[*]"), "%", "[%]")
            Dim sCondition As String
            Select Case aParts(4)
                Case "Contains" : sCondition = sText & " LIKE '%" & sLike & "%'"
                Case "Not contains" : sCondition = "NOT " & sText & " LIKE '%" & sLike & "%'"
                Case "Starts with" : sCondition = sText & " LIKE '" & sLike & "%'"
                Case "Not starts with" : sCondition = "NOT " & sText & " LIKE '" & sLike & "%'"
                Case "Ends with" : sCondition = sText & " LIKE '%" & sLike & "'"
                Case "Not ends with" : sCondition = "NOT " & sText & " LIKE '%" & sLike & "'"
                Case "LIKE" : sCondition = sText & " LIKE '" & Replace(sValue, "'", "''") & "'"
                Case "NOT LIKE" : sCondition = "NOT " & sText & " LIKE '" & Replace(sValue, "'", "''") & "'"
                Case "=", "<>", ">", ">=", "<", "<="
                    sCondition = sField & " " & aParts(4) & " " & Literal(oColumn, sValue)
                Case Else : Continue For
            End Select
            sWhere &= If(sWhere > "", " " & If(aParts(1) = "OR", "OR", "AND") & " ", "") & "(" & sCondition & ")"
        Next
        Return sWhere
    End Function

    Private Shared Function Literal(ByVal oColumn As DataColumn, ByVal sValue As String) As String
        If oColumn.DataType Is GetType(DateTime) AndAlso IsDate(sValue) Then
            ' DataTable expressions take dates as #MM/dd/yyyy# in the invariant culture, so the
            ' time part is dropped.
            Return "#" & CDate(sValue).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & "#"
        ElseIf oColumn.DataType Is GetType(Boolean) Then
            ' Only 1, true in any case, or Да count as true. Any other text gives false.
            Return If(sValue = "1" OrElse LCase(sValue) = "true" OrElse sValue = "Да", "true", "false")
        ElseIf oColumn.DataType IsNot GetType(String) AndAlso IsNumeric(sValue) Then
            ' Numbers are rewritten with a dot as the decimal point. In a comma culture, 1234,5 is
            ' read as 1234.5 and goes out as 1234.5.
            Return CDbl(sValue).ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return "'" & Replace(sValue, "'", "''") & "'"
    End Function

End Class
