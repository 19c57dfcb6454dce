' Renders the grid's filter panel and its left-hand panel of calendar and list filters as raw
' HTML, and holds small helpers for grid columns, footers and sorting. Filter conditions persist
' between requests as one session string per table: lines joined by "~", with each line's fields
' joined by "|". RenderFilters either parses that string or, when the session holds none, rebuilds
' it from the posted form fields of the previous render. Each element ID is built from Me.ID with
' a fixed prefix and the filter number, so the posted names match the rendered ones on the next
' request.
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI.HtmlControls
Imports PSCommon
Imports PSCommon.MKernel

Partial Public Class MyDataGrid
    Inherits System.Web.UI.WebControls.WebControl

#Region "Properties"

#Region "Controls Properties"

#End Region

#End Region


#Region "Variables"

#End Region

#Region "Rendering"

#Region "RenderFilters"

    ''' <summary>
    ''' Writes a hidden count field and, when the count is above zero, a table with one row per
    ''' filter line. Each row has a checkbox (unless in quick search), a field list, an operator
    ''' list, a value box, and optional delete and apply buttons. It also fills m_sFilters, which
    ''' the left panel reads later.
    ''' </summary>
    Private Sub RenderFilters(ByRef writer As HtmlTextWriter, Optional ByVal bQuickSearch As Boolean = False)
        Dim bWasFiltersVisible As Boolean
        Dim a_sFilters() As String
        Dim iFilter As Integer
        Dim a_sParts() As String
        Dim sOut As String = ""
        ReDim a_sFilters(-1)
        Dim sButton As String = ""
        Dim sDisabled As String = ""
        Dim sFilterLine As String

        ' Choose mode keeps its filters under a per-user session key, so they stay apart from the
        ' table's normal filters.
        If ChooseMode Then
            m_sFilters = Page.Session("ChooseMode." & Page.Session("UserId") & "." & DbTable & ".Filters")
        Else
            m_sFilters = Page.Session(DbTable & ".Filters")
        End If

        ' A count set earlier in the request is kept; otherwise the FiltersCount property supplies
        ' the default.
        If m_iFiltersCount = 0 Then m_iFiltersCount = FiltersCount
        If m_sFilters > "" Then
            a_sFilters = Split(m_sFilters, "~")
            ' When the toolbar string holds "FILTERSVISIBLE|0|", the count becomes zero. Only the
            ' hidden count field is then written, and no table.
            If MStrings.Contains(m_sToolbarFullString, "FILTERSVISIBLE|0|", False, 0) Then
                'Filters were not visible at render of previous request
                'Extra filters should not be shown up in this case
                m_iFiltersCount = 0
            Else
                m_iFiltersCount = UBound(a_sFilters) + 1
            End If
        Else
            ' Only an empty session string sets this flag. In that case each line's values come
            ' from the posted form, and m_sFilters is rebuilt from them.
            bWasFiltersVisible = True
            m_sFilters = ""
        End If

        ' The hidden field carries the number of rendered lines back with the form. Its ID uses
        ' the same AfterCapital(Me.ID) stem as every other filter element.
        Dim sFiltersCountID As String = "hid" & MStrings.AfterCapital(Me.ID, True) & "FiltersCount"

        sOut &= "<input type=""hidden"" id=""" & sFiltersCountID &
                """ name=""" & sFiltersCountID & """ value=""" & m_iFiltersCount & """ />" & vbCr

        If m_iFiltersCount > 0 Then
            sOut &= "<table border=""0"" id=""tbl" & MStrings.AfterCapital(Me.ID, True) &
                    "Filters"" cellspacing=""1"" style=""caret-color: transparent; margin:2px 0px 2px 2px;"">" &
                    vbCr
            sOut &= "<tr><td colspan=""9""><b>" & FILTERS_WORD & "</b></td></tr>" & vbCr
            Dim bFilterLineExists As Boolean
            Dim sFilterTR As String
            Dim sCheckBoxHTML As String
            Dim sFilterID_TR As String
            Dim sFilterID_CheckBox As String
            Dim sFilterID_FieldDDL As String
            Dim sFilterID_COpDDL As String
            Dim sFilterID_FindTXT As String

            Dim sCtrlID As String = "btn" & MStrings.AfterCapital(Me.ID, True) & "Find"
            Dim sFilterAtText As String
            Dim colCur As Object
            Dim sColTypeName As String
            Dim bGoodColumn As Boolean
            Dim sChecked As String
            Dim sField As String
            Dim sCOp As String
            Dim sFieldsDDL As String
            Dim sSelectedField As String
            Dim sCOpDDL As String
            Dim sTXT As String
            Dim sDeleteButton As String
            Dim iCol As Integer

            ' Filter numbers start at 1 and match the suffixes on the element IDs. The saved lines
            ' in a_sFilters are indexed from 0.
            For iFilter = 1 To m_iFiltersCount
                bFilterLineExists = True
                sChecked = ""
                sField = ""
                sCOp = ""
                sFilterAtText = ""
                sFilterLine = ""

                sFilterID_TR = "tr" & MStrings.AfterCapital(Me.ID, True) & "Filter" & iFilter
                sFilterID_CheckBox = "chk" & MStrings.AfterCapital(Me.ID, True) & "TurnOn" & iFilter
                sFilterID_FieldDDL = "ddl" & MStrings.AfterCapital(Me.ID, True) & "Field" & iFilter
                sFilterID_COpDDL = "ddl" & MStrings.AfterCapital(Me.ID, True) & "Op" & iFilter
                sFilterID_FindTXT = "txt" & MStrings.AfterCapital(Me.ID, True) & "Find" & iFilter

                ' Without an HTTP context there is no Request or Session data, so every line
                ' renders with empty values.
                If Not Context Is Nothing Then
                    If bWasFiltersVisible Then
                        'Filter line is empty now
                        'So, retrieve filter condition from the client
                        sChecked = IIf(Page.Request.Form(sFilterID_CheckBox) = "on", "1", "0")
                        sField = Page.Request.Form(sFilterID_FieldDDL)
                        sCOp = Page.Request.Form(sFilterID_COpDDL)
                        sFilterAtText = Page.Request.Form(sFilterID_FindTXT)

                        ' A line with neither a field nor a value is not stored in m_sFilters. It
                        ' still renders from its posted values, because the jump lands inside the
                        ' same block.
                        If sField = "" And sCOp = "" And sFilterAtText = "" Then
                            'Filter line is empty
                            GoTo SkipIfNull
                        ElseIf sField = "" And sFilterAtText = "" Then
                            GoTo SkipIfNull
                        End If

                        ' The stored layout is checked|AND||field|operator|value|. The third part
                        ' stays empty, and the trailing bar gives the split an extra empty part.
                        sFilterLine = sChecked & "|AND||" & sField & "|" & sCOp & "|" & sFilterAtText & "|"

                        m_sFilters &=
                            IIf(m_sFilters > "", "~", "") & sFilterLine
                    Else
                        ' Counts larger than the saved line list leave the extra lines blank, so
                        ' new lines render empty.
                        If UBound(a_sFilters) >= iFilter - 1 Then
                            sFilterLine = a_sFilters(iFilter - 1)

                            If sFilterLine > "" Then
                                ' A line in the form "ID=value" is shown as a checked "ID = value"
                                ' condition, and does not use the bar layout.
                                If sFilterLine Like "ID=*" Then
                                    sChecked = "1"
                                    sField = "ID"
                                    sCOp = "="
                                    sFilterAtText = MStrings.AfterEqual(sFilterLine, False)
                                Else
                                    ' With "1|AND||Name|Contains|abc|", the parts at 0, 3, 4 and 5
                                    ' give checked "1", field "Name", operator "Contains" and
                                    ' value "abc".
                                    a_sParts = Split(sFilterLine, "|")
                                    sChecked = a_sParts(0)
                                    sField = a_sParts(3)
                                    sCOp = a_sParts(4)
                                    sFilterAtText = a_sParts(5)
                                End If
                            Else
                                bFilterLineExists = False
                            End If
                        End If
                    End If
SkipIfNull:
                    ' When the field and operator are empty and the value is exactly two spaces,
                    ' the value is cleared. The line is also hidden whenever more than one line
                    ' exists.
                    If sField = "" And sCOp = "" And sFilterAtText = "  " Then
                        If m_iFiltersCount > 1 Then bFilterLineExists = False
                        sFilterAtText = ""
                    End If
                    ' "Contains" is the default operator for lines that have none.
                    If sCOp = "" Then sCOp = "Contains"
                End If

                If bFilterLineExists Then
                    sFilterTR = "<tr id=""" & sFilterID_TR & """>" & vbCr
                    ' Quick search draws no checkbox and treats every line as switched on.
                    If bQuickSearch Then
                        sChecked = "1"
                    Else
                        ' After an "AddFilter" request, the newly added last line copies the
                        ' posted checked state of the line above it.
                        If m_sProcedure = "AddFilter" AndAlso iFilter = m_iFiltersCount AndAlso m_iFiltersCount > 1 AndAlso
                           Page.Request.Form("chk" & MStrings.AfterCapital(Me.ID, True) & "TurnOn" & (iFilter - 1)) = "on" Then
                            sChecked = "1"
                        End If
                        sCheckBoxHTML = "<input type=""checkbox"" id=""" & sFilterID_CheckBox & """ name=""" & sFilterID_CheckBox & """"
                        sCheckBoxHTML += " class=""CTurnOn"" title=""Включить/Выключить фильтр""" & IIf(sChecked = "1", " checked", "")
                        sCheckBoxHTML += " onclick=""FilterTurnOn(" & sFilterID_CheckBox & ", " & sFilterID_FieldDDL & ", " &
                                         sFilterID_COpDDL & ", " & sFilterID_FindTXT & ")"" />" & vbCr
                        sFilterTR &= "<td>" & sCheckBoxHTML & "</td>" & vbCr
                    End If

                    ' Unchecked lines only get gray text. The controls stay enabled and are still
                    ' posted.
                    sDisabled = IIf(sChecked = "1", "", " style=""color: Gray;""")
                    sFieldsDDL = "<select id=""" & sFilterID_FieldDDL & """ name=""" & sFilterID_FieldDDL & """"
                    sFieldsDDL += " class=""CField""" & sDisabled & " title=""Поле таблицы"">" & vbCr

                    ' sField is reused inside the column loop below, so the saved field is kept
                    ' here for the selection check.
                    sSelectedField = sField
                    For iCol = 0 To grdMain.Columns.Count - 1
                        sField = ""
                        bGoodColumn = False

                        colCur = grdMain.Columns(iCol)
                        sColTypeName = TypeName(colCur)

                        ' Only a BoundColumn supplies a data field. Other column types qualify
                        ' only through a sort expression.
                        If sColTypeName = "BoundColumn" Then
                            sField = CType(colCur, BoundColumn).DataField
                        End If
                        ' A column is offered only when it is visible, has header text, and has
                        ' either a sort expression or a bound data field.
                        If colCur.Visible Then
                            If colCur.HeaderText > "" Then
                                If colCur.SortExpression > "" Then
                                    bGoodColumn = True
                                ElseIf sField > "" Then
                                    bGoodColumn = True
                                End If
                            End If
                        End If

                        ' Picture and file fields are never offered, even when they meet the
                        ' checks above.
                        If MDatasets.IsPicField(sField, "", True) = True Or MDatasets.IsFileField(sField, "", True) = True Then
                            bGoodColumn = False
                        End If

                        If bGoodColumn Then
                            ' The option value is the column's sort expression, which is the text
                            ' compared against the stored field name.
                            sFieldsDDL += "<option value=""" & colCur.SortExpression & """"

                            If colCur.SortExpression = sSelectedField Then
                                sFieldsDDL &= " selected"
                            ElseIf sField = "" And iCol > 0 Then
                                If grdMain.Columns(iCol - 1).SortExpression = "ID" Then
                                    'After ID column goes another column having empty sort expression.
                                    'It is hyperlink field

                                    sFieldsDDL &= " selected"
                                End If
                            End If

                            sFieldsDDL &= ">" &
                                          RemoveSortSign(colCur.HeaderText) & "</option>" & vbCr
                        End If
                    Next

                    sFieldsDDL &= "</select>"
                    sFilterTR &= "<td>" & sFieldsDDL & "</td>" & vbCr

                    ' sCOp picks the selected entry. The list mixes bare symbols with bar-joined
                    ' entries, and is passed as given to MHtml.GetHtmlForSelectElement.
                    sCOpDDL = MHtml.GetHtmlForSelectElement(sFilterID_COpDDL, sCOp, "COp", sDisabled, "Условие", "=", "<>",
                                                            ">", ">=", "<", "<=", "Contains|Содержит",
                                                            "Not contains|Не содержит", "Starts with|Начинается с",
                                                            "Not starts with|Не начинается с", "Ends with|Кончается на",
                                                            "Not ends with|Не кончается на", "LIKE", "NOT LIKE")
                    sFilterTR &= "<td>" & sCOpDDL & "</td>" & vbCr

                    sTXT = "<input type=""text"" id=""" & sFilterID_FindTXT & """ name=""" & sFilterID_FindTXT & """" &
                           sDisabled & " class=""CText"""
                    sTXT &= " title=""Искомое значение"""
                    ' Grids with more than five columns get a wider value box.
                    sTXT += IIf(grdMain.Columns.Count > 5, " size=""30""", "")
                    sTXT += IIf(sFilterAtText > "", " value=""" & MStrings.RemoveQuotes(sFilterAtText, False, False) & """", "")
                    ' Pressing Enter in the value box clicks the apply button through form1 and
                    ' cancels the default key action.
                    sTXT &= " onkeypress=""if (event.keyCode==13) {form1." & sCtrlID & ".click();event.returnValue=false;}"" />"
                    sFilterTR &= "<td>" & sTXT & "</td>" & vbCr

                    ' The delete button appears whenever there is more than one line, or when this
                    ' line is checked.
                    If m_iFiltersCount > 1 Or ((sField > "" And sFilterAtText > "") And sChecked = "1") Or sChecked = "1" Then
                        sDeleteButton = "<input type=""button"" id=""btnDeleteFilter" & iFilter & """ name=""btnDeleteFilter" & iFilter & """"
                        sDeleteButton &= " class=""CDeleteFilter"" title=""Удалить фильтр"" onclick=""DeleteFilter(" &
                                   iFilter & ");"" />" & vbCr
                        sFilterTR &= "<td align=""left"">" & sDeleteButton & "</td>" & vbCr
                    End If
                    ' Only the first rendered line gets the apply button. Later lines get an empty
                    ' cell so the columns stay aligned.
                    If sButton = "" Then
                        sButton = "<input type=""button"" id=""" & sCtrlID & """ name=""" & sCtrlID & """"
                        sButton &= " value=""" & APPLY_FILTERS_WORD & """ class=""CFindButton"" title=""Применить фильтры"""
                        ' Applying filters is a postback to this control with the argument
                        ' "ApplyFiltersClick".
                        sButton &= " onclick=""__doPostBack('" & ID & "','ApplyFiltersClick')"" />"
                        sFilterTR &= "<td align=""left"">" & sButton & "</td>" & vbCr
                    Else
                        sFilterTR &= "<td align=""left""></td>" & vbCr
                    End If

                    sFilterTR &= "</tr>" & vbCr
                    sOut &= sFilterTR
                End If
            Next
            sOut &= "</table>" & vbCr
        End If
        writer.Write(sOut)
    End Sub

#End Region

#Region "RenderLeftPanelAndTree"

    ''' <summary>
    ''' Writes a table cell holding a calendar for date fields and a list box for each other field,
    ''' returning True when the cell was opened. The out flag reports whether a calendar was drawn,
    ''' and list spacing depends on it.
    ''' </summary>
    Private Function RenderLeftPanelAndTree(
        ByRef writer As HtmlTextWriter, ByVal sLeftPanelFilters As String, Optional ByRef bLeftPanelCalendar_out As Boolean = False) As Boolean

        Dim iList As Integer
        Dim a_sFilters() As String
        Dim bLeftPanelCalendar As Boolean
        Dim dt As DataTable
        Dim iFilter, iItems, iHeight As Integer
        Dim sOut As String = ""
        Dim sFilterLine, sCalendarDate, sFieldCapt, sDataTypeName, sActiveFilters As String

        bLeftPanelCalendar_out = False
        ' It returns False without writing anything when no fields are given, no source table is
        ' found or the first character turns the panel off.
        If sLeftPanelFilters = "" Then Exit Function

        sFilterLine = ""
        sFieldCapt = ""
        sCalendarDate = ""
        dt = GetSourceDataTable()
        If dt Is Nothing Then Exit Function

        ' The first character is passed to CBoolPS as the panel flag, and the field list starts at
        ' character 3. For "1,Date~Status", the flag comes from "1" and the fields are Date and
        ' Status.
        bLeftPanelCalendar = CBoolPS(Left(sLeftPanelFilters, 1))
        sLeftPanelFilters = Mid(sLeftPanelFilters, 3)
        ' An empty field list turns the panel off even when the flag is set.
        bLeftPanelCalendar = bLeftPanelCalendar And sLeftPanelFilters > ""

        If bLeftPanelCalendar Then
            writer.Write("<td valign=""top"" rowspan=""9"" style=""padding-top: 5px; padding-right: 10px;"">" & vbCr)
            a_sFilters = Split(sLeftPanelFilters, "~")

            For iFilter = 0 To UBound(a_sFilters)
                sFilterLine = ""
                sFieldCapt = ""
                sDataTypeName = ""

                sFilterLine = a_sFilters(iFilter)
                ' Fields missing from the source table keep an empty type name and take their
                ' caption from GetFieldCaption.
                If dt.Columns.Contains(sFilterLine) Then
                    sFieldCapt = dt.Columns(sFilterLine).Caption
                    sDataTypeName = dt.Columns(sFilterLine).DataType.Name
                Else
                    sFieldCapt = GetFieldCaption(Me, sFilterLine)
                End If
                If DateTimeFieldType(sDataTypeName) = True Then
                    If monLeftPanelCalendar IsNot Nothing Then
                        writer.Write("<div style=""padding-bottom: 3px;""><b>" & sFieldCapt & ":</b></div>" & vbCr & vbCr)

                        ' With more than one field in the panel, the calendar fills the cell
                        ' width.
                        If UBound(a_sFilters) > 0 Then
                            monLeftPanelCalendar.Width = Unit.Percentage(100)
                        End If
                        ' With no filters, the calendar shows today. When the filter string starts
                        ' with a checked equality line on this field, the text between "|=|" and
                        ' the next "|" is used instead.
                        If m_sFilters = "" Then
                            sCalendarDate = Format(Now(), "dd.MM.yyyy")
                        ElseIf m_sFilters Like "1|AND||" & sFilterLine & "|=|*" Then
                            sCalendarDate = AfterAndBeforeSubstr(m_sFilters, "|=|", "|", True, False, False, True, 1, "")
                        End If
                        ' Text that is not a valid date leaves the calendar's selection as it was.
                        If IsDate(sCalendarDate) Then
                            monLeftPanelCalendar.SelectedDate = CType(sCalendarDate, Date)
                        End If
                        monLeftPanelCalendar.RenderControl(writer)
                        bLeftPanelCalendar_out = True
                    End If
                Else
                    If lstLeftPanelFilters IsNot Nothing Then
                        ' iList counts the lists drawn so far, apart from iFilter. The
                        ' n-th non-date field uses list n-1.
                        If iList > 0 Then
                            writer.Write("<br><br>")
                        ElseIf bLeftPanelCalendar_out Then
                            writer.Write("<br>")
                        End If
                        writer.Write("<div style=""padding-bottom: 4px;""><b>" & sFieldCapt & ":</b></div>" & vbCr)
                        ' The array is only checked for being non-empty. The list for position
                        ' iList is then used directly.
                        If lstLeftPanelFilters.GetUpperBound(0) >= 0 Then
                            lstLeftPanelFilters(iList).Width = Unit.Pixel(175)
                            iItems = lstLeftPanelFilters(iList).Items.Count
                            ' Each item adds 16.5 pixels plus 5 for padding. For 3 items, 49.5 + 5
                            ' = 54.5, which CInt rounds to 54.
                            iHeight = CInt(iItems * 16.5 + 5)
                            If iHeight > 0 Then
                                lstLeftPanelFilters(iList).Height = Unit.Pixel(iHeight)
                            End If

                            ' When no filter line is active, any list selection is cleared so the
                            ' panel does not show a stale choice.
                            sActiveFilters = GetActiveFiltersFromFiltersLine(Filters)
                            If sActiveFilters = "" AndAlso lstLeftPanelFilters(iList).SelectedItem IsNot Nothing Then
                                'Active filters line is empty
                                'So, unselect any selected filter
                                lstLeftPanelFilters(iList).SelectedIndex = -1
                            End If

                            lstLeftPanelFilters(iList).RenderControl(writer)
                            ' iList only advances when a list is rendered, so date fields do not
                            ' use up list slots.
                            iList += 1
                        End If
                    End If
                End If
            Next

            writer.Write("</td>")

            ' The return value is True whenever the cell was written, even if no calendar or list
            ' was available to draw inside it.
            RenderLeftPanelAndTree = True
        End If
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Selecting a calendar day goes through the same handler as a left-panel list click, with no
    ''' sender or arguments.
    ''' </summary>
    Private Sub monLeftPanelCalendar_SelectionChanged(sender As Object, e As EventArgs) Handles monLeftPanelCalendar.SelectionChanged
        On Error Resume Next
        _LeftPanelFilterClick(Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Changing the visible month raises a re-query tagged "LeftPanelCalendarClick" instead of
    ''' applying a filter.
    ''' </summary>
    Private Sub monLeftPanelCalendar_VisibleMonthChanged(sender As Object, e As MonthChangedEventArgs) Handles monLeftPanelCalendar.VisibleMonthChanged
        OnReQuery(New ReQueryEventArgs("LeftPanelCalendarClick"))
    End Sub


    ''' <summary>
    ''' Scans from the last column backwards and returns the index of the last EditCommandColumn, or
    ''' -1 when there is none. The match is on the exact type name, so subclasses do not count.
    ''' </summary>
    Private Function GetEditButtonColumnIndex() As Integer
        Dim iCol As Integer

        For iCol = grdMain.Columns.Count - 1 To 0 Step -1
            If grdMain.Columns(iCol).GetType().Name = "EditCommandColumn" Then
                GetEditButtonColumnIndex = iCol
                Exit Function
            End If
        Next

        GetEditButtonColumnIndex = -1
    End Function


    ''' <summary>
    ''' Returns the index of the last ButtonColumn whose command is "Delete", or -1 when there is
    ''' none.
    ''' </summary>
    Private Function GetDeleteButtonColumnIndex() As Integer
        Dim iCol As Integer
        Dim col As ButtonColumn

        For iCol = grdMain.Columns.Count - 1 To 0 Step -1
            If grdMain.Columns(iCol).GetType().Name = "ButtonColumn" Then
                col = grdMain.Columns(iCol)
                If col.CommandName = "Delete" Then
                    GetDeleteButtonColumnIndex = iCol
                    Exit Function
                End If
            End If
        Next

        GetDeleteButtonColumnIndex = -1
    End Function

    ''' <summary>
    ''' Returns the table behind the grid's data source, or Nothing. For a DataSet, DataMember picks
    ''' the table, with DbTable as the fallback. A DataView gives its table only when the view has
    ''' rows.
    ''' </summary>
    Private Function GetSourceDataTable() As DataTable
        Dim ds As DataSet
        Dim dv As DataView

        GetSourceDataTable = Nothing
        If grdMain.DataSource Is Nothing Then
        ElseIf TypeOf grdMain.DataSource Is DataSet Then
            ds = grdMain.DataSource
            If ds.Tables.Count > 0 Then
                If grdMain.DataMember > "" Then
                    GetSourceDataTable = ds.Tables(grdMain.DataMember)
                Else
                    GetSourceDataTable = ds.Tables(DbTable)
                End If
            End If
        ElseIf TypeOf grdMain.DataSource Is DataView Then
            dv = grdMain.DataSource
            If dv.Count > 0 Then
                GetSourceDataTable = dv.Table
            End If
        End If
    End Function


    ''' <summary>
    ''' Returns one past the last column with header text. With headers on columns 0 to 2 of five,
    ''' it returns 3. When no column has a header, it returns the full column count.
    ''' </summary>
    Private Function GetAtColIndex() As Integer
        Dim iCol As Integer

        For iCol = grdMain.Columns.Count - 1 To 0 Step -1
            If grdMain.Columns(iCol).HeaderText > "" Then
                Return iCol + 1
            End If
        Next

        Return grdMain.Columns.Count
    End Function

    ''' <summary>
    ''' Kept in ViewState, so the value survives postbacks of this control.
    ''' </summary>
    Private Property OldSelectedKey() As String
        Get
            OldSelectedKey = Me.ViewState("OldSelectedKey")
        End Get
        Set
            Me.ViewState("OldSelectedKey") = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears every footer text first, so totals from an earlier bind do not remain.
    ''' </summary>
    Private Sub ClearFooters()
        Dim iColIndex, iCol, iSumColumnIndex As Integer

        For iColIndex = 0 To grdMain.Columns.Count - 1
            grdMain.Columns(iColIndex).FooterText = ""
        Next

        ' SumColumns lists column names separated by spaces. Names that GetColumnIndex cannot find
        ' are skipped.
        If SumColumns > "" Then
            m_a_sSumColumns = Split(SumColumns, " ")
            grdMain.ShowFooter = True
            iCol = MGrid.GetFirstVisibleColIndex(grdMain)
            ' The total caption goes to the first visible column. If that column is also a sum
            ' column, the loop below blanks it again.
            grdMain.Columns(iCol).FooterText = TOTAL_WORD

            grdMain.Columns(iCol).FooterStyle.HorizontalAlign = grdMain.Columns(iCol).ItemStyle.HorizontalAlign
            For iColIndex = 0 To UBound(m_a_sSumColumns)
                iSumColumnIndex = MGrid.GetColumnIndex(grdMain, m_a_sSumColumns(iColIndex))
                If iSumColumnIndex <> -1 Then
                    grdMain.Columns(iSumColumnIndex).FooterText = ""
                    If grdMain.Columns(iSumColumnIndex).Visible Then
                        grdMain.Columns(iSumColumnIndex).FooterStyle.HorizontalAlign =
                            grdMain.Columns(iSumColumnIndex).ItemStyle.HorizontalAlign
                    End If
                End If
            Next
        End If


    End Sub


    ''' <summary>
    ''' Returns numeric text unchanged and the literal "NULL" otherwise, ready to be placed in SQL
    ''' text. "12.5" stays as it is, and "abc" becomes "NULL".
    ''' </summary>
    Private Function CheckNumber(ByVal sValue As String) As String
        If IsNumeric(sValue) Then
            CheckNumber = sValue
        Else
            CheckNumber = "NULL"
        End If
    End Function

    ''' <summary>
    ''' Builds a view of the DbTable table sorted by the given field. A trailing " DESC" is split
    ''' off first and added back after the field name.
    ''' </summary>
    Public Function SortByView(ByVal dsSource As DataSet, ByVal sSortedField As String) As DataView
        Dim dv As DataView = dsSource.DefaultViewManager.CreateDataView(dsSource.Tables(DbTable))
        Dim sValueFirstRow As String
        Dim sExpression As String
        Dim sSortOrder As String = ""

        If sSortedField Like "* DESC" Then
            sSortedField = Replace(sSortedField, " DESC", "")
            sSortOrder = " DESC"
        End If

        If dv.Table.Rows.Count > 0 Then
            sValueFirstRow = dv.Table.Rows(0).Item(sSortedField).ToString
        End If
        ' The listed fields are sorted through a Double column computed by CONVERT, giving numeric
        ' order even when the stored values are not numbers. "MoneySum DESC" therefore sorts by
        ' "MoneySumCalc DESC".
        Select Case sSortedField
            Case "SessionsCount", "AcctInputOctets", "traff_inc",
                "traff_out", "AcctOutputOctets", "AcctSessionTime", "MoneySum", "Income",
                "TransactionAmount", "Debit", "Credit", "ProgressiveTotal"

                ' The computed column is added to the source table itself. The existence check
                ' stops a second sort from adding it twice.
                If Not FieldExistsInDataTable(dv.Table, sSortedField & "Calc", "", "") Then
                    sExpression = "CONVERT(" & sSortedField & ", 'System.Double')"
                    dv.Table.Columns.Add(sSortedField & "Calc", GetType(Double), sExpression)
                End If
                sSortedField = sSortedField & "Calc"
        End Select

        dv.Sort = sSortedField & sSortOrder
        Return dv
    End Function

End Class
