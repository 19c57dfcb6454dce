' Stand-in for the maker's helper library PSCommon (module MJavaScript): only the members DalnoTix calls.

Public Module MJavaScript

    ''' <summary>
    ''' JavaScript text (no script tag) with the common client functions of the grid pages.
    ''' Each switch adds one group:
    ''' bTagFunctions       - ReadTag(tag), WriteTag(tag, value) on the hidden field hidTag
    '''                       ("tag:value" items joined by "~").
    ''' bSelectTr           - SelectTr(sId, iRow) and GetGridID(tbl): marks row iRow of table grdMain
    '''                       as CSelectedRow and writes "&lt;gridID&gt;SelectedRow" = "ID=&lt;key&gt;" to hidTag.
    ''' bSyncSelectedRow    - on load, the row the server rendered as CSelectedRow is written to hidTag.
    ''' bScrollIntoView     - ScrollRowIntoView(tr): SelectTr and the on-load sync bring the row into sight.
    ''' bKeyboardNavigation - arrows Up/Down call MovePrevious/MoveNext, Ctrl+Home/Ctrl+End call
    '''                       MoveFirst/MoveLast, Enter calls TrDblClick on the selected row (not while
    '''                       typing in a form field).
    ''' bEscapeClosesPicker - Esc closes a window opened by another page (the picker of a lookup).
    ''' bWaitCursor         - a postback shows the wait cursor until the page is replaced.
    ''' bSinglePostBack     - a second postback within 3 seconds of the first is ignored (double clicks).
    ''' bDebugAlerts        - script errors of the page are shown with alert().
    ''' The on-load parts need ReadTag/WriteTag/SelectTr from the groups above where they use them.
    ''' </summary>
    Public Function GetCommonFunctions(ByVal bTagFunctions As Boolean, ByVal bSelectTr As Boolean, ByVal bSyncSelectedRow As Boolean,
                                       ByVal bScrollIntoView As Boolean, ByVal bKeyboardNavigation As Boolean,
                                       ByVal bEscapeClosesPicker As Boolean, ByVal bWaitCursor As Boolean,
                                       ByVal bSinglePostBack As Boolean, ByVal bDebugAlerts As Boolean) As String
        Dim s As String = ""

        If bSyncSelectedRow Or bKeyboardNavigation Or bEscapeClosesPicker Or bWaitCursor Or bSinglePostBack Then
            s &= "function AddPageEvent(obj, sEvent, fn) {" & vbCr
            s &= "if (obj.addEventListener) obj.addEventListener(sEvent, fn, false);" & vbCr
            s &= "else if (obj.attachEvent) obj.attachEvent('on' + sEvent, fn);" & vbCr
            s &= "}" & vbCr
        End If

        If bTagFunctions Then
            ' hidTag holds "tag:value" items joined by "~".
            s &= "function ReadTag(sTag) {" & vbCr
            s &= "var hid = document.getElementById('hidTag');" & vbCr
            s &= "if (!hid || !hid.value) return '';" & vbCr
            s &= "var a = hid.value.split('~');" & vbCr
            s &= "for (var i = 0; i < a.length; i++) {" & vbCr
            s &= "    if (a[i].indexOf(sTag + ':') == 0) return a[i].substring(sTag.length + 1);" & vbCr
            s &= "}" & vbCr
            s &= "return '';" & vbCr
            s &= "}" & vbCr
            ' The tag is replaced where it is, or appended.
            s &= "function WriteTag(sTag, sValue) {" & vbCr
            s &= "var hid = document.getElementById('hidTag');" & vbCr
            s &= "if (!hid) return false;" & vbCr
            s &= "var a = hid.value ? hid.value.split('~') : [];" & vbCr
            s &= "var aOut = [], bFound = false;" & vbCr
            s &= "for (var i = 0; i < a.length; i++) {" & vbCr
            s &= "    if (a[i] == '') continue;" & vbCr
            s &= "    if (a[i].indexOf(sTag + ':') == 0) { if (!bFound) aOut.push(sTag + ':' + sValue); bFound = true; }" & vbCr
            s &= "    else aOut.push(a[i]);" & vbCr
            s &= "}" & vbCr
            s &= "if (!bFound) aOut.push(sTag + ':' + sValue);" & vbCr
            s &= "hid.value = aOut.join('~');" & vbCr
            s &= "return true;" & vbCr
            s &= "}" & vbCr
        End If

        If bSelectTr Then
            ' The grid's ID is not known here: it is read from the grid table's header links, whose
            ' onclick is "return MyPostBack('<gridID>','SortCommand_<field>')" (the first such link
            ' in row 0); failing that, from the first MyPostBack('<gridID>', ...) link of the table.
            s &= "function GetGridID(tbl) {" & vbCr
            s &= "if (!tbl || !tbl.rows.length) return '';" & vbCr
            s &= "var aRe = [/MyPostBack\(\s*'([^']*)'\s*,\s*'SortCommand_/, /MyPostBack\(\s*'([^']*)'/];" & vbCr
            s &= "var aIn = [tbl.rows[0], tbl];" & vbCr
            s &= "for (var k = 0; k < 2; k++) {" & vbCr
            s &= "    var aLinks = aIn[k].getElementsByTagName('a');" & vbCr
            s &= "    for (var i = 0; i < aLinks.length; i++) {" & vbCr
            s &= "        var m = aRe[k].exec(String(aLinks[i].getAttribute('onclick') || ''));" & vbCr
            s &= "        if (m) return m[1];" & vbCr
            s &= "    }" & vbCr
            s &= "}" & vbCr
            s &= "return '';" & vbCr
            s &= "}" & vbCr
            ' Marks row iRow of grdMain (row 0, the header, keeps its class). The key comes from sId
            ' ("ID=42") or, when sId is '', from the text of the row's second cell.
            s &= "function SelectTr(sId, iRow) {" & vbCr
            s &= "var tbl = document.getElementById('grdMain');" & vbCr
            s &= "if (!tbl) return false;" & vbCr
            s &= "var tr = tbl.rows[iRow];" & vbCr
            ' Only data rows: the grid gives them ondblclick; header, footer and pager rows have none.
            s &= "if (!tr || !tr.getAttribute('ondblclick')) return false;" & vbCr
            s &= "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
            s &= "    if (tbl.rows[i].className == 'CSelectedRow') tbl.rows[i].className = '';" & vbCr
            s &= "}" & vbCr
            s &= "tr.className = 'CSelectedRow';" & vbCr
            s &= "var sKey = '';" & vbCr
            s &= "if (sId) {" & vbCr
            s &= "    sKey = sId.substring(sId.indexOf('=') + 1);" & vbCr
            s &= "} else if (tr.cells.length > 1) {" & vbCr
            s &= "    sKey = tr.cells[1].innerText || tr.cells[1].textContent || '';" & vbCr
            s &= "    sKey = sKey.replace(/^[\s\u00a0]+|[\s\u00a0]+$/g, '');" & vbCr
            s &= "}" & vbCr
            s &= "var sGridID = GetGridID(tbl);" & vbCr
            s &= "if (sGridID && typeof WriteTag == 'function') WriteTag(sGridID + 'SelectedRow', 'ID=' + sKey);" & vbCr
            s &= "if (typeof ScrollRowIntoView == 'function') ScrollRowIntoView(tr);" & vbCr
            s &= "return false;" & vbCr
            s &= "}" & vbCr
        End If

        If bScrollIntoView Then
            ' Scrolls the nearest scrolling container (or the window) just enough to show the row.
            s &= "function ScrollRowIntoView(tr) {" & vbCr
            s &= "if (!tr || !tr.getBoundingClientRect) return;" & vbCr
            s &= "var p = tr.parentNode;" & vbCr
            s &= "var fScrolls = function (o) {" & vbCr
            s &= "    if (o.tagName != 'DIV' || o.scrollHeight <= o.clientHeight) return false;" & vbCr
            s &= "    var st = window.getComputedStyle ? window.getComputedStyle(o, null) : o.currentStyle;" & vbCr
            s &= "    return st ? /auto|scroll/i.test(st.overflowY || st.overflow || '') : false;" & vbCr
            s &= "};" & vbCr
            s &= "while (p && p.nodeType == 1 && !fScrolls(p)) p = p.parentNode;" & vbCr
            s &= "var r = tr.getBoundingClientRect();" & vbCr
            s &= "if (p && p.nodeType == 1) {" & vbCr
            s &= "    var c = p.getBoundingClientRect();" & vbCr
            s &= "    if (r.top < c.top) p.scrollTop -= c.top - r.top;" & vbCr
            s &= "    else if (r.bottom > c.bottom) p.scrollTop += r.bottom - c.bottom;" & vbCr
            s &= "} else {" & vbCr
            s &= "    var h = window.innerHeight || document.documentElement.clientHeight;" & vbCr
            s &= "    if (r.top < 0) tr.scrollIntoView(true); else if (r.bottom > h) tr.scrollIntoView(false);" & vbCr
            s &= "}" & vbCr
            s &= "}" & vbCr
        End If

        If bSyncSelectedRow Then
            ' The server renders the selected record with class CSelectedRow: hidTag gets its key.
            s &= "AddPageEvent(window, 'load', function () {" & vbCr
            s &= "var tbl = document.getElementById('grdMain');" & vbCr
            s &= "if (!tbl || typeof WriteTag != 'function' || typeof GetGridID != 'function') return;" & vbCr
            s &= "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
            s &= "    var tr = tbl.rows[i];" & vbCr
            s &= "    if (tr.className != 'CSelectedRow' || tr.cells.length < 2) continue;" & vbCr
            s &= "    var sKey = (tr.cells[1].innerText || tr.cells[1].textContent || '').replace(/^[\s\u00a0]+|[\s\u00a0]+$/g, '');" & vbCr
            s &= "    var sGridID = GetGridID(tbl);" & vbCr
            s &= "    if (sGridID) WriteTag(sGridID + 'SelectedRow', 'ID=' + sKey);" & vbCr
            s &= "    if (typeof ScrollRowIntoView == 'function') ScrollRowIntoView(tr);" & vbCr
            s &= "    break;" & vbCr
            s &= "}" & vbCr
            s &= "});" & vbCr
        End If

        If bKeyboardNavigation Then
            s &= "AddPageEvent(document, 'keydown', function (e) {" & vbCr
            s &= "e = e || window.event;" & vbCr
            s &= "var el = e.target || e.srcElement;" & vbCr
            s &= "var sTag = (el && el.tagName) ? el.tagName.toUpperCase() : '';" & vbCr
            s &= "if (sTag == 'INPUT' || sTag == 'SELECT' || sTag == 'TEXTAREA' || sTag == 'BUTTON') return;" & vbCr
            s &= "if (!document.getElementById('grdMain')) return;" & vbCr
            s &= "var k = e.keyCode, f = null;" & vbCr
            s &= "if (k == 38) f = window.MovePrevious;" & vbCr
            s &= "else if (k == 40) f = window.MoveNext;" & vbCr
            s &= "else if (k == 36 && e.ctrlKey) f = window.MoveFirst;" & vbCr
            s &= "else if (k == 35 && e.ctrlKey) f = window.MoveLast;" & vbCr
            s &= "else if (k == 13 && typeof TrDblClick == 'function') {" & vbCr
            s &= "    var tbl = document.getElementById('grdMain');" & vbCr
            s &= "    for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
            s &= "        if (tbl.rows[i].className == 'CSelectedRow') { f = function () { TrDblClick(tbl.rows[i]); }; break; }" & vbCr
            s &= "    }" & vbCr
            s &= "}" & vbCr
            s &= "if (typeof f != 'function') return;" & vbCr
            s &= "if (e.preventDefault) e.preventDefault(); else e.returnValue = false;" & vbCr
            s &= "f();" & vbCr
            s &= "});" & vbCr
        End If

        If bEscapeClosesPicker Then
            s &= "AddPageEvent(document, 'keydown', function (e) {" & vbCr
            s &= "e = e || window.event;" & vbCr
            s &= "if (e.keyCode == 27 && window.opener) window.close();" & vbCr
            s &= "});" & vbCr
        End If

        If bWaitCursor Or bSinglePostBack Then
            ' __doPostBack is wrapped once the page has loaded (ASP.NET defines it in the form).
            s &= "AddPageEvent(window, 'load', function () {" & vbCr
            s &= "var fOrig = window.__doPostBack;" & vbCr
            s &= "if (typeof fOrig != 'function' || fOrig.bWrapped) return;" & vbCr
            s &= "var dtLast = 0;" & vbCr
            s &= "var fNew = function (sTarget, sArgument) {" & vbCr
            If bSinglePostBack Then
                s &= "    var dtNow = new Date().getTime();" & vbCr
                s &= "    if (dtNow - dtLast < 3000) return false;" & vbCr
                s &= "    dtLast = dtNow;" & vbCr
            End If
            If bWaitCursor Then
                s &= "    if (document.body) document.body.style.cursor = 'wait';" & vbCr
            End If
            s &= "    return fOrig(sTarget, sArgument);" & vbCr
            s &= "};" & vbCr
            s &= "fNew.bWrapped = true;" & vbCr
            s &= "window.__doPostBack = fNew;" & vbCr
            s &= "});" & vbCr
        End If

        If bDebugAlerts Then
            s &= "window.onerror = function (sMsg, sUrl, iLine) {" & vbCr
            s &= "alert('Ошибка скрипта: ' + sMsg + '\n' + sUrl + ', строка ' + iLine);" & vbCr
            s &= "return false;" & vbCr
            s &= "};" & vbCr
        End If

        Return s
    End Function

    ''' <summary>
    ''' Client functions for the sub-table tabs drawn by MHtml.GetSubTablesHtml: SubTableTab(n)
    ''' shows tab n (div divSubTable&lt;n&gt;, tab cell tdSubTableTab&lt;n&gt;) and stores n in hidSubTableTab;
    ''' SubTableSelectRow(tr) marks a child row; SubTableEdit(n, sArg) and SubTableDelete(n, sArg)
    ''' post to the grid sGridID the argument plus "|" and the key of the child row selected in tab
    ''' n (nothing without a selected row; Delete asks first). On load hidSubTableTab gets the tab
    ''' shown. Returns "" when sSubTables has no entry.
    ''' </summary>
    Public Function GetSubTablesFunctions(ByVal sSubTables As String, ByVal sGridID As String) As String
        Dim s As String = ""
        Dim iTabs As Integer
        Dim sGrid As String = Replace(Replace(sGridID & "", "\", "\\"), "'", "\'")

        If Trim(sSubTables & "") = "" Then Return ""
        iTabs = Split(sSubTables, "~").Length

        s &= "function SubTableTab(n) {" & vbCr
        s &= "for (var i = 1; i <= " & iTabs & "; i++) {" & vbCr
        s &= "    var div = document.getElementById('divSubTable' + i);" & vbCr
        s &= "    var td = document.getElementById('tdSubTableTab' + i);" & vbCr
        s &= "    if (div) div.style.display = (i == n) ? '' : 'none';" & vbCr
        s &= "    if (td) {" & vbCr
        s &= "        td.className = (i == n) ? 'CSubTableTabSelected' : 'CSubTableTab';" & vbCr
        s &= "        td.style.fontWeight = (i == n) ? 'bold' : 'normal';" & vbCr
        s &= "        td.style.backgroundColor = (i == n) ? 'White' : '#EEEEEE';" & vbCr
        s &= "    }" & vbCr
        s &= "}" & vbCr
        s &= "var hid = document.getElementById('hidSubTableTab');" & vbCr
        s &= "if (hid) hid.value = n;" & vbCr
        s &= "return false;" & vbCr
        s &= "}" & vbCr

        s &= "function SubTableSelectRow(tr) {" & vbCr
        s &= "var tbl = tr.parentNode.parentNode;" & vbCr
        s &= "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        s &= "    if (tbl.rows[i] != tr && tbl.rows[i].className == 'CSelectedRow') tbl.rows[i].className = '';" & vbCr
        s &= "}" & vbCr
        s &= "tr.className = 'CSelectedRow';" & vbCr
        s &= "}" & vbCr

        s &= "function SubTableSelectedKey(n) {" & vbCr
        s &= "var tbl = document.getElementById('tblSubTable' + n);" & vbCr
        s &= "if (!tbl) return '';" & vbCr
        s &= "for (var i = 1; i < tbl.rows.length; i++) {" & vbCr
        s &= "    if (tbl.rows[i].className == 'CSelectedRow') return tbl.rows[i].getAttribute('data-key') || '';" & vbCr
        s &= "}" & vbCr
        s &= "return '';" & vbCr
        s &= "}" & vbCr

        s &= "function SubTableEdit(n, sArg) {" & vbCr
        s &= "var sKey = SubTableSelectedKey(n);" & vbCr
        s &= "if (sKey == '') return false;" & vbCr
        s &= "__doPostBack('" & sGrid & "', sArg + '|' + sKey);" & vbCr
        s &= "return false;" & vbCr
        s &= "}" & vbCr

        s &= "function SubTableDelete(n, sArg) {" & vbCr
        s &= "var sKey = SubTableSelectedKey(n);" & vbCr
        s &= "if (sKey == '') return false;" & vbCr
        s &= "if (!confirm('Удалить запись?')) return false;" & vbCr
        s &= "__doPostBack('" & sGrid & "', sArg + '|' + sKey);" & vbCr
        s &= "return false;" & vbCr
        s &= "}" & vbCr

        ' The tab drawn as current goes to hidSubTableTab, so the next postback keeps it.
        s &= "(function () {" & vbCr
        s &= "var fSync = function () {" & vbCr
        s &= "    var hid = document.getElementById('hidSubTableTab');" & vbCr
        s &= "    if (!hid) return;" & vbCr
        s &= "    for (var i = 1; i <= " & iTabs & "; i++) {" & vbCr
        s &= "        var td = document.getElementById('tdSubTableTab' + i);" & vbCr
        s &= "        if (td && td.className == 'CSubTableTabSelected') { hid.value = i; return; }" & vbCr
        s &= "    }" & vbCr
        s &= "};" & vbCr
        s &= "if (window.addEventListener) window.addEventListener('load', fSync, false);" & vbCr
        s &= "else if (window.attachEvent) window.attachEvent('onload', fSync);" & vbCr
        s &= "})();" & vbCr

        Return s
    End Function

    ''' <summary>
    ''' Row highlighting for the table sTableId, attached on load: a data row (one with an
    ''' ondblclick, as the grid gives its item rows) is highlighted while the mouse is over it, and
    ''' a click on its cells (not on a link or form field in them) selects it: through SelectTr for
    ''' grdMain, else by class CSelectedRow in its own table.
    ''' </summary>
    Public Function GetTableHighlightRowFunctions(ByVal sTableId As String) As String
        Dim s As String = ""
        Dim sTable As String = Replace(Replace(sTableId & "", "\", "\\"), "'", "\'")

        s &= "function HighlightRowClick(e) {" & vbCr
        s &= "e = e || window.event;" & vbCr
        s &= "var el = e.target || e.srcElement;" & vbCr
        s &= "while (el && el != this) {" & vbCr
        s &= "    var sTag = el.tagName ? el.tagName.toUpperCase() : '';" & vbCr
        s &= "    if (sTag == 'A' || sTag == 'INPUT' || sTag == 'SELECT' || sTag == 'TEXTAREA' || sTag == 'BUTTON') return true;" & vbCr
        s &= "    el = el.parentNode;" & vbCr
        s &= "}" & vbCr
        s &= "var tbl = this.parentNode.parentNode;" & vbCr
        s &= "if (tbl.id == 'grdMain' && typeof SelectTr == 'function') { SelectTr('', this.rowIndex); return true; }" & vbCr
        s &= "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
        s &= "    if (tbl.rows[i].className == 'CSelectedRow') tbl.rows[i].className = '';" & vbCr
        s &= "}" & vbCr
        s &= "this.className = 'CSelectedRow';" & vbCr
        s &= "return true;" & vbCr
        s &= "}" & vbCr

        ' The highlight is an inline background, not a class: TrDblClick compares className with
        ' 'CSelectedRow' exactly.
        s &= "function HighlightRowsAttach(sTableId) {" & vbCr
        s &= "var tbl = document.getElementById(sTableId);" & vbCr
        s &= "if (!tbl) return;" & vbCr
        s &= "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
        s &= "    var tr = tbl.rows[i];" & vbCr
        s &= "    if (!tr.getAttribute('ondblclick')) continue;" & vbCr
        s &= "    tr.onmouseover = function () {" & vbCr
        s &= "        if (this.getAttribute('data-hl') == '1') return;" & vbCr
        s &= "        this.setAttribute('data-hl', '1');" & vbCr
        s &= "        this.setAttribute('data-oldbg', this.style.backgroundColor || '');" & vbCr
        s &= "        this.style.backgroundColor = '#E6EEF8';" & vbCr
        s &= "    };" & vbCr
        s &= "    tr.onmouseout = function () {" & vbCr
        s &= "        this.setAttribute('data-hl', '0');" & vbCr
        s &= "        this.style.backgroundColor = this.getAttribute('data-oldbg') || '';" & vbCr
        s &= "    };" & vbCr
        s &= "    tr.onclick = HighlightRowClick;" & vbCr
        s &= "}" & vbCr
        s &= "}" & vbCr

        s &= "if (window.addEventListener) window.addEventListener('load', function () { HighlightRowsAttach('" & sTable & "'); }, false);" & vbCr
        s &= "else if (window.attachEvent) window.attachEvent('onload', function () { HighlightRowsAttach('" & sTable & "'); });" & vbCr

        Return s
    End Function

End Module
