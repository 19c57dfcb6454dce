''' <summary>Job 9: sub-tables and picture fields of the selected record.</summary>
<Collection("changing site")>
Public Class SubTableTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ChangingSite)
        m_oSite = oSite
    End Sub

    ''' <summary>The keys of the rows of sub-table tab n.</summary>
    Private Shared Function SubRows(ByVal sPage As String, ByVal n As Integer) As String
        ' Cuts out the markup of sub-table tab n. The lazy match ends at the first closing table
        ' tag after the tab's opening tag, and Singleline lets it cross line breaks. A missing tab
        ' gives an empty string, so the result is also empty.
        Dim sTab As String = Regex.Match(sPage, "<table id=""tblSubTable" & n & """.*?</table>", RegexOptions.Singleline).Value
        ' Keys are joined in the order they appear in the page, so "10,9" differs from "9,10" and
        ' the sort can be asserted.
        Return String.Join(",", From oMatch As Match In Regex.Matches(sTab, "data-key=""(\d+)""") Select oMatch.Groups(1).Value)
    End Function

    <Fact>
    Public Sub ShowsSortsDeletesAndAddsTheSelectedRecordsSubTableRows()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Selecting order 5 fills tab 1 with its item rows, keys 9 and 10.
        Assert.Equal("9,10", SubRows(oBrowser.PostBack("Grid1", "SelectCommand_ID=5"), 1))
        ' Sorting the tab by Product reverses the two rows.
        Assert.Equal("10,9", SubRows(oBrowser.PostBack("Grid1", "SubTableSort_tblOrderItems|Product"), 1))
        Assert.Equal("10", SubRows(oBrowser.PostBack("Grid1", "SubTableDelete_tblOrderItems|9"), 1))
        ' The fields after the table are the tab caption, key field, bound field and parent key 5.
        ' Adding opens Details with ID=0 and leaves the bound field's name in the session.
        oBrowser.PostBack("Grid1", "SubTableAdd_tblOrderItems|Позиции|ID|OrderID|5")
        Assert.EndsWith("/Details.aspx?DbTable=tblOrderItems&ID=0", oBrowser.Location)
        Assert.Equal("OrderID", oBrowser.SessionValue("BoundField"))
        ' The add redirected away, so the grid page is opened again before the next postback.
        oBrowser.Open("Default.aspx")
        ' Edit takes the same fields plus the row key 10, which ends up as ID=10 in the address.
        oBrowser.PostBack("Grid1", "SubTableEdit_tblOrderItems|Позиции|ID|OrderID|5|10")
        Assert.EndsWith("/Details.aspx?DbTable=tblOrderItems&ID=10", oBrowser.Location)
    End Sub

    <Fact>
    Public Sub ARecordWithNoRelatedRowsShowsItsTabEmpty()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Filters the grid to ID = 22, a record with no related rows. The match runs from tab 1's
        ' div to its Add button so that only that tab is checked.
        Dim sTab As String = Regex.Match(oBrowser.PostBack("Grid1", "ApplyFiltersClick", "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "ID",
                                                           "ddlGrid1Op1", "=", "txtGrid1Find1", "22"), "<div id=""divSubTable1"".*?id=""btnSubTable1Add""", RegexOptions.Singleline).Value
        Assert.Contains("Нет записей", sTab)
        Assert.DoesNotContain("data-key", sTab)
    End Sub

    <Fact>
    Public Sub TheChosenTabIsKept()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' SubTableTab(2) on the client writes 2 into hidSubTableTab.
        Dim sPage As String = oBrowser.PostBack("Grid1", "SelectCommand_ID=3", "hidSubTableTab", "2")
        Assert.Contains("id=""tdSubTableTab2"" class=""CSubTableTabSelected""", sPage)
        ' A fresh GET still marks tab 2 as selected, so the choice is kept past the postback that
        ' made it.
        Assert.Contains("id=""tdSubTableTab2"" class=""CSubTableTabSelected""", oBrowser.Open("Default.aspx"))
    End Sub

    <Fact>
    Public Sub ShowsTheSelectedRecordsPicture()
        Dim oBrowser As New Browser(m_oSite)
        Dim sPage As String = oBrowser.Open("Default.aspx")
        Assert.Contains("MyPostBack(&#39;Grid1&#39;,&#39;SelectCommand_ID=1&#39;)", sPage)
        ' The picture is written out as a temporary file under Images, and group 1 takes its
        ' relative src.
        Dim sImage As String = Regex.Match(sPage, "<table id=""tblGrid1Pics"".*?<img src=""(Images/temp_\w+\.jpg)""", RegexOptions.Singleline).Groups(1).Value
        ' The file is fetched with a separate browser and starts with the GIF signature, whatever
        ' its extension.
        Assert.StartsWith("GIF89a", New Browser(m_oSite).Open(sImage))
        ' Record 2 has no picture, so the picture table is not drawn at all.
        Assert.DoesNotContain("tblGrid1Pics", oBrowser.PostBack("Grid1", "SelectCommand_ID=2"))
    End Sub
End Class
