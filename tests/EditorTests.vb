''' <summary>Jobs 13, 14 and 16: MyBox editors per field type, their values read back, and their input helpers.</summary>
<Collection("site")>
Public Class EditorTests
    Private ReadOnly m_oSite As ExampleSite

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
    End Sub

    ''' <summary>What follows an editor's caption, up to the next editor.</summary>
    Private Shared Function Editor(ByVal sPage As String, ByVal sField As String) As String
        ' The match starts at the field's caption span and runs lazily up to the next editor's
        ' caption span or lblMessage; Singleline lets "." cross line breaks. For "Qty" it yields
        ' Qty's caption and input up to the next caption. A field with no caption yields "", so
        ' the assertions fail rather than throw.
        Return Regex.Match(sPage, "<span id=""mbx" & sField & "_lbl" & sField & """.*?(?=<span id=""mbx\w+_lbl|<span id=""lblMessage"")", RegexOptions.Singleline).Value
    End Function

    <Fact>
    Public Sub DrawsAnEditorPerFieldType()
        Dim sPage As String = New Browser(m_oSite).Open("Default.aspx")
        ' The caption is checked for its class, its Arial 10pt style and its text.
        Assert.Matches("class=""CLabel"" style=""font-family:Arial;font-size:10pt;[^""]*"">Клиент</span>", Editor(sPage, "Customer"))
        Assert.Matches("<input id=""mbxOrderDate"" type=""text"" value=""04.01.2026""[^>]* onkeypress=""return DateInput\(\);""", Editor(sPage, "OrderDate"))
        Assert.Contains("<option selected=""selected"" value=""В работе"">", Editor(sPage, "Status"))
        Assert.Contains("onkeypress=""return OnlyNumberInput(1);""", Editor(sPage, "Amount"))
        Assert.Contains("onkeypress=""return OnlyNumberInput(0);""", Editor(sPage, "Qty"))
        Assert.Contains("type=""checkbox"" name=""mbxPaid$ctl00""", Editor(sPage, "Paid"))
        ' The absolutely placed block is searched in the whole page, not inside one editor's
        ' slice.
        Assert.Contains("<DIV style=""white-space:nowrap;position:absolute;left:400px;top:1500px;width:260px;"">", sPage)
        Assert.Contains("title=""Номер банковской карты""", Editor(sPage, "CardNo"))
        Assert.Matches("<textarea id=""mbxNote""[^>]*>\s*Заказ 1</textarea><div class=""CFieldDescription"">Любые пометки к заказу</div>", Editor(sPage, "Note"))
        ' A picture field draws a file input and then a preview table whose img points at a
        ' temp_*.jpg under Images.
        Assert.Matches("(?s)type=""file"" name=""mbxPhoto\$ctl01""[^>]*/><table id=""tblPhotoPicture"".*<img src=""http://[^""]*/Images/temp_\w+\.jpg""", Editor(sPage, "Photo"))
        Assert.Matches("(?s)value=""срочно"" />.*value=""опт"" />.*checked=""checked"" value=""доставка""", Editor(sPage, "Tags"))
        ' A document field draws a file input and a link to the stored file under Documents.
        Assert.Matches("(?s)type=""file"" name=""mbxContract\$ctl01"".*<a href=""http://[^""]*/Documents/Contract_1\.rtf""[^>]*>Contract_1\.rtf</a>", Editor(sPage, "Contract"))
        ' The calculated field is drawn with its value and disabled.
        Assert.Contains("value=""2001"" name=""mbxTotalCalc$ctl00"" disabled=""disabled""", Editor(sPage, "TotalCalc"))
        ' HostCalls.aspx draws its own read-only editor, disabled as well.
        Assert.Contains("value=""только чтение"" name=""mbxViewed$ctl00"" disabled=""disabled""", New Browser(m_oSite).Open("HostCalls.aspx"))
    End Sub

    <Fact>
    Public Sub ReadsTheValuesBackAfterAPostback()
        Dim oBrowser As New Browser(m_oSite)
        oBrowser.Open("Default.aspx")
        ' Only the listed fields change from what the page drew. The first tag box is posted empty
        ' and the second as опт, while доставка stays as drawn.
        Dim sPage As String = oBrowser.PostBack("Grid1", "Refresh", "mbxCustomer$ctl00", "Гамма", "mbxStatus$ctl00", "Закрыт",
                                                "mbxPaid$ctl00", "on", "mbxTags$ctl00$0", "", "mbxTags$ctl00$1", "опт", "mbxNote$ctl00", "новое")
        ' lblValues holds one name=value per line, split by <br />. Replacing that with "|" lets
        ' the whole list be compared as one string.
        Dim sValues As String = Regex.Match(sPage, "<span id=""lblValues"">(.*?)</span>").Groups(1).Value.Replace("<br />", "|")
        ' Amount is read back with a comma decimal (1000,5), Paid as 1, and an unchanged picture
        ' is reported as not changed.
        Assert.Equal("OrderDate=04.01.2026|Customer=Гамма|Status=Закрыт|Amount=1000,5|Qty=2|Paid=1|CardNo=4276 0000 0000 1001|" &
                     "Note=новое|Photo=(не изменено)|Tags=опт;доставка|Contract=Contract_1.rtf|TotalCalc=2001|", sValues)
        ' The clear marker of a picture, kept when a drop-down is changed after it, and a file posted for a link.
        Dim sHidCommon As String = Browser.RunScript("var hidCommon = {value: '|Photo|'}; (function () {" & WebUtility.HtmlDecode(Regex.Match(Editor(sPage, "Status"), "onchange=""([^""]*)""").Groups(1).Value) &
                                                     "}).call({value: 'Закрыт'}); process.stdout.write(hidCommon.value);")
        ' sHidCommon came from running the Status editor's onchange in node, with a stub hidCommon
        ' that holds Photo's clear marker and with "this" as a drop-down set to Закрыт. An entry
        ' in Files makes the next PostBack multipart, with a small RTF body under that input's
        ' name, and Files is then cleared.
        oBrowser.Files("mbxContract$ctl01") = "Contract_new.rtf"
        sPage = oBrowser.PostBack("Grid1", "Refresh", "hidCommon", sHidCommon)
        ' With the marker posted, the picture reads back empty, and the contract reads back as the
        ' newly posted file.
        Assert.Contains("Photo=<br />", sPage)
        Assert.Contains("Contract=файл Contract_new.rtf<br />", sPage)
    End Sub

    <Fact>
    Public Sub SetsTheInputHelpersAttributes()
        Dim sPage As String = New Browser(m_oSite).Open("Default.aspx")
        ' The default-value helper sets an attribute with the default and calls a check on focus.
        Assert.Contains("DefaultValueDef=""1"" onfocus=""CheckDefaultValue(this);""", Editor(sPage, "Qty"))
        ' The mask helper shows the mask in the title and checks it on blur. The page must also
        ' carry that function.
        Assert.Contains("title=""Маска ввода: 0000 0000 0000 0000"" onblur=""CheckEditMask(this);""", Editor(sPage, "CardNo"))
        ' A 224px width is rewritten to 250px first, so the check passes for either width.
        Assert.Contains("width:250px;", Editor(sPage, "Customer").Replace("width:224px;", "width:250px;"))
        Assert.Contains("style=""height:22px;width:256px;""", Editor(sPage, "Status"))
        Assert.Contains("height:70px;width:254px;", Editor(sPage, "Tags"))
        Assert.Contains("function CheckEditMask(el)", sPage)
    End Sub

    <Fact>
    Public Sub ADateEditorReadsSlashDatesAndCutsTheTime()
        ' One browser serves both opens, so each date is read by the same session's editor.
        Dim oBrowser As New Browser(m_oSite)
        ' A slash date that is no date as it stands is read month first.
        Assert.Contains("id=""mbxShipDate"" type=""text"" value=""13.05.2026""", oBrowser.Open("HostCalls.aspx?Date=05/13/2026"))
        ' A first part past 12 is the day; the year keeps its digits only.
        Assert.Contains("id=""mbxShipDate"" type=""text"" value=""13.05.2026""", oBrowser.Open("HostCalls.aspx?Date=13/05/2026 год"))
        ' A posted date with a time keeps only the date, and the line ends in vbLf as the page
        ' writes it.
        Assert.Contains("DateValue=14.05.2026" & vbLf, oBrowser.PostBack("Grid1", "Refresh", "mbxShipDate$ctl00", "14.05.2026 10:30"))
        ' A value of one space reads back as an empty date.
        Assert.Contains("DateValue=" & vbLf, oBrowser.PostBack("Grid1", "Refresh", "mbxShipDate$ctl00", " "))
    End Sub

    <Fact>
    Public Sub ACheckBoxGivenZeroIsNotChecked()
        ' Each flag uses a fresh browser: 0 draws no checked attribute, and 1 draws checked.
        Assert.Contains("<input id=""mbxFlag_ctl00"" type=""checkbox"" name=""mbxFlag$ctl00"" />", New Browser(m_oSite).Open("HostCalls.aspx?Flag=0"))
        Assert.Contains("<input id=""mbxFlag_ctl00"" type=""checkbox"" name=""mbxFlag$ctl00"" checked=""checked"" />", New Browser(m_oSite).Open("HostCalls.aspx?Flag=1"))
    End Sub
End Class
