' Builds the grid's client-side JavaScript and its toolbar HTML. AddClientScripts concatenates one
' script string, baking server state (control ID, current key value, page index, page count,
' filter count, header/footer/pager visibility) into literals, and registers it as a startup
' script. The emitted functions share the highlighted row (class 'CSelectedRow' in table
' 'grdMain'), and they post back to the server through __doPostBack with command strings.
' RenderToolbar picks a toolbar definition string from Settings by user or role and table, and
' splits it into button lines. It parses each line with ParseToolbarButtonLine and writes one
' table row of button cells and separators.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports System.Web.HttpContext
Imports PSCommon.MStrings
Imports PSCommon.MNumbers
Imports PSCommon.MJavaScript
Imports PSCommon.MDictionary

#Region "System.Web.UI"

Partial Public Class MyDataGrid
    Inherits System.Web.UI.WebControls.WebControl

#Region "Variables"
#End Region

#Region "Client Scripts"
    ''' <summary>
    ''' The result is fixed when the page renders. The key value, the page position and the filter
    ''' count come from server state at that moment, so the browser sees no later server change
    ''' until the next postback rebuilds the script.
    ''' </summary>
    Private Sub AddClientScripts()
        ' Any failing statement is skipped and the rest still runs, so a failure partway leaves
        ' that piece out of the script while the rest is still registered.
        On Error Resume Next

        Dim sKeyFieldValue As String
        Dim sScript As String = ""

        ' Read once and embedded as a literal in Edit_, Duplicate_ and Delete_, so those commands
        ' name the server's current record, not whichever row was clicked.
        sKeyFieldValue = KeyFieldValue

        'Добавление функций
        sScript += GetCommonFunctions(True, True, True, True, True, True, True, True, False)

        'Для обновления грида по факту: сортировка, переход на N страницу
        sScript += "function MyPostBack(ID, sField) {" & vbCr
        ' Returning false lets a handler written as "return MyPostBack(...)" cancel the element's
        ' default action.
        sScript += "__doPostBack(ID, sField);" & vbCr
        sScript += "return false;" & vbCr
        sScript += "}" & vbCr

        'Выделение строки и Редактирование по dblclick
        If ChooseMode = True Then
            ' Lookup-window variant: a double-click returns the row's value to the opener and
            ' closes this window.
            sScript += "function TrDblClick(tr) {" & vbCr
            sScript += "var iColIndex = 0;" & vbCr
            sScript += "iColIndex = ReadTag('LookupsTableFieldIndex');" & vbCr
            ' A missing or negative tag value falls back to the first column.
            sScript += "if (iColIndex < 0) iColIndex=0;" & vbCr
            sScript += "var sRet = ''; var sColCap = ''; var sTdVal = ''; var sRetLine = '';" & vbCr
            sScript += "sRet = tr.cells[iColIndex].innerHTML;" & vbCr
            sScript += "var iCells = tr.cells.length - 1;" & vbCr
            sScript += "var tbl = tr.parentNode.parentNode;" & vbCr
            ' Builds "caption:value|" for each column from iColIndex to the end, taking captions
            ' from row 0. For example, columns Name and Code give "Name:X|Code:5|".
            sScript += "for (var i = iColIndex; i <= iCells; i++) {" & vbCr
            sScript += "    sColCap = tbl.rows[0].cells[i].innerText;" & vbCr
            sScript += "    sTdVal = tr.cells[i].innerText;" & vbCr
            sScript += "    sRetLine += sColCap + ':' + sTdVal + '|';" & vbCr
            sScript += "}" & vbCr
            sScript += "if (sRet) window.returnValue = sRet;" & vbCr
            sScript += "    if (window.opener) {" & vbCr
            ' The target control id is everything after "&Target=" in this window's URL; 8 is the
            ' length of that marker.
            sScript += "        var iCharInd = location.href.indexOf('&Target=');" & vbCr
            sScript += "        var sTargCtl = location.href.substring(iCharInd + 8);" & vbCr
            sScript += "        var oTargCtl = window.opener.document.getElementById(sTargCtl);" & vbCr
            sScript += "        if (oTargCtl) {" & vbCr
            sScript += "            oTargCtl.value = sRet;" & vbCr
            sScript += "            var hid = window.opener.document.getElementById('hidCommon');" & vbCr
            ' The old value keeps only "|word|" segments without a colon. For example,
            ' "Name:X|Code:5||fld|" keeps "|fld|", which is appended after the new caption line.
            sScript += "            if (hid) hid.value = sRetLine + (hid.value.match(/\|[^|:]+\|/g) || []).join('');" & vbCr
            ' The opener receives the chosen value in the target control, the caption line in
            ' hidCommon (its editors' "|field|" clear markers kept after it), and the argument
            ' 'ChoosenSet_' plus the target id.
            sScript += "            window.opener.__doPostBack(0, 'ChoosenSet_' + sTargCtl);" & vbCr
            sScript += "        }" & vbCr
            sScript += "    }" & vbCr
            ' Runs whether or not an opener exists; window.returnValue set above is the only
            ' result when there is none.
            sScript += "window.close();" & vbCr
            sScript += "}" & vbCr
        Else
            sScript += "function TrDblClick(tr) {" & vbCr
            ' A double-click on an already highlighted row opens editing. Other rows are only
            ' highlighted when the session flag below is set.
            sScript += "if (tr.className == 'CSelectedRow') {" & vbCr
            sScript += "    tbl = tr.parentNode.parentNode;" & vbCr
            sScript += "    sClass = tbl.className;" & vbCr
            sScript += "    if (sClass=='CSubGrid') {" & vbCr
            sScript += "        tabIndex = tbl.tabIndex;" & vbCr
            ' Sub-grids edit through their own button, found by the table's tabIndex, for example
            ' 'btnSubTable2Edit'.
            sScript += "        btnEdit = document.getElementById('btnSubTable' + tabIndex + 'Edit');" & vbCr
            sScript += "        if (btnEdit) btnEdit.click();" & vbCr
            sScript += "    } else {" & vbCr
            sScript += "        __doPostBack('" & ID & "','Edit_" & sKeyFieldValue & "');" & vbCr
            sScript += "    }" & vbCr

            ' Read from session on every render, so changing the flag takes effect at the next
            ' render.
            Dim bSelectRowByDblClick As Boolean = CBoolPS(HttpContext.Current.Session("SelectRowByDblClick"))

            If bSelectRowByDblClick = True Then
                sScript += "} else {" & vbCr
                sScript += "    tbl = tr.parentNode.parentNode;" & vbCr
                ' Starts at 1 so row 0, the header, keeps its class. Every other row is cleared
                ' before the clicked one is marked.
                sScript += "    for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
                sScript += "        tbl.rows[i].className = '';" & vbCr
                sScript += "    }" & vbCr
                sScript += "    tr.className = 'CSelectedRow';" & vbCr
                ' The stored key is the second cell's HTML, prefixed with "ID=".
                sScript += "    sKeyInfo = 'ID=' + tr.cells[1].innerHTML;" & vbCr
                sScript += "    WriteTag('" & ID & "SelectedRow', sKeyInfo);" & vbCr
                sScript += "}" & vbCr
            Else
                sScript += "}" & vbCr
            End If
            sScript += "}" & vbCr


            ' These functions are added when either sub-tables or picture fields are present.
            If SubTables > "" Or m_sPicFieldsExisting > "" Then
                'Дополнительные функции для документов с вкладками
                sScript += GetSubTablesFunctions(SubTables, ID)
            End If

            '\Общие функции открытия/закрытия таблиц с признаком 
            sScript += GetTableHighlightRowFunctions("grdMain")
            '\Редактирование по dblclick
        End If

        'Выделение цветом подписей к фильтру
        sScript += "function FilterTurnOn(chkTurnOn, ddlField, ddlOp, txtValue) {" & vbCr
        sScript += "var value = '';" & vbCr
        ' An empty color string drops the inline color, so checked filters go back to the
        ' stylesheet color.
        sScript += "if (!chkTurnOn.checked) value = 'Gray';" & vbCr
        sScript += "ddlField.style.color = value;" & vbCr
        sScript += "ddlOp.style.color = value;" & vbCr
        sScript += "txtValue.style.color = value;" & vbCr
        sScript += "}" & vbCr

        'Дублирование записи по запросу
        sScript += "function Duplicate() {" & vbCr
        ' Cancelling returns false, so no postback happens and a calling link's default action is
        ' cancelled.
        sScript += "if (confirm('" & DUPLICATE_CONFIRM & "')) {" & vbCr
        sScript += "__doPostBack('" & ID & "','Duplicate_" & sKeyFieldValue & "');" & vbCr
        sScript += "} else {return false;}}" & vbCr

        'Удаление записи по запросу
        sScript += "function Delete() {" & vbCr
        sScript += "if (confirm('" & DELETE_CONFIRM & "')) {" & vbCr
        sScript += "__doPostBack('" & ID & "','Delete_" & sKeyFieldValue & "');}" & vbCr
        sScript += "else {return false;}}" & vbCr

        'Удаление всех записей таблицы по запросу
        sScript += "function DeleteAll() {" & vbCr
        sScript += "var oTd = document.getElementById('tdRecordCountText');" & vbCr
        sScript += "var sMsg = oTd.innerHTML;" & vbCr
        sScript += "var iCharInd = sMsg.indexOf(' (');" & vbCr
        ' Only the part before " (" goes into the prompt, so any parenthesised suffix in the count
        ' cell is not shown.
        sScript += "if (iCharInd > 0) sMsg = sMsg.substring(0, iCharInd)" & vbCr
        sScript += "if (confirm('Вы уверены, что хотите удалить все записи (' + sMsg + ')?')) {" & vbCr
        sScript += "__doPostBack('" & ID & "','DeleteAll');"
        sScript += "} else {return false;}}" & vbCr

        'Очистка фильтра
        sScript += "function DeleteFilter(i) {" & vbCr
        ' Ids are the control ID after AfterCapital plus a fixed prefix and suffix plus the index;
        ' DeleteFilters builds them the same way.
        sScript += "chk = document.getElementById('chk" & AfterCapital(ID, True) & "TurnOn' + i);" & vbCr
        sScript += "if (chk) chk.checked = false;" & vbCr
        sScript += "ddl = document.getElementById('ddl" & AfterCapital(ID, True) & "Field' + i);" & vbCr
        ' Unlike DeleteFilters, these lookups are not null-checked, so the field, operator and
        ' text controls for index i must exist.
        sScript += "ddl.selectedIndex = 0;" & vbCr
        sScript += "ddl = document.getElementById('ddl" & AfterCapital(ID, True) & "Op' + i);" & vbCr
        sScript += "ddl.value = '';" & vbCr
        sScript += "txt = document.getElementById('txt" & AfterCapital(ID, True) & "Find' + i);" & vbCr
        sScript += "txt.value = '  ';" & vbCr
        sScript += "__doPostBack('" & ID & "','DeleteFilter' + i);" & vbCr
        sScript += "}" & vbCr

        'Удаление ВСЕХ фильтров
        sScript += "function DeleteFilters() {" & vbCr
        sScript += "if (confirm('Удалить все фильтры?')) {" & vbCr
        ' The filter count is baked in at render time. The loop runs from that count down to 1 and
        ' skips missing controls.
        sScript += "for (var i = " & m_iFiltersCount & "; i > 0; i--) {" & vbCr
        sScript += "  ctl = document.getElementById('chk" & AfterCapital(ID, True) & "TurnOn' + i);" & vbCr
        sScript += "  if (ctl) ctl.checked = false;" & vbCr
        sScript += "  ddl = document.getElementById('ddl" & AfterCapital(ID, True) & "Field' + i);" & vbCr
        sScript += "  if (ddl) ddl.value = '';" & vbCr
        sScript += "  ddl = document.getElementById('ddl" & AfterCapital(ID, True) & "Op' + i);" & vbCr
        sScript += "  if (ddl) ddl.value = '';" & vbCr
        sScript += "  txt = document.getElementById('txt" & AfterCapital(ID, True) & "Find' + i);" & vbCr
        sScript += "  if (txt) txt.value = '';" & vbCr
        sScript += "}" & vbCr
        sScript += "__doPostBack('" & ID & "', 'DeleteFilters');" & vbCr
        sScript += "} else {return false;}}" & vbCr

        ' Returns the index of the first row with class 'CSelectedRow'. It returns undefined when
        ' the table is missing or no row is highlighted.
        sScript += "function GetCurrentRow(tbl) {" & vbCr
        sScript += "if (!tbl) { return; }" & vbCr
        sScript += "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
        sScript += "    if (tbl.rows[i].className == 'CSelectedRow') return i;" & vbCr
        sScript += "}" & vbCr
        sScript += "}" & vbCr

        'Навигация по записям - первая запись
        sScript += "function MoveFirst() {" & vbCr
        ' With sub-tables, the server always repositions. Otherwise, on the first page the move is
        ' done in the browser.
        If Trim(SubTables) > "" Then
            sScript += "return MyPostBack('" & ID & "', 'MoveFirst');" & vbCr
        ElseIf grdMain.CurrentPageIndex = 0 Then
            ' Index 1 is the first data row when a header occupies row 0. Without a header it is
            ' 0.
            sScript += "SelectTr('', " & IIf(grdMain.ShowHeader, 1, 0) & ");"
        Else
            sScript += "return MyPostBack('" & ID & "', 'MoveFirst');" & vbCr
        End If
        sScript += "}" & vbCr


        'Навигация по записям - предыдущая запись
        sScript += "function MovePrevious() {" & vbCr
        ' With sub-tables each move is a server select, taking the record id from the neighbouring
        ' row's first cell element.
        If Trim(SubTables) > "" Then
            sScript += "var tbl, iRow, oTR, sID;" & vbCr
            sScript += "tbl = document.getElementById('grdMain');" & vbCr
            sScript += "iRow = GetCurrentRow(tbl);" & vbCr
            sScript += "iRow = iRow - 1;" & vbCr
            sScript += "oTR = tbl.rows[iRow];" & vbCr
            sScript += "if (!oTR) { return MyPostBack('" & ID & "','PreviousPage'); }" & vbCr
            sScript += "sID = oTR.cells[0].childNodes[0].id;" & vbCr
            sScript += "if (!sID) {" & vbCr
            ' Decided at render time: on page 0 there is no earlier page, so the function just
            ' returns.
            If grdMain.CurrentPageIndex > 0 Then
                sScript += "    return MyPostBack('" & ID & "','PreviousPage');" & vbCr
            Else
                sScript += "    return;" & vbCr
            End If
            sScript += "}" & vbCr
            ' Keeps the text from "ID=" on, so an id like "sel_ID=15" posts "SelectCommand_ID=15".
            sScript += "sID = sID.substring(sID.indexOf('ID='));" & vbCr
            sScript += "return MyPostBack('" & ID & "','SelectCommand_' + sID);" & vbCr
        Else
            sScript += "var tbl, iRow, iPage, oTR;" & vbCr
            sScript += "tbl = document.getElementById('grdMain');" & vbCr
            sScript += "iRow = GetCurrentRow(tbl);" & vbCr
            ' Row 0 is the header, so an index below 2 means the first data row is already
            ' selected.
            sScript += "if (iRow < 2) {" & vbCr
            If grdMain.CurrentPageIndex > 0 Then
                sScript += "    return MyPostBack('" & ID & "','PreviousPage');" & vbCr
            Else
                sScript += "    return;" & vbCr
            End If
            sScript += "}" & vbCr
            sScript += "iRow = iRow - 1;" & vbCr
            sScript += "oTR = tbl.rows[iRow];" & vbCr
            sScript += "if (!oTR) { return MyPostBack('" & ID & "','PreviousPage'); }" & vbCr
            sScript += "SelectTr('', iRow);"
        End If
        sScript += "}" & vbCr

        'Навигация по записям - следующая запись
        sScript += "function MoveNext() {" & vbCr
        If Trim(SubTables) > "" Then
            sScript += "var tbl, iRow, oTR, sID;" & vbCr
            sScript += "tbl = document.getElementById('grdMain');" & vbCr
            sScript += "iRow = GetCurrentRow(tbl);" & vbCr
            sScript += "iRow = iRow + 1;" & vbCr
            sScript += "oTR = tbl.rows[iRow];" & vbCr
            sScript += "if (!oTR) { return MyPostBack('" & ID & "','NextPage'); }" & vbCr
            sScript += "sID = oTR.cells[0].childNodes[0].id;" & vbCr
            sScript += "if (!sID) {" & vbCr
            ' True only when a later page exists. For example, page index 2 of 3 pages gives 2 <
            ' 2, false, so the function simply returns.
            If grdMain.CurrentPageIndex < grdMain.PageCount - 1 And grdMain.PageCount > 1 Then
                sScript += "    return MyPostBack('" & ID & "','NextPage');" & vbCr
            Else
                sScript += "    return;" & vbCr
            End If
            sScript += "}" & vbCr
            sScript += "sID = sID.substring(sID.indexOf('ID='));" & vbCr
            sScript += "return MyPostBack('" & ID & "','SelectCommand_' + sID);" & vbCr
        Else
            sScript += "var tbl, iRow, iRows, oTR;" & vbCr
            sScript += "tbl = document.getElementById('grdMain');" & vbCr
            sScript += "iRow = GetCurrentRow(tbl);" & vbCr
            sScript += "iRows = tbl.rows.length;" & vbCr
            ' iRows becomes the index of the last data row when the header is shown. For example,
            ' a header, 10 data rows and a pager give 12 − 2 = 10.
            sScript += "iRows = iRows - " & CStr(IIf(grdMain.ShowHeader, 1, 0) + IIf(grdMain.ShowFooter, 1, 0) + IIf(grdMain.PagerStyle.Visible, 1, 0)) & ";" & vbCr
            ' On the last data row it goes to the next page if there is one; otherwise it does
            ' nothing.
            sScript += "if (iRow >= iRows) {" & vbCr
            If grdMain.CurrentPageIndex < grdMain.PageCount - 1 And grdMain.PageCount > 1 Then
                sScript += "    return MyPostBack('" & ID & "','NextPage');" & vbCr
            Else
                sScript += "    return;" & vbCr
            End If
            sScript += "}" & vbCr
            sScript += "iRow = iRow + 1;" & vbCr
            sScript += "oTR = tbl.rows[iRow];" & vbCr
            sScript += "if (!oTR) { return MyPostBack('" & ID & "','NextPage'); }" & vbCr
            sScript += "SelectTr('', iRow);"
        End If
        sScript += "}" & vbCr

        'Навигация по записям - последняя запись
        sScript += "function MoveLast() {" & vbCr
        ' With sub-tables, or when later pages exist, the server moves to the last record. Only on
        ' the final page is it done in the browser.
        If Trim(SubTables) > "" Then
            sScript += "return MyPostBack('" & ID & "', 'MoveLast');" & vbCr
        ElseIf grdMain.CurrentPageIndex < grdMain.PageCount - 1 And grdMain.PageCount > 1 Then
            sScript += "return MyPostBack('" & ID & "', 'MoveLast');" & vbCr
        Else
            sScript += "var tbl, iRows, iRow;" & vbCr
            sScript += "tbl = document.getElementById('grdMain');" & vbCr
            sScript += "iRows = tbl.rows.length;" & vbCr
            ' Same count as in MoveNext. For example, 12 rows minus header and pager select row
            ' 10.
            sScript += "iRow = iRows - " & CStr(IIf(grdMain.ShowHeader, 1, 0) + IIf(grdMain.ShowFooter, 1, 0) + IIf(grdMain.PagerStyle.Visible, 1, 0)) & ";" & vbCr
            sScript += "SelectTr('', iRow);"
        End If
        sScript += "}" & vbCr

        ' Registered under a fixed type-and-key pair. ASP.NET ignores a second registration with
        ' the same pair on one page.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "GRIDCLIENTSCRIPTS", sScript, True)
    End Sub
#End Region

#Region "Toolbar"
    ''' <summary>
    ''' Writes nothing at all when the definition string has only one entry. The visible-button
    ''' count is returned through the optional ByRef argument.
    ''' </summary>
    Private Sub RenderToolbar(ByRef writer As System.Web.UI.HtmlTextWriter, Optional ByRef iVisibleButtonsCount_out As Integer = 0)
        ' Errors in any step are skipped, so a failed lookup or parse continues with whatever
        ' values the variables already hold.
        On Error Resume Next

        iVisibleButtonsCount_out = 0

        Dim sToolbarFull() As String
        Dim bLastButtonIsSeparator As Boolean

        Dim iButtonRowNum As Integer
        Dim iButtonRowsCount As Integer
        Dim sToolbarKey As String
        Dim sButtonHtmlRow As String = ""
        Dim sKey As String
        Dim sCaption As String
        Dim sToolTipText As String
        Dim sImage As String
        Dim bVisible As Boolean
        Dim bEnabled As Boolean
        Dim sCommand As String
        Dim sParameter As String
        Dim sHotKey As String
        Dim sToolbarHtml As String = ""
        Dim sToolbarKeySystem As String
        Dim sLastButtonHtmlRowLine As String
        Dim sLastVisibleButtonHtmlRowLine As String
        Dim sTableInfoKey As String
        Dim sRowDelim As String
        Dim iToolbarCaptionsVisible As Integer


        Dim sIdAfterCapital As String
        Dim sUserID As String = HttpContext.Current.Session("UserID")
        Dim bPermissionsByRoles As Boolean = HttpContext.Current.Session("PermissionsByRoles")
        Dim sUserRole As String = HttpContext.Current.Session("UserRole")
        ' Settings are keyed by role when permissions are role-based, and by user ID otherwise.
        Dim sUID As String = IIf(bPermissionsByRoles = True, sUserRole, sUserID)
        sIdAfterCapital = AfterCapital(Me.ID, True)

        'Определяется системная кастомизация панели инструментов
        sTableInfoKey = sUID & "." & DbTable
        sToolbarKeySystem = sTableInfoKey & ".ToolbarFullString"
        ' A definition stored under the primary identity wins. Only then is the captions setting
        ' read, with "0" as the default.
        m_sToolbarFullString = GetDicItem(Settings, sToolbarKeySystem, "")
        If m_sToolbarFullString > "" Then
            'Видимость подписей к кнопкам
            iToolbarCaptionsVisible = CInt(GetDicItem(Settings, sUID & "." & DbTable & ".ToolbarCaptionsVisible", "0"))
        Else
            ' Falls back to the other identity, user when role-based and role otherwise. In this
            ' path the captions setting stays 0.
            If bPermissionsByRoles = True Then
                sToolbarKeySystem = sUserID + "." + DbTable + ".ToolbarFullString"
                m_sToolbarFullString = GetDicItem(Settings, sToolbarKeySystem, "")
            Else
                sToolbarKeySystem = sUserRole + "." + DbTable + ".ToolbarFullString"
                m_sToolbarFullString = GetDicItem(Settings, sToolbarKeySystem, "")
            End If
        End If

        'Формирование дополнительной части <table:>
        sToolbarHtml = "<table border=""0"" id=""tbl" & sIdAfterCapital & "Toolbar"" " &
                       "cellspacing=""2"" " &
                       "style=""caret-color: transparent; margin:2px 0px 2px 2px; width: 1%;"">" & vbCr

        'Открытие <tbody>
        sToolbarHtml += "<tbody align=""center"" valign=""middle"">" & vbCr
        'Открытие строки кнопок <tr>
        sToolbarHtml += "<tr>" & vbCr

        If m_sToolbarFullString = "" Then
            'Панель инструментов по умолчанию
            sButtonHtmlRow = GetDefaultToolbarHtml()
            sToolbarHtml += sButtonHtmlRow
            ' The default toolbar is not counted button by button; 99 is returned as the count
            ' instead.
            iVisibleButtonsCount_out = 99
        Else
            'Строки кнопок
            sLastButtonHtmlRowLine = "" 'Последняя строка настройки разметки панели инструментов
            sLastVisibleButtonHtmlRowLine = "" 'Последняя НЕ пустая строка настройки разметки панели инструментов

            'Разделитель строк кнопок в настройке
            sRowDelim = GetRowDelim(m_sToolbarFullString, "~")
            'Разделитель перед пользовательскими кнопками
            If Contains(m_sToolbarFullString, "|MOVELAST|1|1|||~UDB", False, 0) Then
                m_sToolbarFullString = Replace(m_sToolbarFullString, "|MOVELAST|1|1|||", "|MOVELAST|1|1|||~Separator9||||1|1|||")
            End If
            sToolbarFull = Split(m_sToolbarFullString, sRowDelim)
            iButtonRowsCount = UBound(sToolbarFull)

            ' UBound 0 means a single entry. The sub exits before closing or writing the already
            ' started table, so nothing is output.
            If iButtonRowsCount = 0 Then
                Exit Sub
            End If

            'Формирование кнопок (из всей строки)
            For iButtonRowNum = 0 To UBound(sToolbarFull)
                sToolbarKey = ""
                sButtonHtmlRow = ""
                'Выделение строки, определяющей кнопку
                sToolbarKey = sToolbarFull(iButtonRowNum)
                ' The same output variables are reused across iterations, so fields missing from a
                ' line keep the previous line's values.
                ParseToolbarButtonLine(sToolbarKey, sKey, sCaption, sToolTipText, sImage, bVisible, bEnabled, sCommand, sParameter, sHotKey)
                'Если вдруг настройка отключила функции фильтра, то надо не менять видимость кнопки, а удалять фильтры
                If sKey = "FiltersVisible" Then
                    If bVisible = False Then
                        If Me.m_iFiltersCount = 1 Then
                            Me.m_iFiltersCount = 0
                            Me.FiltersCount = 0
                        End If
                    End If
                End If
                'Запоминание последней кнопки вставки
                If sKey = "Append" Then
                    ' Only records that an Append line has been seen; the Add check below depends
                    ' on it.
                    sLastButtonHtmlRowLine = sToolbarKey
                End If

                'Формирование разметки для отображения или сокрытия кнопки
                sButtonHtmlRow = GetOneButtonHtmlLine(sToolbarKey, iToolbarCaptionsVisible, True)

                ' If no Append line came earlier in the string, the configured Add line is
                ' replaced by a fixed visible Add button with captions mode 2. Line order
                ' therefore matters.
                If sKey = "Add" And sLastButtonHtmlRowLine = "" Then
                    sToolbarKey = "Add|ДОБАВИТЬ|Добавить новую запись|ADD|1|1|||"
                    sButtonHtmlRow = GetOneButtonHtmlLine(sToolbarKey, 2, True)
                End If

                ' An empty cell is treated the same as no markup, which makes it a separator.
                If sButtonHtmlRow = "<td></td>" Then
                    'Контроль - не должен таким быть вообще (если sToolbarKey=""), но все же на всякий случай и для отладки...
                    sButtonHtmlRow = ""
                End If

                'Проверка последней строки настройки панели инструментов
                If sButtonHtmlRow > "" Then
                    'При html строке >"" и видимости кнопки надо сбрасывать признак последнего разделителя
                    If bVisible = True Then
                        iVisibleButtonsCount_out = iVisibleButtonsCount_out + 1
                        'Добавление разметки строки в строку в закрытой <Table ...>...
                        sToolbarHtml += sButtonHtmlRow
                        bLastButtonIsSeparator = False
                    End If
                Else
                    ' An empty entry adds a 3-pixel spacer cell, but never two in a row.
                    If bLastButtonIsSeparator = False Then 'Предшествующая была НЕ разделителем
                        sButtonHtmlRow = "" +
                                         "<td style=""width: 3px;"">" &
                                         "&nbsp;" &
                                         "</td>"

                        If sButtonHtmlRow <> sLastVisibleButtonHtmlRowLine Then
                            'Т.е. не надо дважды подряд вставлять разделитель
                            sToolbarHtml += sButtonHtmlRow
                        End If
                        bLastButtonIsSeparator = True
                    End If
                End If
                ' Holds the previous entry's markup, visible or not, for the next iteration's
                ' duplicate check.
                sLastVisibleButtonHtmlRowLine = sButtonHtmlRow
            Next iButtonRowNum
        End If

        'Закрытие <tr>
        sToolbarHtml += "</tr>" & vbCr
        'Закрытие <tbody>
        sToolbarHtml += "</tbody>" & vbCr
        'Закрытие <table>
        sToolbarHtml += "</table>" & vbCr

        'Завершение toolbar'а пустой строкой
        sToolbarHtml += "<br />" & vbCr

        'Запись в писатель of sToolbarHtml
        writer.Write(sToolbarHtml)

    End Sub

    ''' <summary>
    ''' Splits a definition line on "|" into key, caption, tooltip, image, visible flag and enabled
    ''' flag, followed by optional command, parameter and hot key.
    ''' </summary>
    Public Sub ParseToolbarButtonLine(ByVal sLine As String, ByRef sKey_out As String, ByRef sCaption_out As String, ByRef sToolTipText_out As String, ByRef sImageOrIcoFile_out As String, ByRef bVisible_out As Boolean, ByRef bEnabled_out As Boolean, ByRef sCommand_out As String, ByRef sParameter_out As String, ByRef sHotKey_out As String)
        On Error Resume Next

        Dim sButtonFields() As String
        sButtonFields = Split(sLine, "|")
        sKey_out = sButtonFields(0)
        sCaption_out = sButtonFields(1)
        sToolTipText_out = sButtonFields(2)
        sImageOrIcoFile_out = sButtonFields(3)
        ' Val turns the text into a number, and any nonzero value becomes True. "1" is visible,
        ' while "0" or empty is hidden.
        bVisible_out = Val(sButtonFields(4))
        bEnabled_out = Val(sButtonFields(5))
        ' Optional fields are assigned only when present; otherwise the caller's variables keep
        ' their values. "Add|…|ADD|1|1|||" has 9 fields, so all three are set to empty.
        If UBound(sButtonFields) >= 6 Then
            sCommand_out = sButtonFields(6)
        End If
        If UBound(sButtonFields) >= 7 Then
            sParameter_out = sButtonFields(7)
        End If
        If UBound(sButtonFields) >= 8 Then
            sHotKey_out = sButtonFields(8)
        End If
    End Sub

#End Region


End Class
#End Region
