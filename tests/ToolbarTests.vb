''' <summary>Job 10: the configured toolbar of the example's second table and its user-defined buttons.</summary>
<Collection("changing site")>
Public Class ToolbarTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ChangingSite)
        m_oSite = oSite
    End Sub

    ''' <summary>Clicks the toolbar button with the caption given, with record 2 chosen on the client.</summary>
    Private Function Click(ByVal oBrowser As Browser, ByVal sCaption As String) As String
        ' Each click starts by opening the customers table, because a previous click may have
        ' redirected the browser elsewhere.
        Dim sPage As String = oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        ' Finds a user-defined button (UDB_ argument) whose caption span holds the caption, padded
        ' or not with &nbsp;. The argument is HTML-encoded in the page, which is why it is decoded
        ' before posting.
        Dim sArgument As String = Regex.Match(sPage, "__doPostBack\('Grid1','(UDB_[^']*)'\)""><img[^>]*><span class=""CToolbarButtonCaption"">(&nbsp;)?" & sCaption & "(&nbsp;)?<").Groups(1).Value
        ' An empty argument means no button with that caption was found.
        Assert.NotEqual("", sArgument)
        ' hidTag stands in for the row chosen on the client, here record 2, the customer Бета.
        Return oBrowser.PostBack("Grid1", WebUtility.HtmlDecode(sArgument), "hidTag", "Grid1SelectedRow:ID=2")
    End Function

    Private Shared Function Message(ByVal sPage As String) As String
        ' Returns the message label's text up to the first tag, or an empty string when there is
        ' no label.
        Return Regex.Match(sPage, "id=""lblMessage"">([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub DrawsTheConfiguredToolbar()
        Dim sToolbar As String = Regex.Match(New Browser(m_oSite).Open("Default.aspx?DbTable=tblCustomers"), "<table border=""0"" id=""tblGrid1Toolbar"".*?</table>", RegexOptions.Singleline).Value
        Assert.Contains("title=""Добавить новую запись""", sToolbar)
        Assert.Contains("<span class=""CToolbarButtonCaption"">Форма</span>", sToolbar)
        Assert.Contains("<span class=""CToolbarButtonCaption"">&nbsp;SQL&nbsp;</span>", sToolbar)
        Assert.DoesNotContain("Скрытая", sToolbar)
        Assert.DoesNotContain("DeleteAll()", sToolbar)
        ' Carriage returns are removed first. The pattern then checks that Delete is an image with
        ' no caption, followed by a 3px spacer cell and then the Refresh button.
        Assert.Matches("Delete\(\)""><img[^>]*></a></td><td style=""width: 3px;"">&nbsp;</td><td class=""CToolbarButton""[^>]*><a[^>]*'Refresh'", sToolbar.Replace(vbCr, ""))
        ' An apostrophe in a button line reaches the script as Chr(145); a double quote is dropped.
        Assert.Contains("SET City = ‘Омск‘ WHERE", sToolbar)
        ' The <ID> placeholder stays literal in the page and is only replaced on click, giving
        ' …/customers/2 for record 2.
        Assert.Contains("UDB_OpenSite_Url:=http://localhost/customers/<ID>_", WebUtility.HtmlDecode(sToolbar))
    End Sub

    <Fact>
    Public Sub ARoleUserFallsBackToTheUsersToolbar()
        Dim oBrowser As New Browser(m_oSite)
        ' Only sets the role flag in the session. The same browser keeps that session for the next
        ' request.
        oBrowser.Open("HostCalls.aspx?PermissionsByRoles=true")
        Dim sPage As String = oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        Assert.Contains("Перейти к заказу", sPage)
        Assert.DoesNotContain("CToolbarButtonCaption"">Форма<", sPage)
    End Sub

    <Fact>
    Public Sub ButtonsThatOpenAnotherPageRedirectWithTheirValues()
        Dim oBrowser As New Browser(m_oSite)
        Click(oBrowser, "Форма")
        Assert.EndsWith("/Details.aspx", oBrowser.Location)
        Assert.Equal("CustomerCard", oBrowser.SessionValue("CustomForm"))
        Click(oBrowser, "Отчет")
        Assert.EndsWith("/Report.aspx", oBrowser.Location)
        Assert.Equal("Customers", oBrowser.SessionValue("Report"))
        Click(oBrowser, "Карточка")
        Assert.EndsWith("/Details.aspx?DbTable=tblOrders", oBrowser.Location)
        ' The card button stores the chosen key 2 under the target table's name and turns its
        ' sub-tables off.
        Assert.Equal("2", oBrowser.SessionValue("tblOrders|KeyFieldValue"))
        Assert.Equal("False", oBrowser.SessionValue("tblOrders|ShowSubTables"))
        Click(oBrowser, "Таблица")
        Assert.EndsWith("/Table.aspx", oBrowser.Location)
        ' The filter string holds Customer = Бета, the name of record 2.
        Assert.Equal("1|AND||Customer|=|Бета|", oBrowser.SessionValue("tblOrders.RowFilter"))
        Click(oBrowser, "Сайт")
        Assert.Equal("http://localhost/customers/2", oBrowser.Location)
    End Sub

    <Fact>
    Public Sub GoesToARecordOfThisOrAnotherTable()
        Dim oBrowser As New Browser(m_oSite)
        ' Jumping to an order records its key in LastID.
        Click(oBrowser, "Заказ")
        Assert.EndsWith("/Table.aspx", oBrowser.Location)
        Assert.Equal("2", oBrowser.SessionValue("LastID"))
        oBrowser.Open("Default.aspx?DbTable=tblOrders")
        ' The orders grid then lists only key 2.
        Assert.Equal("2", oBrowser.Keys())
        Click(oBrowser, "Гамма")
        Assert.Equal("3", oBrowser.Keys())
        ' The customers page draws no filter rows, so its DeleteFilters() script only posts.
        Assert.Contains("onclick=""DeleteFilters()""", oBrowser.Page)
        ' Removing the filters brings back all five customers, and the reopened page shows the
        ' same five.
        oBrowser.PostBack("Grid1", "DeleteFilters")
        Assert.Equal("1,2,3,4,5", oBrowser.Keys())
        oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        Assert.Equal("1,2,3,4,5", oBrowser.Keys())
    End Sub

    <Fact>
    Public Sub RunsTheButtonsSqlOnTheChosenRecord()
        Dim oBrowser As New Browser(m_oSite)
        ' Takes the first SQL button's argument, decoded.
        Dim sArgument As String = WebUtility.HtmlDecode(Regex.Match(oBrowser.Open("Default.aspx?DbTable=tblCustomers"), "__doPostBack\('Grid1','(UDB_ExecuteSQL_[^']*)'\)").Groups(1).Value)
        ' Keeps the rows containing an e-mail address and reads field 2, the city. For example,
        ' "2|Бета|Казань|…" gives Казань. The query is evaluated again on each call.
        Dim Cities = Function() String.Join(",", oBrowser.Rows().Where(Function(s) s.Contains("@")).Select(Function(s) s.Split("|"c)(2)))
        oBrowser.PostBack("Grid1", "SelectCommand_ID=4")
        oBrowser.PostBack("Grid1", sArgument)
        ' Only the fourth customer, the one selected, becomes Омск.
        Assert.Equal("Москва,Казань,Омск,Омск,Казань", Cities())
        ' hidTag overrides the server-side selection, so record 1 is changed this time.
        oBrowser.PostBack("Grid1", sArgument, "hidTag", "Grid1SelectedRow:ID=1")
        Assert.Equal("Омск,Казань,Омск,Омск,Казань", Cities())
    End Sub

    <Fact>
    Public Sub ARecordsQuotesStayInsideItsButton()
        Dim oBrowser As New Browser(m_oSite)
        ' Gives user 17 an orders toolbar with a Form button whose parameter is the record's
        ' <Note>. The UPDATE stores a note containing double quotes and an apostrophe.
        oBrowser.Open("HostCalls.aspx?UserID=17&Setting=17.tblOrders.ToolbarFullString&Value=" & Uri.EscapeDataString("Refresh||Обновить|REFRESH|1|1|||~UDB1|Форма|Открыть форму|Form|1|1|ShowForm|<Note>|") &
                      "&Run=" & Uri.EscapeDataString("UPDATE tblOrders SET Note = 'Заказ ""Д''Артаньяна""' WHERE ID = 1"))
        Dim sArgument As String = Regex.Match(oBrowser.Open("Default.aspx"), "onclick=""__doPostBack\('Grid1','(UDB_ShowForm_[^']*)'\)""").Groups(1).Value
        oBrowser.PostBack("Grid1", WebUtility.HtmlDecode(sArgument))
        Assert.EndsWith("/Details.aspx", oBrowser.Location)
        ' Заказ "Д'Артаньяна" arrives as Заказ Д followed by Chr(145) and Артаньяна.
        Assert.Equal("Заказ Д" & Chr(145) & "Артаньяна", oBrowser.SessionValue("CustomForm"))
    End Sub

    <Fact>
    Public Sub MakesADocumentByItsTemplate()
        Dim oBrowser As New Browser(m_oSite)
        Click(oBrowser, "Письмо")
        ' The document's name carries the record key, 2.
        Dim sDocument As String = Path.Combine(m_oSite.SiteFolder, "Documents", "Letter_2.rtf")
        Assert.Contains("Dear Бета,\par City: Казань", File.ReadAllText(sDocument))
        ' The customer's row now ends with the document's file name.
        Assert.Contains("2|Бета|Казань|11.01.2026|client2@example.com|Letter_2.rtf", oBrowser.Rows())
        oBrowser.Open("Default.aspx?DbTable=tblCustomers")
        ' A template path leading out of the templates folder is reported as not found.
        Assert.StartsWith("ОШИБКА: Файл-шаблон не найден", Message(oBrowser.PostBack("Grid1", "UDB_DocumentByTemplate_Template:=../web.config, FileFormula:=x.rtf_2")))
        ' A target path with ../ is rejected, and the next assert confirms nothing was written to
        ' the site root.
        Assert.Equal("ОШИБКА: Целевой файл не задан!", Message(oBrowser.PostBack("Grid1", "UDB_DocumentByTemplate_Template:=Letter.rtf, FileFormula:=../x.rtf_2")))
        Assert.False(File.Exists(Path.Combine(m_oSite.SiteFolder, "x.rtf")))
    End Sub

    <Fact>
    Public Sub SendsTheMailItDescribes()
        Dim oBrowser As New Browser(m_oSite)
        Dim sMail As String = Path.Combine(m_oSite.SiteFolder, "Mail")
        ' Files may already exist from earlier tests on the shared site, or the folder may not
        ' exist yet, so the count is taken first.
        Dim iBefore As Integer = If(Directory.Exists(sMail), Directory.GetFiles(sMail).Length, 0)
        Assert.Equal("Отправлено мейлов: 2 на client1@example.com; client2@example.com", Message(Click(oBrowser, "Почта")))
        ' Reads every file in the folder, old and new, which is why the count is compared with
        ' iBefore + 2.
        Dim aNew = Directory.GetFiles(sMail).Select(Function(s) File.ReadAllText(s))
        Assert.Equal(iBefore + 2, aNew.Count())
        Assert.Contains(aNew, Function(s) s.Contains("To: client2@example.com"))
    End Sub
End Class
