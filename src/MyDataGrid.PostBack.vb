Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PSCommon.MSql
Imports PSCommon.MStrings
Imports PSCommon.MUI
Imports PSCommon.MControlsAndObjects
Imports PSCommon.MDatasets
Imports PSCommon.MFiles
Imports PSCommon.MExcel
Imports PSCommon.MApp


Partial Public Class MyDataGrid
	Inherits System.Web.UI.WebControls.WebControl
	Implements System.Web.UI.IPostBackEventHandler

#Region "IPostBackEventHandler"

	''' <summary>
	''' Dispatches a postback by matching eventArgument against fixed names and prefixes such as
	''' "Edit_", "SortCommand_" and "UDB_". Before matching, a trailing record number can be
	''' replaced with the ID of the row the user last highlighted. Each branch either updates grid
	''' state and raises ReQuery so the page rebinds, or stores values in session and redirects to
	''' another page.
	''' </summary>
	Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
		Dim iCommaPos As Integer
		Dim asFilters() As String
		Dim asButtonData() As String
		Dim iFilterLen As Integer
		Dim iPageIndex As Integer
		Dim iRowIndex As Integer		'Индекс строки таблицы, в которой найдены значения
		Dim iSubTableTab As Integer
		Dim iCount As Integer
		Dim iIndex As Integer

		Dim sText As String
		Dim sDbTable As String
		Dim sDelim As String
		Dim sTriggerKeyField As String
		Dim sFilter As String
		Dim sSubTableData As String
		Dim sKeyField As String
		Dim sKeyFieldValue As String
		Dim sReport As String

		Dim sResultInfo As String = ""
		Dim sLastID As String = ""
		Dim sSql As String = ""
		Dim sButtonName As String = ""
		Dim sID As String = ""
		Dim sUdbButtonOption As String = ""
		Dim sUdbButtonValue As String = ""
		Dim sOperator As String = ""
		Dim sColumn As String = ""
		Dim sValue As String = ""
		Dim sRowFilter As String = ""
		Dim sWhere As String = ""

		' Stores the argument as received, before any rewriting below. The Procedure property and
		' RequestFiltersFromForm read it, for example to let an empty filter row through while
		' adding a filter and to skip saving filters during "Load".
		m_sProcedure = eventArgument

		Dim sSelectedRecordID As String
		Dim sShowForm As String
		Dim sSortField As String
		Dim sTriggerDbTable As String

		'Перемещаем курсор на строку, которая была выделена при последнем перемещении указателя
		Dim sSelectedRow As String = Page.Request.Form("hidTag")

		' Val reads a missing or non-numeric field as 0, so the first tab is used. The tab is then
		' kept in session per table.
		iSubTableTab = Val(Page.Request("hidSubTableTab"))
		Page.Session(DbTable & "|SubTableTab") = iSubTableTab

		Dim sUrl As String
		Dim sUserID As String

		If sSelectedRow > "" Then
			'Правильный синтаксис для получения ID выделенной строки
			sSelectedRecordID = ReadTag(sSelectedRow, Me.ID & "SelectedRow", "", ":", "~", "", True)
			sSelectedRecordID = AfterSubstr(sSelectedRow, "=")

			If sSelectedRecordID > "" Then
				'Если событие вызвано кликом пользовательской кнопки
				If eventArgument Like "*_#*" And Not eventArgument Like "PageIndexChanged_*" Then	' A pager link's number is a page, not a record
					'Заменяем ID строки в именах кнопок кликнутой строкой
					eventArgument = BeforeSubstrRev(eventArgument, "_") & "_" & sSelectedRecordID
				ElseIf eventArgument Like "UDB_GoToTableAndRecord_*" Then
					' For "UDB_GoToTableAndRecord_[Orders].[ID]", sText is the part after the last
					' "_". It is split at the dot into a table part and a key part, with brackets
					' removed.
					sText = AfterSubstrRev(eventArgument, "_")
					sTriggerDbTable = RemoveBrackets(BeforeDot(sText))
					sTriggerKeyField = RemoveBrackets(AfterDot(sText))
					' The argument is rewritten only when the highlighted-row tag belongs to the
					' target table, so a highlight in another grid does not redirect the jump.
					If sSelectedRow Like sTriggerDbTable & "SelectedRow:ID=" & sSelectedRecordID Then
						eventArgument = Replace(eventArgument, sText, sSelectedRecordID)
					End If
				End If
			End If
		End If

		' An empty argument is treated like "ReQuery" and just rebinds.
		If eventArgument = "ReQuery" Or eventArgument = "" Then
			OnReQuery(New ReQueryEventArgs("")) 'Обновляет таблицу
		ElseIf eventArgument = "ApplyFiltersClick" Then 'Фильтры применяются при выходе курсора из текстбокса, и ENTER
			sDbTable = DbTable
			' Applying filters changes the row set, so the grid returns to the first page and row.
			' Clearing the remembered key stops the old selection from being restored.
			grdMain.CurrentPageIndex = 0
			grdMain.SelectedIndex = 0
			Page.Session(sDbTable & "|KeyFieldValue") = ""
			OnReQuery(New ReQueryEventArgs(""))
		ElseIf eventArgument Like "SortCommand_*" Then
			If grdMain.AllowSorting Then
				sSortField = AfterSubstr(eventArgument, "_")
				' Clicking the same column twice switches to descending order. Clicking "Name"
				' with SortedField "Name" gives "Name DESC". Clicking again compares "Name DESC"
				' with "Name", finds no match and sets plain "Name".
				If SortedField = sSortField Then
					SortedField = sSortField & " DESC"
				Else
					SortedField = sSortField
				End If
				grdMain.SelectedIndex = 0
				Page.Session(DbTable & "|KeyFieldValue") = ""
			End If

			OnReQuery(New ReQueryEventArgs("SortCommand"))
		ElseIf eventArgument = "SelectedIndexChanged" Then
			grdMain_SelectedIndexChanged(Nothing, EventArgs.Empty)
		ElseIf eventArgument Like "SelectCommand_*" Then	'Выделяем строку в грид по ключу строки, на которой кликнули
			' "SelectCommand_ID=42" gives key field "ID" and value "42".
			sKeyField = AfterAndBeforeSubstr(eventArgument, "_", "=")
			sKeyFieldValue = AfterSubstr(eventArgument, "=")

			Page.Session("KeyField") = sKeyField
			Page.Session(DbTable & "|KeyFieldValue") = sKeyFieldValue
			Page.Session("LastID") = sKeyFieldValue
			OnReQuery(New ReQueryEventArgs("SelectCommand"))
			' The requery must come first, so that the row index is looked up among the rows just
			' bound. The grid pages its data, so the index is relative to the current page.
			iRowIndex = GetRowIndexByText(CStr(Page.Session(DbTable & "|KeyFieldValue")), True)
			'Сейчас постранично обновляет, поэтому задаем индекс строки на странице
			grdMain.SelectedIndex = iRowIndex
			Page.Session("MainTableRow") = DataSourceTable.Rows(fNoLess(iRowIndex, 0))

		ElseIf eventArgument Like "PageIndexChanged_*" Then
			' "PageIndexChanged_3" gives 3. CInt throws if the text after the last "_" is not a
			' number.
			iPageIndex = CInt(AfterSubstrRev(eventArgument, "_"))

			Page.Session(DbTable & "|KeyFieldValue") = ""
			grdMain.SelectedIndex = 0

			' A negative index leaves the current page unchanged but still rebinds.
			If iPageIndex > -1 Then
				grdMain.CurrentPageIndex = iPageIndex
			End If
			' In choose mode the page index is not saved, so the dialog does not move the main
			' grid's saved page.
			If Not ChooseMode Then
				Page.Session(DbTable & "|PageIndex") = iPageIndex
			End If

			OnReQuery(New ReQueryEventArgs("PageIndexChanged"))
		ElseIf eventArgument Like "SubTableAdd_*" Then
			sSubTableData = AfterSubstr(eventArgument, "_")
			' The part after the first "_" is split on "|". Indexes 0, 2, 3 and 4 fill the
			' sub-table session keys.
			asButtonData = Split(sSubTableData, "|")				'SubTable|ShowAll|Table|KeyField|ReturnTable

			Page.Session("DbTable") = DbTable
			Page.Session("SubTable") = asButtonData(0)
			Page.Session("SubTableKeyField") = asButtonData(2)
			Page.Session("BoundField") = asButtonData(3)
			Page.Session("MainTableKeyField") = KeyField
			Page.Session("MainTableFieldText") = asButtonData(4)
			Page.Session("ReturnTable") = DbTable

			' Key value 0 opens Details.aspx on a new record of the sub-table.
			Page.Response.Redirect("Details.aspx?DbTable=" & Page.Session("SubTable") & "&" & Page.Session("SubTableKeyField") & "=0")
		ElseIf eventArgument Like "SubTableEdit_*" Then
			sSubTableData = AfterSubstr(eventArgument, "_")
			asButtonData = Split(sSubTableData, "|")				'SubTable|ShowAll|Table|KeyField|ReturnTable

			Page.Session("DbTable") = DbTable
			Page.Session("SubTable") = asButtonData(0)
			Page.Session("SubTableKeyField") = asButtonData(2)
			Page.Session("BoundField") = asButtonData(3)
			Page.Session("MainTableKeyField") = KeyField
			Page.Session("MainTableFieldText") = asButtonData(4)
			Page.Session("ReturnTable") = DbTable

			' Edit reads a sixth part, index 5, as the key of the sub-table record to open.
			Page.Response.Redirect("Details.aspx?DbTable=" & Page.Session("SubTable") & "&" & Page.Session("SubTableKeyField") & "=" & asButtonData(5))
		ElseIf eventArgument Like "SubTableDelete_*" Then
			'SubTableDelete_Table|ID
			sSubTableData = AfterSubstr(eventArgument, "_")
			asButtonData = Split(sSubTableData, "|")				'asButtonData(0) = sSubTable
			' The application-level "WS" object is called late-bound. It deletes by the "ID"
			' column of the sub-table named in the first part.
			Page.Application("WS").DeleteRecord(asButtonData(0), "ID", asButtonData(1))

			OnReQuery(New ReQueryEventArgs("SubTableDelete"))
		ElseIf eventArgument Like "SubTableSort_*" Then
			' "SubTableSort_" is 13 characters long, so Mid from 14 keeps only the sort text.
			' "SubTableSort_Name" gives "Name".
			m_sSubTableSort = Mid$(eventArgument, 14)
			OnReQuery(New ReQueryEventArgs(eventArgument))
		ElseIf eventArgument = "Add" Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session("ReturnUrl") = Page.Request.Url.ToString
			' As with sub-tables, key 0 asks Details.aspx for a new record. ReturnUrl lets that
			' page come back here.
			Page.Response.Redirect("Details.aspx?DbTable=" & DbTable & "&" & grdMain.DataKeyField & "=0")
		ElseIf eventArgument Like "Edit_*" Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session(DbTable & "|KeyFieldValue") = AfterSubstr(eventArgument, "_")
			Page.Response.Redirect("Details.aspx?DbTable=" & DbTable & "&" & grdMain.DataKeyField & "=" & Page.Session(DbTable & "|KeyFieldValue"))
		ElseIf eventArgument Like "Duplicate_*" Then
			sKeyFieldValue = AfterSubstr(eventArgument, "_")
			' The user or role is passed so the copy is made on behalf of the current user.
			Page.Application("WS").Duplicate(DbTable, KeyField, sKeyFieldValue, UserIdOrRole)
			OnReQuery(New ReQueryEventArgs("Refresh"))
		ElseIf eventArgument Like "Delete_*" Then
			sKeyFieldValue = AfterSubstr(eventArgument, "_")
			Page.Application("WS").DeleteRecord(DbTable, KeyField, sKeyFieldValue)
			grdMain.SelectedIndex = 0
			OnReQuery(New ReQueryEventArgs("Refresh"))
		ElseIf eventArgument = "DeleteAll" Then
			' Deletes every record matching the WHERE kept in view state, which is the grid's
			' current condition, not only the visible page.
			Page.Application("WS").DeleteRecords(DbTable, WHERE)
			OnReQuery(New ReQueryEventArgs("Refresh"))
		ElseIf eventArgument = "AddFilter" Then
			m_sFilters = CStr(Page.Session(FiltersSessionKey))
			' Trailing "~" delimiters are removed first, so the count below and the join do not
			' produce an empty filter.
			m_sFilters = RemoveAllEndSubstr(m_sFilters, "~")
			' Existing filters number one more than their delimiters, and the next line counts the
			' filter being added. "a~b" gives 2 and then 3.
			m_iFiltersCount = SubstringCount(m_sFilters, "~") + 1
			m_iFiltersCount = m_iFiltersCount + 1
			' The new filter is inactive ("0") on ID with "Contains" and no value, in the
			' seven-part active|conj|comment|field|op|find|attr layout.
			m_sFilters = m_sFilters & IIf(m_sFilters > "", "~", "") & "0|AND||ID|Contains||"
			Page.Session(FiltersSessionKey) = m_sFilters
			OnReQuery(New ReQueryEventArgs("Refresh"))
		ElseIf m_sProcedure = "DeleteFilter" Then
		ElseIf eventArgument = "DeleteFilters" Then
			' The Filters setter also writes the empty string to session, so the cleared filters
			' persist.
			m_iFiltersCount = 1
			Filters = ""
			OnReQuery(New ReQueryEventArgs("Refresh"))
		ElseIf eventArgument Like "DeleteFilter#*" Then
			' The number in the argument is the 1-based position of the filter, so "DeleteFilter3"
			' gives 3.
			iFilterLen = CInt(GetFirstNumber(eventArgument))

			If iFilterLen = 1 Then		'Удаляем крайний левый фильтр
				m_sFilters = CStr(Page.Session(FiltersSessionKey))
				m_sFilters = RemoveAllEndSubstr(m_sFilters, "~")

				' With several filters, everything up to the first "~" is dropped. A lone active
				' filter is not removed; it is switched off by changing its leading "1|" to "0|".
				If Contains(m_sFilters, "~") Then
					m_sFilters = Trim(AfterSubstr(m_sFilters, "~"))
				ElseIf StartsWith(m_sFilters, "1|") Then
					m_sFilters = ReplaceStartSubstr(m_sFilters, "1|", "0|", True)
				End If

				Page.Session(FiltersSessionKey) = m_sFilters
				m_iFiltersCount = 1		'Иначе Ent. Управл. не обновляется
			ElseIf iFilterLen > 1 Then	'Удаляем фильтр посередине
				m_sFilters = CStr(Page.Session(FiltersSessionKey))

				sDelim = GetDelim(m_sFilters, "~")

				m_sFilters = RemoveAllEndSubstr(m_sFilters, sDelim)
				asFilters = Split(m_sFilters, sDelim)

				' Only the entry at position iFilterLen - 1 is blanked. The array is not
				' shortened, so deleting the second of "a~b~c" joins to "a~~c".
				For iIndex = 0 To UBound(asFilters)
					If iIndex = iFilterLen - 1 Then asFilters(iIndex) = ""
				Next
				m_sFilters = Join(asFilters, sDelim)
				Page.Session(FiltersSessionKey) = m_sFilters

				m_iFiltersCount = m_iFiltersCount - 1
			End If

			OnReQuery(New ReQueryEventArgs("Refresh"))
		ElseIf eventArgument = "Refresh" Then
			OnReQuery(New ReQueryEventArgs("Refresh"))
		ElseIf LikesAny(eventArgument, True, New String() {"NewWordDoc_*", "NewExcelDoc_*"}) Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session(DbTable & "|KeyFieldValue") = AfterSubstr(eventArgument, "_")
			' "NewWordDoc_5" gives DocTypeKey "Word" and record key "5".
			Page.Session("DocTypeKey") = AfterAndBeforeSubstr(eventArgument, "New", "Doc")  'Значение после New
			Page.Response.Redirect("ExportByTemplate.aspx")
		ElseIf LikesAny(eventArgument, True, New String() {"ExportToWord_*", "ExportToExcel_*"}) Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session(DbTable & "|KeyFieldValue") = AfterSubstr(eventArgument, "_")
			' The grid's SQL is passed on so the export page can run the same query.
			Page.Session(DbTable & "|SQL") = SQL
			' "ExportToExcel_5" gives DocTypeKey "Excel".
			Page.Session("DocTypeKey") = AfterAndBeforeSubstr(eventArgument, "To", "_")  'Значение после To
			Page.Response.Redirect("ExportTable.aspx")
		ElseIf eventArgument Like "ExportToCsv_*" Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session(DbTable & "|KeyFieldValue") = AfterSubstr(eventArgument, "_")
			Page.Session(DbTable & "|SQL") = SQL
			Page.Response.Redirect("ExportToCsv.aspx")
		ElseIf eventArgument Like "ExportToRtf_*" Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session(DbTable & "|KeyFieldValue") = AfterSubstr(eventArgument, "_")

			Page.Response.Redirect("ExportToRtf.aspx")
		ElseIf eventArgument Like "ExportToHtml_*" Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session(DbTable & "|KeyFieldValue") = AfterSubstr(eventArgument, "_")

			Page.Response.Redirect("ExportToHtml.aspx")
		ElseIf eventArgument Like "DocumentsPacket_*" Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Session(DbTable & "|KeyFieldValue") = AfterSubstr(eventArgument, "_")

			Page.Response.Redirect("DocumentsPacket.aspx")
		ElseIf eventArgument = "AddField" Then
			Page.Session("Operation") = "AddField"
			Page.Response.Redirect("FieldProp.aspx")
		ElseIf eventArgument = "DeleteField" Then
			Page.Session("Operation") = "DeleteField"
			' Passing True ends the current response after the redirect.
			Page.Response.Redirect("List.aspx", True)
		ElseIf eventArgument = "FieldProp" Then
			Page.Session("Operation") = "FieldProp"
			Page.Response.Redirect("FieldProp.aspx")
		ElseIf eventArgument = "TableProp" Then
			Page.Response.Redirect("TableProp.aspx")
		ElseIf eventArgument = "SetFields" Then
			Page.Response.Redirect("SetFields.aspx")
		ElseIf eventArgument Like "Triggers" Then
			Page.Session("KeyField") = grdMain.DataKeyField
			Page.Response.Redirect("Triggers.aspx")
		ElseIf eventArgument = "MoveFirst" Then
			' The saved page index is written only when the page actually changes. The remembered
			' key is always cleared so the first row is selected.
			If grdMain.CurrentPageIndex <> 0 Then
				grdMain.CurrentPageIndex = 0

				Page.Session(DbTable & "|PageIndex") = 0
			End If
			Page.Session(DbTable & "|KeyFieldValue") = ""
			OnReQuery(New ReQueryEventArgs("MoveFirst"))
		ElseIf eventArgument = "PreviousPage" Then
			If grdMain.CurrentPageIndex > 0 Then
				grdMain.CurrentPageIndex = grdMain.CurrentPageIndex - 1

				Page.Session(DbTable & "|PageIndex") = grdMain.CurrentPageIndex
				' Going back a page selects its last row, so moving up from the top of a page
				' continues from the bottom of the previous one.
				grdMain.SelectedIndex = grdMain.PageSize - 1
				OnReQuery(New ReQueryEventArgs("PreviousPage"))
			Else
				' On the first page the request becomes MoveFirst. m_sProcedure is updated too, so
				' Procedure reports what was actually done.
				m_sProcedure = "MoveFirst"
				OnReQuery(New ReQueryEventArgs("MoveFirst"))
			End If
		ElseIf eventArgument = "NextPage" Then
			' On the last page NextPage becomes MoveLast in the same way.
			If grdMain.CurrentPageIndex < grdMain.PageCount - 1 Then
				grdMain.CurrentPageIndex = grdMain.CurrentPageIndex + 1

				Page.Session(DbTable & "|PageIndex") = grdMain.CurrentPageIndex
				OnReQuery(New ReQueryEventArgs("NextPage"))
			Else
				m_sProcedure = "MoveLast"
				OnReQuery(New ReQueryEventArgs("MoveLast"))
			End If
		ElseIf eventArgument = "MoveLast" Then
			If grdMain.CurrentPageIndex <> grdMain.PageCount - 1 Then
				grdMain.CurrentPageIndex = grdMain.PageCount - 1

				Page.Session(DbTable & "|PageIndex") = grdMain.CurrentPageIndex
			End If
			' The first requery binds the last page. Only then can KeyFieldValue read the selected
			' row, and the second requery selects it as SelectCommand does.
			OnReQuery(New ReQueryEventArgs("MoveLast"))
			Page.Session(DbTable & "|KeyFieldValue") = KeyFieldValue

			OnReQuery(New ReQueryEventArgs("SelectCommand"))
		ElseIf eventArgument Like "UDB_*" Then
			' ParseUdbButtonLine fills the button name, option, value and last ID through its
			' ByRef arguments.
			ParseUdbButtonLine(eventArgument, sButtonName, sUdbButtonOption, sUdbButtonValue, sLastID)

			' A value naming a session command is replaced by the session entry stored under that
			' name.
			If sUdbButtonValue Like "UDB*SessionCommand" Then sUdbButtonValue = Page.Session(sUdbButtonValue)

			'Тип кликнутой кнопки - показать форму, создать документ по шаблону, отправить Email и т.д.
			If sUdbButtonOption = "ShowForm" Then
				Page.Session("CustomForm") = sUdbButtonValue
				Page.Session("LastID") = sLastID
				Page.Response.Redirect("Details.aspx", True)
			ElseIf sUdbButtonOption = "ExecuteSQL" Then
				'Перед вызовом  RequeryTable проверяем и изменяем eventArgument
				If BookmarksInAnglesExist(eventArgument) Then
					' Bookmarks in angle brackets are filled from the current data table before
					' the SQL is handed to the ReQuery handler.
					eventArgument = ReplaceSomethingInAngles(eventArgument, DataSourceTable)
				End If

				OnReQuery(New ReQueryEventArgs(eventArgument))
			ElseIf StartsWith(sUdbButtonOption, "GoToTableAndRecord") Or StartsWith(sUdbButtonValue, "GoToTableAndRecord") Then
				sText = AfterSubstr(sUdbButtonOption, "GoToTableAndRecord")
				If sText = "" Then
					sText = AfterSubstr(sUdbButtonValue, "GoToTableAndRecord")
				End If
				If Contains(sText, "].[") Then
					sText = ReplaceBracketsForAngles(sText)
				End If
				If BookmarksInAnglesExist(sText) Then
					sText = ReplaceSomethingInAngles(sText, DataSourceTable)
				End If

				'sText  = (SomeDbTable,ID)
				sText = RemoveOuterParentheses(sText)
				' After the outer parentheses are removed, "(Orders,15)" gives table "Orders" and
				' ID "15".
				sDbTable = BeforeComma(sText, 0)
				sLastID = Trim(AfterComma(sText))

				Page.Session("LastID") = sLastID
				Page.Session("ID") = sLastID
				Page.Session("DbTable") = sDbTable
				Page.Session(sDbTable & "|KeyFieldValue") = sLastID

				' Builds an active equality filter on ID, for example "1|AND||ID|=|15|". It is
				' saved under the target table's Filters key, so that table opens on that record.
				sFilter = "1|AND||ID|=|" & sLastID & "|"

				Page.Session(sDbTable & ".Filters") = sFilter

				' A different table is opened through Table.aspx. The same table applies the
				' filter in place and rebinds.
				If sDbTable <> DbTable Then
					Page.Response.Redirect("Table.aspx", True)
				Else
					Filters = sFilter
					OnReQuery(New ReQueryEventArgs("Refresh"))
				End If
			ElseIf sUdbButtonOption = "DocumentByTemplate" Then
				sResultInfo = DoDocumentByTemplate(eventArgument)
			ElseIf sUdbButtonOption = "SendEmail" Then
				sResultInfo = Page.Application("WS").ParseEmailInfoAndSend(sUdbButtonValue, Page.Session("UserID"))	'Письмо без документа, с Body

				' A result that starts with a digit is read as "count|text". "3|rest" shows 3 and
				' the text after the first "|".
				If sResultInfo Like "#*" Then
					iCount = CInt(BeforeSubstr(sResultInfo, "|", False, 1, True, True, False))
					Page.Session("Message") = "Отправлено мейлов: " & CStr(iCount) & " на " & AfterSubstr(sResultInfo, "|")
				End If
				OnReQuery(New ReQueryEventArgs("Refresh"))
			ElseIf sUdbButtonOption Like "OpenReport*" Then
				Page.Session("LastID") = sLastID
				'На кнопке может быть указан только id а не отчет, и открываться он будет по id

				If Contains(sUdbButtonValue, "Report:=") Then
					' The report name is the text after "Report:=" up to the first comma, with
					' quotes removed. Without that marker the whole value is taken as the report.
					sReport = RemoveQuotes(BeforeComma(AfterSubstr(sUdbButtonValue, "Report:="), 0))
				Else
					sReport = sUdbButtonValue
				End If
				Page.Session("Report") = sReport

				If Contains(sUdbButtonValue, "ShowForm:=") Then
					' Only the first character after "ShowForm:=" is kept as the flag.
					sShowForm = Left$(AfterSubstr(sUdbButtonValue, "ShowForm:="), 1)
					Page.Session("ShowForm") = sShowForm
				End If
				Page.Response.Redirect("Report.aspx", True)
			ElseIf sUdbButtonOption = "OpenDetailsForm" Then
				DoOpenDetailsForm(eventArgument)
			ElseIf sUdbButtonOption = "OpenTable" Then
				If Contains(sUdbButtonValue, "Filter:=") Then sFilter = AfterSubstr(sUdbButtonValue, "Filter:=")
				' "Table:=" names the table directly. Otherwise "Orders,15" opens a record by
				' numeric ID, and "Orders,Status=Open" becomes the row filter
				' "1|AND||Status|=|Open|". A value without a comma is the table name.
				If Contains(sUdbButtonValue, "Table:=") Then
					sDbTable = RemoveQuotes(BeforeComma(AfterSubstr(sUdbButtonValue, "Table:="), 0))
				ElseIf ContainsComma(sUdbButtonValue, iCommaPos) Then
					sDbTable = BeforeComma(sUdbButtonValue, iCommaPos, sID)
					If IsNumeric(sID) Then
						sLastID = sID
						Page.Session("ID") = sLastID
						Page.Session(sDbTable & "|KeyFieldValue") = sLastID
					Else
						sFilter = Trim(sID)
						If ContainsOperator(sFilter, False, False, False, sOperator, 0, sColumn, sValue) Then
							sRowFilter = "1|AND||" & Trim(sColumn) & "|" & sOperator & "|" & Trim(sValue) & "|"
						End If
						Page.Session(sDbTable & ".RowFilter") = sRowFilter
					End If
				Else
					sDbTable = sUdbButtonValue 'UserTable или SomeTable
				End If
				Page.Session("DbTable") = sDbTable
				' The custom form is cleared so Table.aspx shows the plain table.
				Page.Session("CustomForm") = ""
				Page.Response.Redirect("Table.aspx", True)
			ElseIf sUdbButtonOption = "OpenSite" Then
				sUrl = eventArgument
				sUrl = RemoveAllQuotes(sUrl, True, True)
				' The record ID is the text after the last "_" of the unquoted argument. The URL
				' itself comes from the part of the button value after "Url:=".
				sLastID = AfterSubstrRev(sUrl, "_")
				sUrl = sUdbButtonValue
				sUrl = AfterSubstr(sUrl, "Url:=", False, 1, True)

				' A URL that is wholly one "<Field>" is replaced by that field's value from the
				' data table, if the field exists. Bookmarks embedded in a longer URL are filled
				' in one by one.
				If IsInAngles(sUrl) Then
					sUrl = RemoveAngles(sUrl)
					If FieldExistsInDataTable(DataSourceTable, sUrl, "", "") Then
						sUrl = GetFieldValue(DataSourceTable, sUrl)
					End If
				ElseIf ContainsBookmarksInAngles(sUrl, "<", ">", False, True) Then
					sUrl = ReplaceBookmarksInUrl(sUrl, DataSourceTable, True)
				End If
				HttpContext.Current.Response.Redirect(sUrl, True)
			ElseIf eventArgument Like "UDB_ExecuteProcedure*" Then
				sUserID = Page.Session("UserID")
				sDbTable = Page.Session("DbTable")

			ElseIf eventArgument Like "UDB_VBScript_UDB*" Then
			End If
		Else
			' Any argument not matched above just rebinds the grid.
			OnReQuery(New ReQueryEventArgs("Refresh"))
		End If	'eventArgument = "ReQuery" Or eventArgument = ""

	End Sub

#End Region

End Class
