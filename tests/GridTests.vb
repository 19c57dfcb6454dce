Imports System.Text.RegularExpressions

<Collection("site")>
Public Class ShowTableTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
    End Sub

    <Fact>
    Public Sub ShowsTheTableWithItsFormatsAndFooter()
        Dim sPage As String = New Browser(m_oSite).Open("Default.aspx")
        Assert.Contains("class=""CTableCaption"">Заказы<", sPage)
        Assert.Contains("Images/Table.gif", sPage)
        Assert.Contains("всего 25 (показано 10)", sPage)
        Assert.Contains(">04.01.2026<", sPage)
        Assert.Matches("1\s000,50<", sPage)
        Assert.Contains(">Да<", sPage)
        Assert.Contains(">Нет<", sPage)
        Assert.Contains(">***<", sPage)
        Assert.DoesNotContain("4276 0000", Regex.Match(sPage, "id=""grdMain"".*?</table>", RegexOptions.Singleline).Value)
        Assert.Matches("325\s012,50", sPage)
        Assert.Contains("∑", sPage)
        Assert.DoesNotContain("Нет записей", sPage)
    End Sub

    <Fact>
    Public Sub AnEmptyResultSaysNoRecords()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        Dim sPage As String = oBrowser.PostBack("Grid1", "ApplyFiltersClick", New Dictionary(Of String, String) From {
            {"hidGrid1FiltersCount", "1"}, {"chkGrid1TurnOn1", "on"}, {"ddlGrid1Field1", "Customer"},
            {"ddlGrid1Op1", "Contains"}, {"txtGrid1Find1", "нет такого"}})
        Assert.Contains("Нет записей", sPage)
        Assert.Contains("всего 0", sPage)
    End Sub

    <Fact>
    Public Sub ProgressBarWidthIsValueOfMax()
        Dim sPage As String = New Browser(m_oSite).Open("Default.aspx")
        Assert.Contains("width=""48%"" id=""Progress1""", sPage)
    End Sub
End Class
