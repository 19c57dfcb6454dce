' Stand-in for the maker's helper library PSCommon (module MJavaScript): only the members DalnoTix calls.

Public Module MJavaScript

    ''' <summary>
    ''' JavaScript text (no script tag) with the common client functions of the grid pages.
    ''' bTagFunctions    - ReadTag(tag), WriteTag(tag, value) on the hidden field hidTag
    '''                    ("tag:value" items joined by "~").
    ''' bSelectTr        - SelectTr(sId, iRow) and GetGridID(tbl): marks row iRow of table grdMain
    '''                    as CSelectedRow and writes "&lt;gridID&gt;SelectedRow" = "ID=&lt;key&gt;" to hidTag.
    ''' bSyncSelectedRow - on load, the row the server rendered as CSelectedRow is written to hidTag.
    ''' The other switches name client helpers that no page here uses; they add nothing.
    ''' </summary>
    Public Function GetCommonFunctions(ByVal bTagFunctions As Boolean, ByVal bSelectTr As Boolean, ByVal bSyncSelectedRow As Boolean,
                                       ByVal b4 As Boolean, ByVal b5 As Boolean, ByVal b6 As Boolean, ByVal b7 As Boolean,
                                       ByVal b8 As Boolean, ByVal b9 As Boolean) As String
        Dim s As String = ""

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
            s &= "return false;" & vbCr
            s &= "}" & vbCr
        End If

        If bSyncSelectedRow Then
            ' The server renders the selected record with class CSelectedRow: hidTag gets its key.
            s &= "window.addEventListener('load', function () {" & vbCr
            s &= "var tbl = document.getElementById('grdMain');" & vbCr
            s &= "if (!tbl || typeof WriteTag != 'function' || typeof GetGridID != 'function') return;" & vbCr
            s &= "for (var i = 0; i < tbl.rows.length; i++) {" & vbCr
            s &= "    var tr = tbl.rows[i];" & vbCr
            s &= "    if (tr.className != 'CSelectedRow' || tr.cells.length < 2) continue;" & vbCr
            s &= "    var sKey = (tr.cells[1].innerText || tr.cells[1].textContent || '').replace(/^[\s\u00a0]+|[\s\u00a0]+$/g, '');" & vbCr
            s &= "    var sGridID = GetGridID(tbl);" & vbCr
            s &= "    if (sGridID) WriteTag(sGridID + 'SelectedRow', 'ID=' + sKey);" & vbCr
            s &= "    break;" & vbCr
            s &= "}" & vbCr
            s &= "});" & vbCr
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
        s &= "if (SubTableSelectedKey(n) == '' || !confirm('Удалить запись?')) return false;" & vbCr
        s &= "return SubTableEdit(n, sArg);" & vbCr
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
