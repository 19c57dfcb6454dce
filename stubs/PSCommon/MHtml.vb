' Stand-in for the maker's helper library PSCommon (module MHtml): only the members DalnoTix calls.

Public Module MHtml

    ''' <summary>
    ''' Markup of a select element with id and name sId. sDisabledAttr is extra attribute text put
    ''' into the tag as it is ("" or " style=""color: Gray;"""). Each option is "value|text" or a
    ''' plain value used as both; the option whose value equals sSelectedValue is selected.
    ''' </summary>
    Public Function GetHtmlForSelectElement(ByVal sId As String, ByVal sSelectedValue As String, ByVal sCssClass As String,
                                            ByVal sDisabledAttr As String, ByVal sTitle As String,
                                            ByVal ParamArray asOptions() As String) As String
        Dim sHtml As String
        Dim sOption As String
        Dim sValue As String
        Dim sText As String
        Dim iPos As Integer

        sHtml = "<select id=""" & HttpUtility.HtmlAttributeEncode(sId) & """ name=""" & HttpUtility.HtmlAttributeEncode(sId) & """"
        If sCssClass > "" Then sHtml &= " class=""" & HttpUtility.HtmlAttributeEncode(sCssClass) & """"
        sHtml &= sDisabledAttr
        If sTitle > "" Then sHtml &= " title=""" & HttpUtility.HtmlAttributeEncode(sTitle) & """"
        sHtml &= ">" & vbCr

        If asOptions IsNot Nothing Then
            For Each sOption In asOptions
                If sOption Is Nothing Then Continue For
                iPos = InStr(sOption, "|")
                If iPos > 0 Then
                    sValue = Mid(sOption, 1, iPos - 1)
                    sText = Mid(sOption, iPos + 1)
                Else
                    sValue = sOption
                    sText = sOption
                End If
                sHtml &= "<option value=""" & HttpUtility.HtmlAttributeEncode(sValue) & """"
                If sValue = sSelectedValue Then sHtml &= " selected"
                sHtml &= ">" & HttpUtility.HtmlEncode(sText) & "</option>" & vbCr
            Next
        End If

        sHtml &= "</select>"
        Return sHtml
    End Function

    ''' <summary>
    ''' Pictures of the selected record. sPicFieldsExisting is "field|caption" joined by "~" (Byte[]
    ''' columns). The row is the one whose key ("ID" column, else the first column) equals the key in
    ''' sCurRecordContents ("Field=Value|...", the grid's current record), else dt row iSelectedIndex
    ''' (a position on the grid's page), else the first row. Each picture with bytes is written to
    ''' Session("ImagesFolder") as "temp_&lt;random&gt;.jpg" and shown as &lt;img src="Images/file"&gt;
    ''' under its caption. iImageWidth &gt; 0 sets the width of the images (0: natural size).
    ''' Returns "" when no picture has bytes.
    ''' </summary>
    Public Function GetPicFieldsHtml(ByVal dt As DataTable, ByVal iSelectedIndex As Integer, ByVal sPicFieldsExisting As String,
                                     ByVal sCurRecordContents As String, ByVal sGridID As String,
                                     ByVal iImageWidth As Integer) As String
        Dim row As DataRow = Nothing
        Dim sKeyField As String
        Dim sKeyValue As String
        Dim sFolder As String
        Dim sFile As String
        Dim sField As String
        Dim sCaption As String
        Dim sRows As String = ""
        Dim asParts() As String
        Dim abBytes() As Byte

        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Trim(sPicFieldsExisting) = "" Then Return ""

        sKeyField = IIf(dt.Columns.Contains("ID"), "ID", dt.Columns(0).ColumnName)
        sKeyValue = Trim(ReadTag(sCurRecordContents, sKeyField, "", "=", "|", "", False))
        If sKeyValue > "" Then
            For Each r As DataRow In dt.Rows
                If Trim(Convert.ToString(r(sKeyField))) = sKeyValue Then
                    row = r
                    Exit For
                End If
            Next
        End If
        If row Is Nothing Then row = dt.Rows(IIf(iSelectedIndex >= 0 And iSelectedIndex < dt.Rows.Count, iSelectedIndex, 0))

        sFolder = CStr(HttpContext.Current.Session("ImagesFolder"))

        For Each sEntry As String In Split(sPicFieldsExisting, "~")
            If Trim(sEntry) = "" Then Continue For
            asParts = Split(sEntry, "|")
            sField = asParts(0)
            sCaption = IIf(UBound(asParts) >= 1, asParts(1), sField)
            If sCaption = "" Then sCaption = sField
            If Not dt.Columns.Contains(sField) Then Continue For
            If Not TypeOf row(sField) Is Byte() Then Continue For
            abBytes = CType(row(sField), Byte())
            If abBytes.Length = 0 Then Continue For

            If Not FolderExists(sFolder) Then CreateFolder(sFolder)
            sFile = "temp_" & GetRandomString(3, 4) & ".jpg"
            FromArrayToFile(abBytes, BuildPath(sFolder, sFile))

            sRows &= "<tr><td class=""CPicCaption"">" & HttpUtility.HtmlEncode(sCaption) & "</td></tr>" & vbCr
            sRows &= "<tr><td><img src=""Images/" & sFile & """ alt=""" & HttpUtility.HtmlAttributeEncode(sCaption) & """" &
                     " title=""" & HttpUtility.HtmlAttributeEncode(sCaption) & """" &
                     IIf(iImageWidth > 0, " width=""" & iImageWidth & """", "") & " border=""0"" /></td></tr>" & vbCr
        Next

        If sRows = "" Then Return ""
        Return "<table id=""tbl" & HttpUtility.HtmlAttributeEncode(sGridID) & "Pics"" class=""CPicFields"" border=""0"" cellspacing=""0"" cellpadding=""3"">" & vbCr &
               sRows & "</table>" & vbCr
    End Function

    ''' <summary>
    ''' Tabs with the child rows of the main record for each SubTables entry
    ''' ("SubTable|Caption|KeyField|BoundField|MainField" joined by "~"; tabs numbered from 1 by
    ''' entry position). A child row belongs to the record when its BoundField text equals the
    ''' record's MainField value read from sCurRecordContents ("Field=Value|..."). Rows follow the
    ''' child table's DefaultView.Sort. nCurrentTab 0 or not drawn means the first tab drawn.
    ''' bReadOnly True leaves out the Add, Edit and Delete buttons. The client functions called here
    ''' (SubTableTab, SubTableSelectRow, SubTableEdit, SubTableDelete) come from
    ''' MJavaScript.GetSubTablesFunctions; TrDblClick comes from the grid's own scripts.
    ''' Returns "" when sSubTables is "" or none of its tables is in ds.
    ''' </summary>
    Public Function GetSubTablesHtml(ByVal ds As DataSet, ByVal sSubTables As String, ByVal sCurRecordContents As String,
                                     ByVal sGridID As String, ByVal nCurrentTab As Integer, ByVal bReadOnly As Boolean) As String
        Dim asEntries() As String
        Dim asParts() As String
        Dim lstTabs As New List(Of Integer)
        Dim iTab As Integer
        Dim sTabs As String = ""
        Dim sDivs As String = ""
        Dim sGrid As String = MHtmlJsLiteral(sGridID)

        If ds Is Nothing OrElse Trim(sSubTables) = "" Then Return ""

        asEntries = Split(sSubTables, "~")
        For iTab = 1 To asEntries.Length
            asParts = Split(asEntries(iTab - 1), "|")
            If Trim(asParts(0)) > "" AndAlso ds.Tables.Contains(Trim(asParts(0))) Then lstTabs.Add(iTab)
        Next
        If lstTabs.Count = 0 Then Return ""
        If Not lstTabs.Contains(nCurrentTab) Then nCurrentTab = lstTabs(0)

        For Each iTab In lstTabs
            asParts = Split(asEntries(iTab - 1) & "||||", "|")
            Dim sSubTable As String = Trim(asParts(0))
            Dim sCaption As String = IIf(asParts(1) > "", asParts(1), sSubTable)
            Dim sKeyField As String = asParts(2)
            Dim sBoundField As String = asParts(3)
            Dim sMainValue As String = Trim(ReadTag(sCurRecordContents, asParts(4), "", "=", "|", "", False))
            Dim dt As DataTable = ds.Tables(sSubTable)
            Dim bSelected As Boolean = (iTab = nCurrentTab)
            Dim sRows As String = ""
            Dim sHeader As String = ""
            Dim sKey As String
            Dim iRows As Integer = 0

            If Not dt.Columns.Contains(sKeyField) Then sKeyField = IIf(dt.Columns.Contains("ID"), "ID", dt.Columns(0).ColumnName)

            ' Header: one sort link per shown column.
            For Each col As DataColumn In dt.Columns
                If col.DataType Is GetType(Byte()) OrElse col.ColumnMapping = MappingType.Hidden Then Continue For
                sHeader &= "<td><a href=""#"" onclick=""" &
                           HttpUtility.HtmlAttributeEncode("__doPostBack('" & sGrid & "','" & MHtmlJsLiteral("SubTableSort_" & sSubTable & "|" & col.ColumnName) & "'); return false;") &
                           """>" & HttpUtility.HtmlEncode(IIf(col.Caption > "", col.Caption, col.ColumnName)) & "</a></td>"
            Next

            ' Child rows of the main record.
            If sMainValue > "" AndAlso dt.Columns.Contains(sBoundField) Then
                For Each r As DataRow In dt.Select("", dt.DefaultView.Sort)
                    If Trim(Convert.ToString(r(sBoundField))) <> sMainValue Then Continue For
                    iRows += 1
                    sKey = Convert.ToString(r(sKeyField))
                    sRows &= "<tr data-key=""" & HttpUtility.HtmlAttributeEncode(sKey) & """ onclick=""SubTableSelectRow(this)"" ondblclick=""TrDblClick(this)"">"
                    For Each col As DataColumn In dt.Columns
                        If col.DataType Is GetType(Byte()) OrElse col.ColumnMapping = MappingType.Hidden Then Continue For
                        sRows &= "<td>" & MHtmlCellText(r(col)) & "</td>"
                    Next
                    sRows &= "</tr>" & vbCr
                Next
            End If

            sTabs &= "<td id=""tdSubTableTab" & iTab & """ class=""" & IIf(bSelected, "CSubTableTabSelected", "CSubTableTab") & """" &
                     " onclick=""SubTableTab(" & iTab & ")""" &
                     " style=""cursor:pointer; padding:3px 10px; border:1px solid Silver; white-space:nowrap;" &
                     IIf(bSelected, " font-weight:bold; background-color:White;", " font-weight:normal; background-color:#EEEEEE;") & """>" &
                     HttpUtility.HtmlEncode(sCaption) & "</td>" & vbCr

            sDivs &= "<div id=""divSubTable" & iTab & """" & IIf(bSelected, "", " style=""display:none;""") & ">" & vbCr
            If iRows > 0 Then
                sDivs &= "<table id=""tblSubTable" & iTab & """ class=""CSubGrid"" tabindex=""" & iTab & """" &
                         " border=""1"" cellspacing=""0"" cellpadding=""3"" style=""border-collapse:collapse; border-color:Silver;"" width=""100%"">" & vbCr &
                         "<tr class=""CHeader"">" & sHeader & "</tr>" & vbCr & sRows & "</table>" & vbCr
            Else
                sDivs &= "<div style=""color:Gray; padding:4px;""><b>Нет записей</b></div>" & vbCr
            End If

            If Not bReadOnly Then
                Dim sArg As String = sSubTable & "|" & sCaption & "|" & sKeyField & "|" & sBoundField & "|" & sMainValue
                sDivs &= "<div class=""CSubTableButtons"" style=""padding-top:3px;"">" &
                         "<input type=""button"" id=""btnSubTable" & iTab & "Add"" value=""Добавить"" class=""CSubTableButton"" onclick=""" &
                         HttpUtility.HtmlAttributeEncode("__doPostBack('" & sGrid & "','" & MHtmlJsLiteral("SubTableAdd_" & sArg) & "'); return false;") & """ />"
                If iRows > 0 Then
                    sDivs &= " <input type=""button"" id=""btnSubTable" & iTab & "Edit"" value=""Изменить"" class=""CSubTableButton"" onclick=""" &
                             HttpUtility.HtmlAttributeEncode("return SubTableEdit(" & iTab & ", '" & MHtmlJsLiteral("SubTableEdit_" & sArg) & "');") & """ />" &
                             " <input type=""button"" id=""btnSubTable" & iTab & "Delete"" value=""Удалить"" class=""CSubTableButton"" onclick=""" &
                             HttpUtility.HtmlAttributeEncode("return SubTableDelete(" & iTab & ", '" & MHtmlJsLiteral("SubTableDelete_" & sSubTable) & "');") & """ />"
                End If
                sDivs &= "</div>" & vbCr
            End If
            sDivs &= "</div>" & vbCr
        Next

        Return "<div id=""div" & HttpUtility.HtmlAttributeEncode(sGridID) & "SubTables"" class=""CSubTables"">" & vbCr &
               "<table id=""tblSubTableTabs"" class=""CSubTableTabs"" border=""0"" cellspacing=""0"" cellpadding=""0""><tr>" & vbCr &
               sTabs & "</tr></table>" & vbCr & sDivs & "</div>" & vbCr
    End Function

    ' Text for a JavaScript string literal in single quotes.
    Private Function MHtmlJsLiteral(ByVal s As String) As String
        Return Replace(Replace(Replace(Replace(s & "", "\", "\\"), "'", "\'"), vbCr, "\r"), vbLf, "\n")
    End Function

    ' HTML of a sub-grid cell: Да/Нет for booleans, the date alone for midnight dates.
    Private Function MHtmlCellText(ByVal oValue As Object) As String
        Dim sText As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then
            sText = ""
        ElseIf TypeOf oValue Is Boolean Then
            sText = IIf(CBool(oValue), "Да", "Нет")
        ElseIf TypeOf oValue Is DateTime AndAlso CDate(oValue).TimeOfDay.Ticks = 0 Then
            sText = CDate(oValue).ToShortDateString()
        Else
            sText = Convert.ToString(oValue)
        End If
        If Trim(sText) = "" Then Return "&nbsp;"
        Return HttpUtility.HtmlEncode(sText)
    End Function

End Module
