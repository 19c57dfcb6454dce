''' <summary>Jobs 5 and 6: the filters panel and the left filter panel.</summary>
<Collection("site")>
Public Class FilterTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
    End Sub

    Private Shared Function FilterRows(ByVal sPage As String) As String
        ' This returns the single digit after trGrid1Filter in each filter row's id, joined by
        ' commas, e.g. "1,2" for two rows. Only one digit is captured, so it suits rows 1 to 9.
        Return String.Join(",", From oMatch As Match In Regex.Matches(sPage, "<tr id=""trGrid1Filter(\d)") Select oMatch.Groups(1).Value)
    End Function

    <Fact>
    Public Sub AddsFillsAndAppliesAFilterAndKeepsIt()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' The first AddFilter draws row 1, and the second returns the page with rows 1 and 2.
        oBrowser.PostBack("Grid1", "AddFilter")
        Assert.Equal("1,2", FilterRows(oBrowser.PostBack("Grid1", "AddFilter")))
        Dim sPage As String = oBrowser.PostBack("Grid1", "ApplyFiltersClick", "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "Customer",
                                                "ddlGrid1Op1", "Contains", "txtGrid1Find1", "Бета")
        ' Customer contains Бета keeps keys 6 to 10.
        Assert.Equal("6,7,8,9,10", oBrowser.Keys())
        ' The redrawn panel keeps the row turned on, the chosen field and the searched value.
        Assert.Matches("id=""chkGrid1TurnOn1""[^>]* checked", sPage)
        Assert.Contains("<option value=""Customer"" selected>", sPage)
        Assert.Contains("value=""Бета""", sPage)
        ' A fresh GET still shows the filtered keys, so the filter outlives the postback that
        ' applied it.
        oBrowser.Open("Default.aspx")
        Assert.Equal("6,7,8,9,10", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub TheLeftPanelsCalendarAndListFilterTheRows()
        Dim oBrowser As New Browser(m_oSite)
        Dim sPage As String = oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        ' The calendar's id is read from the page instead of being fixed.
        Dim sCalendar As String = Regex.Match(sPage, "<table class=""CCalendar""[^>]* id=""(\w+)""").Groups(1).Value
        ' Each pass posts the argument (V plus digits) of the "<" previous-month link until the
        ' heading shows январь 2026.
        Do Until sPage.Contains("январь 2026")
            sPage = oBrowser.PostBack(sCalendar, Regex.Match(sPage, "__doPostBack\('" & sCalendar & "','(V\d+)'\)"" style=""color:Black"">&lt;").Groups(1).Value)
        Loop
        ' A day's argument is its day count from 1 Jan 2000. For 12 Jan 2026 that is 26*365 + 7
        ' leap days + 11 = 9508.
        oBrowser.PostBack(sCalendar, CStr((New DateTime(2026, 1, 12) - New DateTime(2000, 1, 1)).Days))
        Assert.Equal("3", oBrowser.Keys())
        ' The list and calendar filters combine: Омск still leaves customer 3, while Казань leaves
        ' none.
        oBrowser.PostBack("lstLeftPanelFilters0", "", "lstLeftPanelFilters0", "Омск")
        Assert.Equal("3", oBrowser.Keys())
        oBrowser.PostBack("lstLeftPanelFilters0", "", "lstLeftPanelFilters0", "Казань")
        Assert.Equal("", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub TheLeftPanelsListFiltersAloneAndItsFilterOutlivesASort()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        ' The list filter works with no date chosen, and a sort postback keeps it.
        oBrowser.PostBack("lstLeftPanelFilters0", "", "lstLeftPanelFilters0", "Омск")
        Assert.Equal("3", oBrowser.Keys())
        oBrowser.PostBack("Grid1", "SortCommand_Name")
        Assert.Equal("3", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub ALeftPanelFieldWithoutLookupsTakesNoList()
        Dim oBrowser As New Browser(m_oSite)
        ' HostCalls.aspx stores the LeftPanelFilters setting for user or role 17 as
        ' "1|RegDate~Name~City" before the table is opened.
        oBrowser.Open("HostCalls.aspx?UserIdOrRole=17&Setting=17.tblCustomers.LeftPanelFilters&Value=" & Uri.EscapeDataString("1|RegDate~Name~City"))
        oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        oBrowser.PostBack("lstLeftPanelFilters0", "", "lstLeftPanelFilters0", "Казань")
        ' Казань keeps customers 2 and 5.
        Assert.Equal("2,5", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub DeletesAMiddleFilterThenTheFirst()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        For i As Integer = 1 To 3
            oBrowser.PostBack("Grid1", "AddFilter")
        Next
        ' Three filters at once, all turned on, leave only key 6.
        oBrowser.PostBack("Grid1", "ApplyFiltersClick", "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "Status", "ddlGrid1Op1", "=", "txtGrid1Find1", "Новый",
                          "chkGrid1TurnOn2", "on", "ddlGrid1Field2", "Customer", "ddlGrid1Op2", "Contains", "txtGrid1Find2", "Бета",
                          "chkGrid1TurnOn3", "on", "ddlGrid1Field3", "Paid", "ddlGrid1Op3", "=", "txtGrid1Find3", "Да")
        Assert.Equal("6", oBrowser.Keys())
        ' DeleteFilter(i) on the client unchecks row i and blanks its operator and value before it posts.
        Assert.Equal("1,3", FilterRows(oBrowser.PostBack("Grid1", "DeleteFilter2", "chkGrid1TurnOn2", "", "ddlGrid1Op2", "", "txtGrid1Find2", "  ")))
        ' Without the Customer filter, Status Новый with Paid Да keeps every sixth key.
        Assert.Equal("6,12,18,24", oBrowser.Keys())
        ' After row 1 goes, the old row 3 is drawn as row 2, so rows are renumbered. Only the Paid
        ' filter is left, which keeps the even keys.
        Assert.Equal("2", FilterRows(oBrowser.PostBack("Grid1", "DeleteFilter1", "chkGrid1TurnOn1", "", "ddlGrid1Op1", "", "txtGrid1Find1", "  ")))
        Assert.Equal("2,4,6,8,10,12,14,16,18,20", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub DropsAnEmptyRowAndDeletesAllFilters()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' The count field claims two rows, but row 2 is posted with no field, operator or value.
        Dim sPage As String = oBrowser.PostBack("Grid1", "ApplyFiltersClick", "hidGrid1FiltersCount", "2",
                                                "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "Paid", "ddlGrid1Op1", "=", "txtGrid1Find1", "Да",
                                                "ddlGrid1Field2", "", "ddlGrid1Op2", "", "txtGrid1Find2", "")
        ' The empty row is dropped, and Paid Да alone gives 12 records.
        Assert.Equal("1", FilterRows(sPage))
        Assert.Contains("всего 12", sPage)
        ' DeleteFilters() on the client clears every row before it posts.
        sPage = oBrowser.PostBack("Grid1", "DeleteFilters", "chkGrid1TurnOn1", "", "ddlGrid1Field1", "", "ddlGrid1Op1", "", "txtGrid1Find1", "")
        ' All 25 records are back and row 1 is no longer checked.
        Assert.Contains("всего 25 (показано 10)", sPage)
        Assert.DoesNotMatch("id=""chkGrid1TurnOn1""[^>]* checked", sPage)
    End Sub
End Class
