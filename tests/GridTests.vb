''' <summary>Job 1 and job 17: the table as the example page shows it, and the progress bar.</summary>
<Collection("site")>
Public Class ShowTableTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
    End Sub

    <Fact>
    Public Sub ShowsTheTableWithItsFormatsAndFooter()
        Dim oBrowser As New Browser(m_oSite)
        Dim sPage As String = oBrowser.Open("Default.aspx")
        ' The caption, the table icon, and the count text with its shown part are checked first.
        Assert.Contains("class=""CTableCaption"">Заказы<", sPage)
        Assert.Contains("Images/Table.gif", sPage)
        Assert.Contains("всего 25 (показано 10)", sPage)
        ' Cells are formatted: dates as dd.MM.yyyy, amounts with grouped thousands and a comma
        ' decimal, booleans as Да/Нет, and a masked column as ***.
        Assert.Contains(">04.01.2026<", sPage)
        ' \s accepts any space as the group separator.
        Assert.Matches("1\s000,50<", sPage)
        Assert.Contains(">Да<", sPage)
        Assert.Contains(">Нет<", sPage)
        Assert.Contains(">***<", sPage)
        ' The card number must not appear inside grdMain; the grid shows that column masked.
        Assert.DoesNotContain("4276 0000", Regex.Match(sPage, "id=""grdMain"".*?</table>", RegexOptions.Singleline).Value)
        ' The footer shows the amount total with the ∑ sign.
        Assert.Matches("325\s012,50", sPage)
        Assert.Contains("∑", sPage)
        ' The add-filter button posts AddFilter to Grid1.
        Assert.Contains("onclick=""__doPostBack('Grid1','AddFilter')""", sPage)
        Assert.DoesNotContain("Нет записей", sPage)
    End Sub

    <Fact>
    Public Sub AnEmptyResultSaysNoRecords()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Contains "нет такого" matches no customer, so the grid shows the no-records text and a
        ' total of 0.
        Dim sPage As String = oBrowser.PostBack("Grid1", "ApplyFiltersClick", "hidGrid1FiltersCount", "1", "chkGrid1TurnOn1", "on",
                                                "ddlGrid1Field1", "Customer", "ddlGrid1Op1", "Contains", "txtGrid1Find1", "нет такого")
        Assert.Contains("Нет записей", sPage)
        Assert.Contains("всего 0", sPage)
    End Sub

    <Fact>
    Public Sub AGridLeftAtItsDefaultsShowsTheRecordCount()
        ' A grid on HostCalls.aspx with no settings of its own shows the same count text.
        Assert.Contains("всего 25 (показано 10)", New Browser(m_oSite).Open("HostCalls.aspx"))
    End Sub

    <Fact>
    Public Sub ProgressBarWidthIsValueOfMax()
        Dim sPage As String = New Browser(m_oSite).Open("Default.aspx")
        ' The bar's width is drawn as a percent attribute, here 48%.
        Assert.Contains("width=""48%"" id=""Progress1""", sPage)
    End Sub
End Class

''' <summary>Jobs 2, 3, 4 and 12: sort, page and move, select a record, and the host calls.</summary>
<Collection("site")>
Public Class NavigationTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
    End Sub

    <Fact>
    Public Sub SortsAscendingThenDescendingAndKeepsTheSort()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' The first sort on a column is ascending and draws the ascending arrow after its header.
        Assert.Contains("Сумма<img src=""Images/SortAsc.gif""", oBrowser.PostBack("Grid1", "SortCommand_Amount"))
        Assert.StartsWith("1,2,3", oBrowser.Keys())
        ' The second sort on the same column turns descending.
        Assert.Contains("Сумма<img src=""Images/SortDes.gif""", oBrowser.PostBack("Grid1", "SortCommand_Amount"))
        Assert.StartsWith("25,24,23", oBrowser.Keys())
        ' A fresh GET keeps the descending sort.
        oBrowser.Open("Default.aspx")
        Assert.StartsWith("25,24,23", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub AUserNotLoggedInKeepsNoSort()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("HostCalls.aspx?UserID=0")
        ' sPage is the first sort's answer, which draws no arrow. After the second sort the keys
        ' are still ascending, so no toggle was kept between postbacks.
        Dim sPage As String = oBrowser.PostBack("Grid1", "SortCommand_Amount")
        oBrowser.PostBack("Grid1", "SortCommand_Amount")
        Assert.DoesNotContain("Images/Sort", sPage)
        Assert.StartsWith("1,2,3", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub PagesThenMovesToTheLastRecord()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Pager links call MyPostBack with HTML-encoded quotes.
        Assert.Contains("MyPostBack(&#39;Grid1&#39;, &#39;PageIndexChanged_1&#39;)", oBrowser.Page)
        oBrowser.PostBack("Grid1", "PageIndexChanged_1")
        Assert.Equal("11,12,13,14,15,16,17,18,19,20", oBrowser.Keys())
        ' PreviousPage goes back to page 1 and selects its last row, 10.
        Assert.Contains("всего 25 (показано 10)", oBrowser.PostBack("Grid1", "PreviousPage"))
        Assert.Equal("10", oBrowser.SelectedKey())
        ' MoveLast opens page 3, whose 5 rows are keys 21 to 25, and selects 25.
        Assert.Contains("всего 25 (показано 5)", oBrowser.PostBack("Grid1", "MoveLast"))
        Assert.Equal("21,22,23,24,25", oBrowser.Keys())
        Assert.Equal("25", oBrowser.SelectedKey())
        ' NextPage on the last page keeps the same page and selection.
        oBrowser.PostBack("Grid1", "NextPage")
        Assert.Equal("25", oBrowser.SelectedKey())
        oBrowser.PostBack("Grid1", "MoveFirst")
        Assert.Equal("1", oBrowser.SelectedKey())
        ' A row chosen on the client does not change the page number a pager link posts.
        oBrowser.PostBack("Grid1", "PageIndexChanged_1", "hidTag", "Grid1SelectedRow:ID=3")
        Assert.Equal("11,12,13,14,15,16,17,18,19,20", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub AnEllipsisLinkOpensTheNextPages()
        Dim oBrowser As New Browser(m_oSite)
        ' The page size is set to 1 through HostCalls.aspx before tblOrderItems is opened.
        oBrowser.Open("HostCalls.aspx?WebPageSize=1")
        Dim sPage As String = oBrowser.Open("Default.aspx?DbTable=tblOrderItems")
        ' The argument of the link drawn as "..." is read from the page, and its index may be
        ' negative.
        oBrowser.PostBack("Grid1", Regex.Match(sPage, "MyPostBack\(&#39;Grid1&#39;, &#39;(PageIndexChanged_-?\d+)&#39;\);""[^>]*>\.\.\.<").Groups(1).Value)
        Assert.Equal("26", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub AGridSentToAnotherTableReadsThatTablesSettings()
        ' A grid opened on tblCustomers and sent to tblOrders draws tblOrders' caption and count.
        Dim sPage As String = New Browser(m_oSite).Open("HostCalls.aspx?DbTable=tblCustomers&Navigate=tblOrders")
        Assert.Contains("class=""CTableCaption"">Заказы<", sPage)
        Assert.Contains("всего 25 (показано 10)", sPage)
    End Sub

    <Fact>
    Public Sub TheSubTableFollowsTheRecordSelectedOnAnotherPage()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Paging selects the first row of the new page (11), and the sub-table follows it with a
        ' row keyed 21.
        Dim sPage As String = oBrowser.PostBack("Grid1", "PageIndexChanged_1")
        Assert.Equal("11", oBrowser.SelectedKey())
        Assert.Contains("<tr data-key=""21""", Regex.Match(sPage, "<table id=""tblSubTable1"".*?</table>", RegexOptions.Singleline).Value)
    End Sub

    <Fact>
    Public Sub ARecordCountOnAnExactLastPageShowsNoPart()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' ID > 5 leaves 20 records, exactly two full pages of 10.
        Assert.Contains("всего 20 (показано 10)", oBrowser.PostBack("Grid1", "ApplyFiltersClick", "hidGrid1FiltersCount", "1",
            "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "ID", "ddlGrid1Op1", ">", "txtGrid1Find1", "5"))
        ' On the last page all rows fit, so only the total is shown, with no shown part.
        Assert.Contains(">всего 20<", oBrowser.PostBack("Grid1", "PageIndexChanged_1"))
    End Sub

    <Fact>
    Public Sub SelectsARecordByCommandAndByTheClientsRow()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' The command selects key 8 and fills the editors with that record's values.
        oBrowser.PostBack("Grid1", "SelectCommand_ID=8")
        Assert.Equal("8", oBrowser.SelectedKey())
        Assert.Contains("id=""mbxCustomer"" type=""text"" value=""Бета""", oBrowser.Page)
        ' The row chosen on the client (hidTag) wins over the key in the Edit argument.
        oBrowser.PostBack("Grid1", "Edit_8", "hidTag", "Grid1SelectedRow:ID=3")
        Assert.EndsWith("Details.aspx?DbTable=tblOrders&ID=3", oBrowser.Location)
    End Sub

    <Fact>
    Public Sub AKeyNotOnThePageSelectsTheFirstRow()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Key 7 is selected first, then key 15, which is not on page 1, so the first row is
        ' selected instead.
        oBrowser.PostBack("Grid1", "SelectCommand_ID=7")
        oBrowser.PostBack("Grid1", "SelectCommand_ID=15")
        Assert.Equal("1", oBrowser.SelectedKey())
    End Sub

    <Fact>
    Public Sub HostCallsReadTheBoundGrid()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("HostCalls.aspx")
        oBrowser.PostBack("Grid1", "SelectCommand_ID=2")
        ' The host calls' results are read from the pre block, HTML-decoded, one name=value per
        ' line.
        Dim sResults As String = WebUtility.HtmlDecode(Regex.Match(oBrowser.Page, "<pre id=""hostcalls"">(.*?)</pre>", RegexOptions.Singleline).Groups(1).Value)
        Assert.Contains("Fields=ID|№|1~OrderDate|Дата|1~Customer|Клиент|1~", sResults)
        Assert.Contains("FieldNames=ID~OrderDate~Customer~Status~", sResults)
        ' Item values are raw: an ISO date and an unformatted amount.
        Assert.Contains("ItemRows=10" & vbLf & "ItemDate=2026-01-04" & vbLf & "ItemAmount=1000,5", sResults)
        Assert.Contains("Customers=Альфа,Альфа,Альфа,Альфа,Альфа,Бета,", sResults)
        Assert.Contains("CellValue=Закрыт" & vbLf & "CellText=07.01.2026", sResults)
        Assert.Contains("ColumnText=Альфа/Закрыт", sResults)
        Assert.Contains("MyColumns=Сумма" & vbLf & "SortByView=25", sResults)
        Assert.Contains("Toolbar=Add,ДОБАВИТЬ,Добавить,ADD,True,False,Cmd,Par,Ctrl+A", sResults)
        ' The selected key is reported as 2/2.
        Assert.Contains("SelectedKey=2/2", sResults)
    End Sub
End Class
