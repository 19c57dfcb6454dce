' Binds a DataSet to the inner grid and lays out how the grid looks and behaves around that
' binding. Refresh reads the named table, its extended properties and the optional settings table.
' It then binds, corrects the page and selection, and brings back the row remembered in session.
' The grid's Init, Load, DataBinding, ItemCreated and PreRender handlers handle several jobs: page
' size, the first query, record counts, pager and delete scripts, and merged cells. Helpers turn
' the rendered items back into arrays or a new DataSet. Session keys built from the table name
' carry state between requests.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Imports PSCommon
Imports PSCommon.MArraysAndCollections
Imports PSCommon.MDataGrid.DataGridTemplateColumn
Imports PSCommon.MDatasets
Imports PSCommon.MDatasets.MColumns
Imports PSCommon.MDictionary
Imports PSCommon.MGrid
Imports PSCommon.MGrid.DataGridHyperLinkColumn
Imports PSCommon.MGrid.MColumns
Imports PSCommon.MNumbers
Imports PSCommon.MStrings



Partial Public Class MyDataGrid : Inherits WebControl : Implements IPostBackEventHandler

    ''' <summary>
    ''' Rebinds the grid to one table of the DataSet, the one named by DbTable. A null or table-less
    ''' DataSet leaves the grid untouched. On Error Resume Next lets every later step run even when
    ''' an earlier one fails, for example when the table is missing.
    ''' </summary>
    Public Sub Refresh(dsSource As DataSet)
        On Error Resume Next
        Dim sError As String
        Dim sFieldsFullString As String
        Dim sTableName As String
        Dim bDataBound As Boolean
        Dim MainTable As DataTable
        Dim sIndexField As String

        If dsSource Is Nothing Then Return
        If dsSource.Tables.Count = 0 Then Return

        sTableName = Me.DbTable
        Page.Session("LastTable") = sTableName
        MainTable = dsSource.Tables(sTableName)

        ' ReadSettings runs before the extended properties are read, because it can change DbTable
        ' and the footer and sorting options used by the binding.
        If dsSource.Tables.Contains("tblSettings") Then
            ReadSettings(dsSource)
        End If

        sIndexField = "ID"

        ' A table without an "ID" column falls back to its first column as the key. When "ID"
        ' exists, the key field is left as it already was.
        If MDatasets.FieldExistsInDataTable(MainTable, sIndexField, "", "") = False Then
            If MainTable.Columns.Count > 0 Then
                grdMain.DataKeyField = _
                    MainTable.Columns(0).ColumnName
            End If
        End If

        Me.SQL = _
              ReadExtendedProperty(MainTable, _
                                  "SQL", False)

        Me.WHERE = _
            ReadExtendedProperty(MainTable, _
                                "WHERE", False)

        m_sTotalsLine = ReadExtendedProperty(MainTable, "TotalsLine", False)
        ' The totals line is reformed into a field list with "~" and "=" as separators, for the
        ' footer to use.
        m_sTotalsFields = ReformFullString(m_sTotalsLine, "0", "~", "=")

        sFieldsFullString = _
            ReadExtendedProperty(MainTable, "FieldsFullString", False)
        ' The field string is stored under the table's name in session, so other requests for the
        ' same table can read it.
        Page.Session(sTableName & ".FieldsFullString") = sFieldsFullString

        grdMain.DataMember = sTableName
        grdMain.DataSource = dsSource
        grdMain.DataBind()

        If Err.Number <> 0 Then
            sError = CStr(Err.Number) & ": " & Err.Description
        End If

        ' A new data source may have fewer pages, so a page index past the last page restarts at 0,
        ' and the grid is rebound only if this or the selection changed.
        If grdMain.CurrentPageIndex <> 0 And grdMain.CurrentPageIndex >= grdMain.PageCount Then
            grdMain.CurrentPageIndex = 0
            bDataBound = True
        End If

        ' A selection of -1 with at least one row becomes row 0. Any other non-zero index is kept.
        If grdMain.SelectedIndex <> 0 Then
            If grdMain.SelectedIndex = -1 And _
                    dsSource.Tables(sTableName).Rows.Count > 0 Then
                grdMain.SelectedIndex = 0
                bDataBound = True
            End If
        End If

        ' Err is cleared so the error text above reflects only the first binding.
        If bDataBound Then
            Err.Number = 0
            grdMain.DataBind()
        End If

        CreateLeftPanelControls(LeftPanelFilters)

        ' These navigation procedures set the selection themselves and return before the
        ' remembered key below can override it. PreviousPage lands on the last row of the page
        ' just shown.
        If m_sProcedure = "MoveFirst" Then
            grdMain.SelectedIndex = 0
            Return
        ElseIf m_sProcedure = "MoveLast" Then
            grdMain.SelectedIndex = grdMain.Items.Count - 1
            Return
        ElseIf m_sProcedure = "PreviousPage" Then
            grdMain.SelectedIndex = grdMain.Items.Count - 1
            Return
        End If

        Dim sKeyFieldValue As String
        Dim iRowIndex As Integer
        ' The key of the last selected row is stored per table in session. An empty value or "0"
        ' means there is nothing to restore.
        sKeyFieldValue = CStr(Page.Session(sTableName & "|KeyFieldValue"))

        If sKeyFieldValue > "" And _
           sKeyFieldValue <> "0" Then
            iRowIndex = GetRowIndexByText(sKeyFieldValue, False)
            If iRowIndex > -1 Then
                grdMain.SelectedIndex = iRowIndex
            Else
                grdMain.CurrentPageIndex = 0
                grdMain.SelectedIndex = 0
                Page.Session(DbTable & "|KeyFieldValue") = ""
                OnReQuery(New ReQueryEventArgs(""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads per-table options from the "tblSettings" table into the Settings dictionary. Keys are
    ''' built as "&lt;table&gt;.&lt;option&gt;" or "&lt;user or
    ''' role&gt;.&lt;table&gt;.&lt;option&gt;". For example, role "admin" and table "Orders" read
    ''' "admin.Orders.AllowSort", which defaults to "1".
    ''' </summary>
    Public Sub ReadSettings(dsSource As DataSet)
        On Error Resume Next
        Dim sFilters As String
        Dim sUserIdOrRole As String
        Dim sTableName As String
        Dim sAllowSortKey As String
        Dim sKeyForSort As String
        Dim sCaption As String

        sUserIdOrRole = HttpContext.Current.Session("UserIdOrRole")

        sTableName = HttpContext.Current.Session("DbTable")
        ' The table name from the session, when it holds one, overrides the control's own DbTable.
        If sTableName = "" Then sTableName = DbTable
        ' DbTable is written back so every later key, and the caller's Refresh, use the same table
        ' name.
        DbTable = sTableName

        Settings = FillDictionaryByDataTable(dsSource.Tables("tblSettings"))

        sCaption = GetDicItem(Settings, DbTable & ".Caption", "")

        If sCaption > "" Then
            TableCaption = sCaption
        Else
            TableCaption = DbTable
        End If

        TableDescription = GetDicItem(Settings, DbTable & ".TableDescription", "")

        sAllowSortKey = _
            HttpContext.Current.Session("UserIdOrRole") & "." & sTableName & _
                ".AllowSort"
        m_sAllowSort = GetDicItem(Settings, sAllowSortKey, "1")

        grdMain.AllowSorting = CBoolPS(m_sAllowSort)

        sKeyForSort = GetKeyForSort(sUserIdOrRole, sTableName, ChooseMode, "")

        ' The sort column is remembered in session under a key that also depends on ChooseMode, so
        ' choosing and editing keep separate sort orders.
        SortedField = CStr(Page.Session(sKeyForSort))

        Colorize = GetDicItem(Settings, sTableName & ".Colorize", "")

        LeftPanelFilters = GetDicItem(Settings, sUserIdOrRole & "." & sTableName & ".LeftPanelFilters", "")

        ' Filters apply only outside ChooseMode. A filter saved in session for the table wins.
        ' Otherwise the settings entry keyed by UserId, not UserIdOrRole, is used.
        If Not ChooseMode Then  ' to Edit or Add
            sFilters = CStr(Page.Session(sTableName & ".Filters"))
            If sFilters = "" Then
                sFilters = HttpContext.Current.Session("UserId") & "." & sTableName & ".Filters"
                sFilters = GetDicItem(Settings, sFilters, "")
            End If
            Filters = sFilters
        End If

        Totals = GetDicItem(Settings, sTableName & ".Totals", "")

        ' The footer is shown only when the table has a Totals setting.
        If Totals > "" Then
            grdMain.ShowFooter = True
        Else
            grdMain.ShowFooter = False
        End If

        GridColBackColors = ReadExtendedProperty(dsSource.Tables(sTableName), "GridColBackColors", False)

        GridColForeColors = ReadExtendedProperty(dsSource.Tables(sTableName), "GridColForeColors", False)


        SubTables = ReadExtendedProperty(dsSource, "SubTables", False)
    End Sub

    ''' <summary>
    ''' CellValue and CellText delegate to MGrid, which reads a value from a rendered cell or by
    ''' column and row position.
    ''' </summary>
    Public Function CellValue(Cell As TableCell) As String
        CellValue = MGrid.GetCellValue(grdMain, Cell)
    End Function

    Public Function CellText(iCellIndex As Integer, Optional iRowIndex As Integer = -1) As String
        CellText = MGrid.GetCellText(grdMain, iCellIndex, iRowIndex)
    End Function

    ''' <summary>
    ''' Returns one value per item on the current page for the given column. ReDim to -1 makes a
    ''' grid with no items return an empty array rather than Nothing.
    ''' </summary>
    Public Function GetArrayOfRows(iColIndex As Integer) As String()
        Dim sArray() As String
        Dim i As Integer

        ReDim sArray(-1)

        For i = 0 To grdMain.Items.Count - 1
            ReDim Preserve sArray(i)
            sArray(i) = CellValue(grdMain.Items(i).Cells(iColIndex))
        Next

        GetArrayOfRows = sArray
    End Function

    ''' <summary>
    ''' Copies the rendered rows of the current page into a new one-table DataSet. The dataset and
    ''' the table are named after the control ID unless the grid has a DataMember. Edit and button
    ''' columns are skipped.
    ''' </summary>
    Public Function BuildDatasetOnItems() As DataSet
        Dim sColumnName As String
        Dim CellObject() As Object
        Dim iColumnsCount As Integer
        Dim c As Integer
        Dim iVisibleColIndex As Integer
        Dim ds As DataSet
        Dim i As Integer
        Dim gridCol As DataGridColumn
        Dim sGridCol As String
        Dim sDataMember As String

        sColumnName = ""
        iVisibleColIndex = 0

        ds = New DataSet(AfterCapital(Me.ID, True))

        If grdMain.DataMember > "" Then
            sDataMember = grdMain.DataMember
        Else
            sDataMember = AfterCapital(Me.ID, True)
        End If

        ds.Tables.Add(sDataMember)

        For c = 0 To grdMain.Columns.Count - 1
            sGridCol = grdMain.Columns(c).GetType.Name

            If Not sGridCol = "EditCommandColumn" And _
                Not sGridCol = "ButtonColumn" Then
                gridCol = grdMain.Columns(c)
                sColumnName = GetColumnName(gridCol)
                ' Column types come from the grid, not from the source. A name containing "Date"
                ' or "DT" gives DateTime, right alignment gives Double, and anything else gives
                ' String.
                If sColumnName Like "*Date*" Or _
                   sColumnName Like "*DT*" Then
                    ds.Tables(0).Columns.Add(sColumnName, GetType(System.DateTime))
                ElseIf grdMain.Columns(c).ItemStyle.HorizontalAlign = HorizontalAlign.Right Then
                    ds.Tables(0).Columns.Add(sColumnName, GetType(System.Double))
                Else
                    ds.Tables(0).Columns.Add(sColumnName, GetType(System.String))
                End If

                iColumnsCount = iColumnsCount + 1
            End If

        Next

        ' One slot per kept column. The array is refilled for each row, and Rows.Add copies its
        ' values into a new row.
        ReDim CellObject(iColumnsCount - 1)

        For i = 0 To grdMain.Items.Count - 1
            iVisibleColIndex = 0
            For c = 0 To grdMain.Columns.Count - 1
                sGridCol = grdMain.Columns(c).GetType.Name
                gridCol = grdMain.Columns(c)
                sColumnName = GetColumnName(gridCol)

                ' The skip test and type tests must match the first loop exactly, so
                ' iVisibleColIndex lines up with the table's columns. For grid columns [Edit,
                ' Name, OrderDate, right-aligned Amount], slots 0–2 take Name, OrderDate and
                ' Amount.
                If Not sGridCol = "EditCommandColumn" And _
                   Not sGridCol = "ButtonColumn" Then
                    If sColumnName Like "*Date*" Or sColumnName Like "*DT*" Then
                        CellObject(iVisibleColIndex) = CDate(CellText(c, i))
                    ElseIf grdMain.Columns(c).ItemStyle.HorizontalAlign = HorizontalAlign.Right Then
                        CellObject(iVisibleColIndex) = Val(MyCDbl(CellText(c, i), ""))
                    Else
                        CellObject(iVisibleColIndex) = CellText(c, i)
                    End If

                    iVisibleColIndex = iVisibleColIndex + 1
                End If

            Next
            ds.Tables(0).Rows.Add(CellObject)
        Next

        BuildDatasetOnItems = ds
    End Function

    ''' <summary>
    ''' Sets up paging and the filter count before the grid loads any data.
    ''' </summary>
    Private Sub grdMain_Init(sender As Object, e As EventArgs) Handles grdMain.Init
        Dim sFiltersCountKey As String

        If grdMain.AllowPaging = True Then
            If Me.Context IsNot Nothing Then
                ' Under a request context, the page size comes from session "WebPageSize" when
                ' set. Without a context, only the pager button count is set, to 25.
                If Page.Session("WebPageSize") IsNot Nothing Then
                    grdMain.PageSize = Page.Session("WebPageSize")
                End If
            Else
                grdMain.PagerStyle.PageButtonCount = 25
            End If
            grdMain.PagerStyle.Visible = True
        End If

        If Me.Context IsNot Nothing Then
            ' The filter count is posted back in a hidden field named after the control. Val of a
            ' missing field gives 0, which falls back to the FiltersCount property.
            sFiltersCountKey = "hid" & AfterCapital(Me.ID, True) & "FiltersCount"
            m_iFiltersCount = Val(Page.Request(sFiltersCountKey))
        End If

        If m_iFiltersCount = 0 Then
            m_iFiltersCount = Me.FiltersCount
        End If


    End Sub

    Private Sub grdMain_Load(sender As Object, e As EventArgs) Handles grdMain.Load
        ' A table chosen elsewhere and left in session replaces DbTable. Removing the key makes
        ' the switch happen only once.
        If Page.Session("DbTable") > "" And Page.Session("DbTable") <> DbTable Then
            'Changing Left Navigator to Edit some other table
            ' Avoid Client-side switch that could exists if another table was entered
            DbTable = CStr(Page.Session("DbTable"))
            Page.Session.Remove("DbTable")
        End If

        ' On the first request the data is queried with the procedure "Load", and the selection
        ' handler runs once so dependent parts follow row 0.
        If Not Page.IsPostBack Then
            m_sProcedure = "Load"
            OnReQuery(New ReQueryEventArgs(m_sProcedure))
            Me.grdMain_SelectedIndexChanged(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub grdMain_PreRender(sender As Object, e As EventArgs) Handles grdMain.PreRender
        ' After an update or delete, the data is queried again. After an update the newly added
        ' record is selected, and the selection handler runs only if the selected key actually
        ' changed.
        If m_bUpdatePerformed Or m_bDeletePerformed Then
            OnReQuery(New ReQueryEventArgs("PreRender"))
            If m_bUpdatePerformed Then grdMain.SelectedIndex = GetRowIndexByText(AddedRecordKey, True)
            If Me.SelectedKey <> OldSelectedKey Then
                Me.grdMain_SelectedIndexChanged(Nothing, EventArgs.Empty)
            End If
        End If

        ' An out-of-range selection is pulled back to 0 and the selection handler runs again. With
        ' no items, 0 is also outside the range, so this happens on every render.
        If grdMain.SelectedIndex < 0 Or grdMain.SelectedIndex >= grdMain.Items.Count Then
            grdMain.SelectedIndex = 0
            Me.grdMain_SelectedIndexChanged(Nothing, EventArgs.Empty)
        End If

        Dim iGridCol As Integer
        Dim lnk As LinkButton
        Dim i As Integer
        iGridCol = GetDeleteButtonColumnIndex()

        If iGridCol > -1 Then
            For i = 0 To grdMain.Items.Count - 1
                ' The client-side Delete() function's return value decides whether the delete link
                ' posts back.
                lnk = CType(grdMain.Items(i).Cells(iGridCol).Controls(0), LinkButton)
                lnk.Attributes.Add("onclick", "return Delete()")
            Next
            grdMain.Columns(iGridCol).ItemStyle.ForeColor = Drawing.Color.OrangeRed
        End If

        Dim sMerge As String
        Dim iMergeCols() As String
        Dim c As Integer

        sMerge = Me.Merge

        If sMerge > "" Then
            ' Merge lists field names. GetFieldIndexes turns them into space-separated column
            ' indexes, and an empty result means no listed field is in the grid.
            sMerge = GetFieldIndexes(grdMain, sMerge, " ")
            If sMerge > "" Then
                iMergeCols = Split(sMerge, " ")

                For i = 0 To grdMain.Items.Count - 1
                    For c = 0 To UBound(iMergeCols)
                        ' Cells already hidden by an earlier span are skipped, so each run of
                        ' equal values is merged once, from its first row.
                        If grdMain.Items(i).Cells(CInt(iMergeCols(c))).Visible Then
                            SetMerge(i, CInt(iMergeCols(c)))
                        End If
                    Next
                Next
            End If
        End If

        ' In ChooseMode no row is shown as selected. This runs last, after the merge styling.
        If Me.ChooseMode = True Then grdMain.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Merges a run of equal cells down one column. For example, if rows 2, 3 and 4 hold the same
    ''' value, row 2's cell gets RowSpan 3 and rows 3 and 4 are hidden.
    ''' </summary>
    Private Sub SetMerge(iRow As Integer, iCol As Integer)
        Dim iSpan As Integer
        Dim i As Integer

        iSpan = GetRowSpanNumber(iRow, iCol)
        If iSpan > 1 Then
            grdMain.Items(iRow).Cells(iCol).RowSpan = iSpan
            For i = iRow + 1 To iRow + iSpan - 1
                grdMain.Items(i).Cells(iCol).Visible = False
            Next
            ' Because the merged cell spans several rows, it would not show the selected style.
            ' When the selected row lies inside the span, it gets a white fill and a 2-pixel gray
            ' border; otherwise it gets a thin light-gray border.
            If Not grdMain.SelectedItemStyle.BackColor.IsEmpty Then
                If grdMain.SelectedIndex >= iRow AndAlso grdMain.SelectedIndex < iRow + iSpan Then
                    grdMain.Items(iRow).Cells(iCol).BackColor = Drawing.Color.White
                    grdMain.Items(iRow).Cells(iCol).BorderColor = Drawing.Color.Gray
                    grdMain.Items(iRow).Cells(iCol).BorderWidth = Unit.Pixel(2)
                Else
                    grdMain.Items(iRow).Cells(iCol).BorderColor = Drawing.Color.LightGray
                    grdMain.Items(iRow).Cells(iCol).BorderWidth = Unit.Pixel(1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts how many consecutive rows from iRow share the same cell value, and returns at least
    ''' 1. Values A, A, B starting at row 0 give 2. The loop stops at the second-to-last item, so i
    ''' + 1 always exists.
    ''' </summary>
    Private Function GetRowSpanNumber(iRow As Integer, iCol As Integer) As Integer
        Dim sVal1, sVal2 As String
        Dim i As Integer

        GetRowSpanNumber = 1
        For i = iRow To grdMain.Items.Count - 2
            sVal1 = grdMain.Items(i).Cells(iCol).Text
            ' Cells whose Text is empty, such as template cells, are compared through CellValue
            ' instead.
            If sVal1 = "" Then sVal1 = CellValue(grdMain.Items(i).Cells(iCol))

            sVal2 = grdMain.Items(i + 1).Cells(iCol).Text
            If sVal2 = "" Then sVal2 = CellValue(grdMain.Items(i + 1).Cells(iCol))

            If sVal1 <> sVal2 Then
                Exit Function
            End If
            GetRowSpanNumber = GetRowSpanNumber + 1
        Next

    End Function

    ''' <summary>
    ''' Runs before each bind. It builds the columns and records the record count that the pager
    ''' uses.
    ''' </summary>
    Private Sub grdMain_DataBinding(sender As Object, e As EventArgs) Handles grdMain.DataBinding
        Dim SourceTable As DataTable

        SourceTable = GetSourceDataTable()

        If SourceTable IsNot Nothing AndAlso SourceTable.Rows.Count > 0 Then
            ' The first source row is kept in session under "MainTableRow".
            Me.Page.Session("MainTableRow") = SourceTable.Rows(0)
        End If

        If SourceTable IsNot Nothing Then
            Me.CreateColumns()

            If grdMain.AllowCustomPaging Then
                ' With custom paging the source holds only one page. The total comes from its
                ' "RecordCount" property and is given to the grid as VirtualItemCount.
                Me.RecordCount = _
                   CInt(ReadExtendedProperty(SourceTable, "RecordCount", False))
                grdMain.VirtualItemCount = Me.RecordCount
            Else
                Me.RecordCount = SourceTable.Rows.Count
            End If

            ClearFooters()
        End If

        If grdMain.AllowPaging Then
            If Context IsNot Nothing Then
                ' The pager is shown only when there is more than one page of records.
                If Me.RecordCount > grdMain.PageSize Then
                    grdMain.PagerStyle.Visible = True
                Else
                    grdMain.PagerStyle.Visible = False
                End If
            End If
        End If

        ' This is added to avoid DataGrid error 'Specified argument is out of range'
        ' when swithching between ASPX pages and Refreshing heavy postbacks
        If Not m_bEditOrAddPerformed And grdMain.EditItemIndex > -1 Then
            grdMain.EditItemIndex = -1
        End If

    End Sub


    ''' <summary>
    ''' Makes each numbered pager link post back through the client MyPostBack function with the
    ''' control ID and a zero-based page index.
    ''' </summary>
    Private Sub grdMain_ItemCreated(sender As Object, e As DataGridItemEventArgs) Handles grdMain.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then
            Dim objPageLink As Object
            Dim iPageLinkIndex As Integer

            For i As Integer = 0 To e.Item.Cells(0).Controls.Count - 1
                objPageLink = e.Item.Cells(0).Controls(i)
                If objPageLink IsNot Nothing Then
                    ' Only the numbered pager links are link buttons: DataGridLinkButton under .NET,
                    ' a plain LinkButton under Mono.
                    If TypeOf objPageLink Is LinkButton Then
                        Dim lnkButton As LinkButton = _
                            CType(objPageLink, LinkButton)

                        ' The link's argument is its one-based page, so link "3" maps to index 2; an
                        ' ellipsis link carries the first page of the range it opens.
                        iPageLinkIndex = Val(lnkButton.CommandArgument) - 1

                        ' The handler returns MyPostBack's result, so that function decides
                        ' whether the link's own postback still runs.
                        Dim eventReference As String = _
                            "return MyPostBack('" & Me.ID & "', 'PageIndexChanged_" & iPageLinkIndex & "');"

                        lnkButton.Attributes.Add("onclick", eventReference)
                    End If
                End If
            Next i
        End If
    End Sub

End Class
