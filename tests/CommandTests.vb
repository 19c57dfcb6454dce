''' <summary>Jobs 7 and 8: record commands, exports, documents and design commands.</summary>
<Collection("changing site")>
Public Class RecordCommandTests
    Private ReadOnly m_oSite As ExampleSite

    ''' <summary>
    ''' The fixture is ChangingSite, a second site with its own data, because these tests add and
    ''' delete rows. The field is typed as the base ExampleSite, so Browser takes it as any other
    ''' site.
    ''' </summary>
    Public Sub New(ByVal oSite As ChangingSite)
        m_oSite = oSite
    End Sub

    <Fact>
    Public Sub DuplicatesARecordThenDeletesTheRowTheClientHolds()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Counts are taken at the start and compared relative to it, so the test holds whatever
        ' rows other tests of this collection have already added or removed.
        Dim iCount As Integer = oBrowser.RecordCount()
        oBrowser.PostBack("Grid1", "Duplicate_3")
        Assert.Equal(iCount + 1, oBrowser.RecordCount())
        oBrowser.PostBack("Grid1", "MoveLast")
        ' After MoveLast the copy is the selected row, which Rows marks with a leading "*". The
        ' pattern checks the copied date, customer, status, amount and quantity, and the masked
        ' last cell.
        Dim sCopy As String = oBrowser.Rows().Last(Function(s) s.StartsWith("*"))
        Assert.Matches("\|10\.01\.2026\|Альфа\|Новый\|3\s000,50\|4\|Нет\|\*\*\*$", sCopy)
        ' The "*" is stripped and the first cell kept, which is the copy's new key.
        Dim sNewKey As String = sCopy.Substring(1).Split("|"c)(0)
        ' The posted key is the one drawn with the page; the row chosen on the client (hidTag) takes its place.
        oBrowser.PostBack("Grid1", "Delete_1", "hidTag", "Grid1SelectedRow:ID=" & sNewKey)
        ' The count is back to iCount and row 1 stays first, which shows that the deleted row is
        ' the copy named in hidTag and not key 1 from the argument.
        Assert.Equal(iCount, oBrowser.RecordCount())
        oBrowser.PostBack("Grid1", "MoveFirst")
        Assert.StartsWith("1,", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub DeletesAllRowsUnderAFilterAndLeavesTheOthers()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        Dim iCount As Integer = oBrowser.RecordCount()
        ' Only the Customer = Гамма filter is set, and it leaves exactly five rows, so DeleteAll
        ' removes those five and no others.
        oBrowser.PostBack("Grid1", "ApplyFiltersClick", "chkGrid1TurnOn1", "on", "ddlGrid1Field1", "Customer", "ddlGrid1Op1", "=", "txtGrid1Find1", "Гамма")
        Assert.Equal(5, oBrowser.RecordCount())
        Assert.Contains("Нет записей", oBrowser.PostBack("Grid1", "DeleteAll"))
        ' The filter fields are blanked as the client does before posting. Without this, PostBack
        ' would resend the checked box and values as the page drew them.
        oBrowser.PostBack("Grid1", "DeleteFilters", "chkGrid1TurnOn1", "", "ddlGrid1Field1", "", "ddlGrid1Op1", "", "txtGrid1Find1", "")
        Assert.Equal(iCount - 5, oBrowser.RecordCount())
        ' Page 2 is read too, so the check for Гамма covers more than the first ten rows.
        Assert.DoesNotContain("Гамма", oBrowser.PostBack("Grid1", "PageIndexChanged_1"))
    End Sub
End Class

<Collection("site")>
Public Class RedirectCommandTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
    End Sub

    <Fact>
    Public Sub EditAndAddRedirectToTheDetailsPage()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        oBrowser.PostBack("Grid1", "Edit_4")
        ' AllowAutoRedirect is off, so Location holds the redirect target. Answer leaves Page
        ' unchanged when a redirect comes back.
        Assert.EndsWith("/Details.aspx?DbTable=tblOrders&ID=4", oBrowser.Location)
        Assert.Equal("4", oBrowser.SessionValue("tblOrders|KeyFieldValue"))
        ' SessionValue opened HostCalls.aspx, which is now Page and Url, so Default.aspx is opened
        ' again before the next postback.
        oBrowser.Open("Default.aspx")
        oBrowser.PostBack("Grid1", "Add")
        ' Add goes to the same details page with ID=0. The session keeps the page to return to and
        ' the key field name.
        Assert.EndsWith("/Details.aspx?DbTable=tblOrders&ID=0", oBrowser.Location)
        Assert.EndsWith("/Default.aspx", oBrowser.SessionValue("ReturnUrl"))
        Assert.Equal("ID", oBrowser.SessionValue("KeyField"))
    End Sub

    <Fact>
    Public Sub ExportAndDesignCommandsRedirectWithTheirSessionValues()
        Dim oBrowser As New Browser(m_oSite)
        ' Each case holds the command argument, the path the redirect must end with, the session
        ' key to read, and its expected value.
        For Each aCase As String() In {({"ExportToExcel_4", "/ExportTable.aspx", "DocTypeKey", "Excel"}),
                                      ({"NewWordDoc_4", "/ExportByTemplate.aspx", "DocTypeKey", "Word"}),
                                      ({"ExportToCsv_4", "/ExportToCsv.aspx", "tblOrders|SQL", "SELECT * FROM tblOrders"}),
                                      ({"DocumentsPacket_4", "/DocumentsPacket.aspx", "tblOrders|KeyFieldValue", "4"}),
                                      ({"AddField", "/FieldProp.aspx", "Operation", "AddField"}),
                                      ({"Triggers", "/Triggers.aspx", "KeyField", "ID"})}
            ' The page is reopened on each pass, because the previous pass's SessionValue left
            ' HostCalls.aspx as the page that PostBack would post to.
            oBrowser.Open("Default.aspx")
            oBrowser.PostBack("Grid1", aCase(0))
            Assert.EndsWith(aCase(1), oBrowser.Location)
            Assert.Equal(aCase(3), oBrowser.SessionValue(aCase(2)))
        Next
    End Sub
End Class
