''' <summary>Jobs 11 and 15: the picker page in choose mode and the lookup editor's "..." button.</summary>
<Collection("site")>
Public Class ChooseTests
    ''' <summary>
    ''' The shared site comes from xUnit's "site" collection fixture, and each test builds its own
    ''' Browser on it.
    ''' </summary>
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
    End Sub

    <Fact>
    Public Sub ThePickerShowsTheTableInChooseMode()
        Dim oBrowser As New Browser(m_oSite)
        ' The picker lists tblCustomers unfiltered, so the first page holds keys 1 to 5.
        Dim sPage As String = oBrowser.Open("SelectValue.aspx?DbTable=tblCustomers&Field=Name&hidCommon=&Target=mbxCustomer")
        Assert.Equal("1,2,3,4,5", oBrowser.Keys())
        Assert.DoesNotContain("*", String.Join("", oBrowser.Rows()))
        ' Each row highlights on hover, and a double-click calls TrDblClick, the script that sends
        ' the choice back.
        Assert.Contains("<tr onmouseover=""this.className=&#39;CSelectedRow&#39;"" onmouseout=""this.className=&#39;&#39;"" ondblclick=""TrDblClick(this)"">", sPage)
        ' The hidden field records the position of the chosen column as 2; the stubbed ReadTag in
        ' the last test returns the same index.
        Assert.Contains("value=""LookupsTableFieldIndex:2""", sPage)
        ' The opener gets a postback whose argument is "ChoosenSet_" plus the Target id, which is
        ' what the last test imitates.
        Assert.Contains("window.opener.__doPostBack(0, 'ChoosenSet_' + sTargCtl);", sPage)
        ' Its filters are drawn in the toolbar's row, and its sort is kept apart from the table's own grid.
        Assert.Matches("(?s)id=""tblGrid1Toolbar"".*?</table>\s*<br />\s*<input type=""hidden"" id=""hidGrid1FiltersCount""", sPage)
        oBrowser.PostBack("Grid1", "SortCommand_Name")
        ' A second click on the same column reverses the order, so 1..5 becomes 5,4,3,2,1.
        oBrowser.PostBack("Grid1", "SortCommand_Name")
        Assert.Equal("5,4,3,2,1", oBrowser.Keys())
        ' The sort lives under a key prefixed with "ChooseMode.", so the table's own grid keeps
        ' its order.
        Assert.Equal("Name DESC", oBrowser.SessionValue("ChooseMode.1.tblCustomers.SortedField"))
        oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        Assert.Equal("1,2,3,4,5", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub ThePickerKeepsItsFiltersApartFromTheTablesGrid()
        Dim oBrowser As New Browser(m_oSite)
        Const sPicker As String = "SelectValue.aspx?DbTable=tblOrders&Field=Customer&hidCommon=&Target=mbxOrder"
        oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        ' This filter narrows the table's own grid to key 2, and the picker on the same table must
        ' still list 1 to 5.
        oBrowser.PostBack("Grid1", "ApplyFiltersClick", "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "Name", "ddlGrid1Op1", "Contains", "txtGrid1Find1", "Бета")
        Assert.Equal("2", oBrowser.Keys())
        oBrowser.Open("SelectValue.aspx?DbTable=tblCustomers&Field=Name&hidCommon=&Target=mbxCustomer")
        Assert.Equal("1,2,3,4,5", oBrowser.Keys())
        ' The picker draws its filters once, in the toolbar's row.
        Assert.Single(Regex.Matches(oBrowser.Open(sPicker), "id=""ddlGrid1Field1"""))
        ' The orders picker, filtered by Customer contains "Бета", leaves keys 6 to 10.
        oBrowser.PostBack("Grid1", "ApplyFiltersClick", "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "Customer", "ddlGrid1Op1", "Contains", "txtGrid1Find1", "Бета")
        Assert.Equal("6,7,8,9,10", oBrowser.Keys())
        ' Reopening the picker restores its filter: the checkbox stays checked and the search text
        ' is kept.
        Dim sPage As String = oBrowser.Open(sPicker)
        Assert.Equal("6,7,8,9,10", oBrowser.Keys())
        Assert.Matches("id=""chkGrid1TurnOn1""[^>]* checked", sPage)
        Assert.Contains("value=""Бета""", sPage)
        ' The main page still counts 25 rows with 10 shown, not the five the picker's filter left.
        Assert.Contains("всего 25 (показано 10)", oBrowser.Open("Default.aspx"))
        oBrowser.Open(sPicker)
        ' Posting empty filter fields with DeleteFilters clears the picker's filter, so its first
        ' page again runs from 1 to 10.
        oBrowser.PostBack("Grid1", "DeleteFilters", "chkGrid1TurnOn1", "", "ddlGrid1Field1", "", "ddlGrid1Op1", "", "txtGrid1Find1", "")
        Assert.Equal("1,2,3,4,5,6,7,8,9,10", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub TheLookupEditorsButtonOpensThePicker()
        Dim oBrowser As New Browser(m_oSite)
        Dim sPage As String = oBrowser.Open("Default.aspx")
        Assert.Contains("<input type=""button"" id=""btnChooseCustomer"" value=""..."" onClick=""ChooseButtonClick('tblCustomers', 'Name', mbxCustomer)""", sPage)
        ' This script builds the same SelectValue.aspx address the other tests open, passing
        ' hidCommon's current value.
        Assert.Contains("window.open('SelectValue.aspx?DbTable='+sLookupsTable+'&Field='+sLookupsTableField+'&hidCommon='+hidCommon.value+'&Target='+txt.id", sPage)
        ' Loading the page stores the lookup table's base query in session.
        Assert.Equal("SELECT * FROM tblCustomers", oBrowser.SessionValue("tblCustomers.FORMULA"))
    End Sub

    <Fact>
    Public Sub TheOpenerReadsTheChosenValue()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' What the picker's TrDblClick does in the opener: the value into the box, the line into hidCommon, then a postback.
        Dim sPage As String = oBrowser.PostBack("0", "ChoosenSet_mbxCustomer", "mbxCustomer$ctl00", "Гамма", "hidCommon", "Клиент:Гамма|Город:Омск|")
        ' The chosen value reaches both the record's Customer field and the lookup box.
        Assert.Contains("Customer=Гамма<br />", sPage)
        Assert.Contains("id=""mbxCustomer"" type=""text"" value=""Гамма""", sPage)
        ' The picker's TrDblClick, run on an opener whose picture was cleared first: the clear marker stays.
        Dim sScript As String = Regex.Match(New Browser(m_oSite).Open("SelectValue.aspx?DbTable=tblCustomers&Field=Name&hidCommon=&Target=mbxCustomer"), "function TrDblClick\(tr\) \{.*?window\.close\(\);\s*\}", RegexOptions.Singleline).Value
        ' TrDblClick runs under stub objects: hidCommon starts as "|Photo|", ReadTag picks cell 2,
        ' and the header names that column "Клиент". The script prints the resulting hidCommon.
        Dim sHidCommon As String = Browser.RunScript("var hidCommon = {value: '|Photo|'}, box = {value: ''}, location = {href: 'x&Target=mbxCustomer'};" &
            "var window = {close: function () {}, opener: {__doPostBack: function () {}, document: {getElementById: function (s) { return s == 'hidCommon' ? hidCommon : box; }}}};" &
            "function ReadTag() { return 2; } function Cell(s) { return {innerHTML: s, innerText: s}; }" &
            "var tr = {cells: [Cell(''), Cell('3'), Cell('Гамма')], parentNode: {parentNode: {rows: [{cells: [Cell(''), Cell('№'), Cell('Клиент')]}]}}};" &
            sScript & " TrDblClick(tr); process.stdout.write(hidCommon.value);")
        sPage = oBrowser.PostBack("0", "ChoosenSet_mbxCustomer", "mbxCustomer$ctl00", "Гамма", "hidCommon", sHidCommon)
        ' Photo comes back empty, so the clear marker survived the value being added.
        Assert.Contains("Photo=<br />", sPage)
    End Sub
End Class
