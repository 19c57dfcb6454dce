' Decorates a DataGrid's bound items and wraps the rendered grid in an HTML layout with caption,
' toolbar, filters, side panel and related-record content. CreateChildControls builds the grid, a
' calendar and three auto-postback filter lists. The ItemDataBound handler then adjusts each item
' as the grid binds: sort links and totals in the header, masking, Boolean translation and click
' scripts in data rows, and tooltips in the footer. The header pass writes totals into each
' column's FooterText, which the footer, bound after the data rows, then shows. Render writes the
' surrounding table around grdMain.RenderControl, or falls back to plain base rendering when there
' is no HTTP context or nothing to frame.
#Region " IMPORTS "

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PSCommon.MDatasets
Imports PSCommon.MStrings
Imports PSCommon.MArraysAndCollections
Imports PSCommon.MSql
Imports PSCommon.MNumbers
Imports PSCommon.MColorize
Imports PSCommon.MHtml

#End Region

Partial Public Class MyDataGrid
    Inherits WebControls.WebControl
	Implements System.Web.UI.IPostBackEventHandler

#Region " PRIVATE VARIABLES "

#End Region

#Region " PRIVATE EVENT HANDLING PROCEDURES "

	''' <summary>
	''' Runs once per grid item. Header items get one sort LinkButton per visible data column and
	''' compute column totals. Data rows get value masking, colorizing and client handlers, the
	''' selected row is stored in session, and footer cells get a tooltip naming their group
	''' operation. Without an HTTP context, as in a designer, it does nothing.
	''' </summary>
	Private Sub grdMain_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles grdMain.ItemDataBound

		If Me.Context Is Nothing Then Exit Sub

		Dim bWrap As Boolean
		Dim i, iCol, iRow As Integer

		Dim dt As DataTable = Nothing
		Dim lnkSort As LinkButton
		Dim sSort, sPair As String
		Dim objTotal As Object
		Dim sValue, sDescription As String
		Dim sKeyField As String
		Dim sSubTables As String
		Dim sFormat, sFormatPre, sHeader As String
		Dim sConfidential As String
		Dim sConfidentialText As String
		Dim sTypeName As String
		Dim sId As String
		Dim sKeyValue As String
		Dim sFieldType As String
		Dim sTotalType As String
		Dim sLine As String = ""
		Dim sColorize As String

		' Сначала получим DataTable с данными.

		dt = GetSourceDataTable()

		sSubTables = SubTables
		sKeyField = KeyField
		sKeyValue = e.Item.Cells(1).Text

		' -------------------- ЗАГОЛОВОК СЕТКИ -------------------- 

		If e.Item.ItemType = ListItemType.Header Then
			' Header cell i belongs to grdMain.Columns(i), and each column's SortExpression also
			' serves as its data field name throughout this handler.
			For i = 0 To grdMain.Columns.Count - 1

				' Только для видимых столбцов
				If Not grdMain.Columns(i).Visible Then Continue For

				' Для колонок EditCommandColumn не добавляем
				sTypeName = grdMain.Columns(i).GetType.Name
				If sTypeName = "EditCommandColumn" _
					Or sTypeName = "ButtonColumn" Then
					Continue For
				End If

				sSort = grdMain.Columns(i).SortExpression
				sHeader = grdMain.Columns(i).HeaderText
				sDescription = ReadExtendedProperty(dt.Columns(sSort), "Description", False)
				' The field type is found by prefixing m_sFieldsLine with "~" and reading between
				' "~field|" and the next "|". For example, if the line holds "Amount|Decimal|..."
				' the result for Amount is "Decimal".
				sFieldType = AfterAndBeforeSubstr(
					"~" & m_sFieldsLine, "~" & sSort & "|", "|", True, False, False, False, 1, "")

				' The header wraps only when the text before any "<" markup has an inner space.
				' "Total sum<br>" wraps, while "Amount" stays on one line.
				bWrap = Trim(BeforeSubstr(sHeader, "<", False, 1, True, True, False)) Like "* *"

				grdMain.Columns(i).HeaderStyle.Wrap = bWrap

				' A cell that already holds a single control has that LinkButton reused; otherwise
				' a new one is made. Either way its ID, text and onclick are overwritten, so
				' sorting posts back through MyPostBack with "SortCommand_" plus the field name.
				If e.Item.Cells(i).Controls.Count = 1 Then
					lnkSort = CType(e.Item.Cells(i).Controls(0), LinkButton)
				Else
					lnkSort = New LinkButton
				End If
				lnkSort.ID = Me.ID & "_" & sSort
				lnkSort.Text = sHeader
				lnkSort.Attributes.Add("onclick", "return MyPostBack('" & Me.ID & "','SortCommand_" & sSort & "')")
				If sDescription > "" Then lnkSort.Attributes.Add("title", sDescription)

				lnkSort.Visible = True

				e.Item.Cells(i).Controls.Add(lnkSort)

				' Если по полю есть в наличии данные по итогу
				If ("~" & m_sTotalsFields & "~") Like ("*~" & sSort & "~*") Then
					' The total is read from m_sTotalsLine between "~field=" and the next "~". For
					' example, "~Qty=12~Amount=340.5" yields "340.5" for Amount.
					objTotal = AfterAndBeforeSubstr(
						"~" & m_sTotalsLine, "~" & sSort & "=", "~", True, False, False, True, 1, "")

					If sTypeName = "BoundColumn" Then
						' Форматируем итог
						sFormatPre = CType(grdMain.Columns(i), BoundColumn).DataFormatString
						If sFormatPre > "" Then
							' Приводим к 3-хсимвольному виду,
							' снимая фигурные скобки и двоеточие
							sFormat = Mid(RemoveBrackets(sFormatPre, "{", "}"), 3)

							' "{0:N}" maps to the VB "Standard" named format. Other format strings
							' are stripped of braces and the "0:" prefix, so "{0:#,##0.00}"
							' becomes "#,##0.00". That pattern is applied as Double for fractional
							' numeric types or as Date for date types; other types keep the raw
							' text.
							If sFormatPre = "{0:N}" Then
								sFormatPre = "Standard"

								objTotal = Format(objTotal, sFormatPre)
							Else
								sFormatPre = RemoveParentheses(sFormatPre, "{", "}")
								sFormatPre = RemoveStartSubstr(sFormatPre, "0:", False)

								If NumericFieldType(sFieldType, False, False) Then
									If IsFractionalTypeName(sFieldType) Then
										objTotal = Format(CDbl(objTotal), sFormatPre)
									End If
								ElseIf DateTimeFieldType(sFieldType) Then
									objTotal = Format(CDate(objTotal), sFormatPre)
								End If
							End If
						End If
					End If

					' This is set while binding the header, and the footer item is bound after the
					' data rows, so the footer shows this text. Footer wrap copies the item wrap
					' so totals line up with their column.
					grdMain.Columns(i).FooterText = objTotal
					grdMain.Columns(i).FooterStyle.Wrap = _
						grdMain.Columns(i).ItemStyle.Wrap
				End If

			Next
		End If

		' -------------------- СТРОКА ДАННЫХ -------------------- 

		Select Case e.Item.ItemType
			' Data rows, including the selected one, are post-processed from the cell texts that
			' their columns already filled in.
			Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem

				If dt Is Nothing Then dt = GetSourceDataTable()

				iRow = e.Item.ItemIndex

				If RecordSelectors Then
					' Add an OnClick event
					With e.Item.Cells(0)

						.Attributes.Add("onmouseover", "this.style.border='2px solid DarkOrchid'")
						.Attributes.Add("onmouseout", "this.style.border=''")

					End With
					' Cell 0 is the record selector column. Its link's ID becomes
					' "keyField=keyValue", taking the value from cell 1, for example "ID=42".
					lnkSort = CType(e.Item.Cells(0).Controls(0), LinkButton)
					If Not lnkSort Is Nothing Then

						sId = sKeyField & "=" & e.Item.Cells(1).Text
						lnkSort.ID = sId

						lnkSort.CssClass = "CRowSelector"

						' When sub-tables or picture fields exist, selection posts back so the
						' server can render the related content. Otherwise it stays client-side,
						' and SelectTr gets the 1-based row number on the page (ItemIndex 0 gives
						' 1).
						If Trim(sSubTables) > "" _
								Or m_sPicFieldsExisting > "" Then
							lnkSort.Attributes.Add("onclick", "return MyPostBack('" & Me.ID & "','SelectCommand_" & sId & "')")
						Else
							lnkSort.Attributes.Add("onclick", "return SelectTr('" & sId & "', " & (iRow + 1) & ")")
						End If
					End If
				End If

				' Вытягиваем значения из строки DataTable в ячейки секции
				' - 2010.02.19

				For iCol = 0 To grdMain.Columns.Count - 1

					' Only columns with a SortExpression are processed here, and their type is
					' taken from the DataTable column of that name.
					sSort = grdMain.Columns(iCol).SortExpression

					If sSort > "" Then

						' Here the type is the column's .NET type name.
						sFieldType = dt.Columns(sSort).DataType.Name
						If sFieldType = "Boolean" Then
							' An empty cell stays empty. "True" shows as "Да"; "False", the
							' "&nbsp;" shown for null, and any other text show as "Нет".
							If e.Item.Cells(iCol).Text = "" Then
								Continue For
							End If

							If e.Item.Cells(iCol).Text = "True" Then
								e.Item.Cells(iCol).Text = "Да"
							ElseIf e.Item.Cells(iCol).Text = "False" Then
								e.Item.Cells(iCol).Text = "Нет"
							ElseIf e.Item.Cells(iCol).Text = "&nbsp;" Then
								e.Item.Cells(iCol).Text = "Нет"
							Else
								e.Item.Cells(iCol).Text = "Нет"
							End If

						ElseIf sSort = "RegCode" Then
							e.Item.Cells(iCol).Text = "***"
						Else
							sConfidential = ReadExtendedProperty(dt.Columns(sSort), "Confidential", False) ' намеренно без BeforeSubstr(, "|")
							' Columns flagged Confidential="1" have non-empty values replaced by
							' ConfidentialText, or by "***" when that is empty. Cells that are
							' empty or hold only "&nbsp;" (null) are left alone, so a blank stays
							' distinguishable from a hidden value.
							If sConfidential = "1" Then
								sConfidentialText = ReadExtendedProperty(dt.Columns(sSort), "ConfidentialText", False) ' намеренно без BeforeSubstr(, "|")
								If sConfidentialText = "" Then
									sConfidentialText = "***"
								End If

								If Replace(e.Item.Cells(iCol).Text, "&nbsp;", "") > "" Then
									e.Item.Cells(iCol).Text = sConfidentialText
								End If
							End If
						End If
					End If
				Next
				' Colorizing runs after the cell texts have been rewritten above.
				sColorize = Colorize
				Call DoColorize(sColorize, m_sFieldsLine, e)

				' In choose mode, rows also highlight with CSelectedRow on hover. Double-click
				' calls TrDblClick in both modes.
				If ChooseMode Then
					e.Item.Attributes.Add("onmouseover", "this.className='CSelectedRow'")
					e.Item.Attributes.Add("onmouseout", "this.className=''")
					e.Item.Attributes.Add("ondblclick", "TrDblClick(this)")
				Else
					e.Item.Attributes.Add("ondblclick", "TrDblClick(this)")
				End If

				' -------------------- Only for the selected row in the main table --------------------
		End Select

		' Joins "field=value" pairs with "|" from the selected row's displayed cell texts, for
		' example "ID=42|Name=Foo|Active=Да". Because this runs after the masking above, masked
		' columns are stored as their mask text.
		If e.Item.ItemType = ListItemType.SelectedItem Then
			sLine = ""
			For iCol = 0 To grdMain.Columns.Count - 1
				sSort = grdMain.Columns(iCol).SortExpression
				If sSort > "" Then

					sValue = e.Item.Cells(iCol).Text

					sPair = sSort & "=" & sValue
					sLine = sLine _
						& IIf(sLine > "", "|", "") _
						& sPair

				End If
			Next

			Page.Session("MainTableLine") = sLine
		End If

		' Footer cells that show a total get a Title tooltip with the translated group operation.
		' It is read from Totals between "~field|" and the next "~", so "Amount|SUM" gives "SUM"
		' before translation.
		If e.Item.ItemType = ListItemType.Footer Then
			For iCol = 0 To grdMain.Columns.Count - 1

				' Только для видимых столбцов
				If Not grdMain.Columns(iCol).Visible Then Continue For

				' Для колонок EditCommandColumn не добавляем
				sTypeName = grdMain.Columns(iCol).GetType.Name
				If sTypeName = "EditCommandColumn" _
						Or sTypeName = "ButtonColumn" Then
					Continue For
				End If

				sSort = grdMain.Columns(iCol).SortExpression
				If Replace(e.Item.Cells(iCol).Text, "&nbsp;", "") > "" Then
					sTotalType = AfterAndBeforeSubstr("~" & Totals, "~" & sSort & "|", "~", True, False, False, True, 1, "")
					sTotalType = TranslateGroupOperation(sTotalType)
					e.Item.Cells(iCol).Attributes.Add("Title", sTotalType)
				End If
			Next
		End If

		' Shades the selector cell in data and footer rows, while the header keeps its own style.
		If RecordSelectors Then
			Select Case e.Item.ItemType
				Case ListItemType.SelectedItem, _
				ListItemType.AlternatingItem, ListItemType.Item, ListItemType.Footer
					e.Item.Cells(0).Style.Add("background-color", "WhiteSmoke")
			End Select
		End If
	End Sub

	Public Overrides ReadOnly Property Controls As ControlCollection
		Get
			Return MyBase.Controls
		End Get
	End Property

	Protected Overrides Sub CreateChildControls()
		Dim iNumber As Integer

		Controls.Clear()

		grdMain = New DataGrid()
		grdMain.ID = "grdMain"
		grdMain.AutoGenerateColumns = False
		grdMain.DataKeyField = "ID"
		grdMain.CssClass = "CGrid"
		grdMain.CellPadding = 4
		grdMain.BorderWidth = Unit.Pixel(2)
		grdMain.BorderColor = Drawing.Color.Silver
		grdMain.BorderStyle = BorderStyle.Solid
		grdMain.HeaderStyle.CssClass = "CHeader"
		grdMain.SelectedItemStyle.CssClass = "CSelectedRow"
		grdMain.AllowPaging = True
		grdMain.PagerStyle.Mode = PagerMode.NumericPages
		grdMain.PagerStyle.CssClass = "CPager"
		grdMain.PageSize = 100
		grdMain.ShowFooter = True

		Controls.Add(grdMain)
		grdMain.Visible = True

		'Calendar
		If monLeftPanelCalendar Is Nothing Then
			monLeftPanelCalendar = New Calendar
			monLeftPanelCalendar.SelectionMode = CalendarSelectionMode.Day
			monLeftPanelCalendar.SelectorStyle.BackColor = Drawing.Color.LightGray
			monLeftPanelCalendar.CssClass = "CCalendar"
			Controls.Add(monLeftPanelCalendar)
			monLeftPanelCalendar.SelectedDate = Now
		End If


		' Заполяем lstLeftPanelFilters
		ReDim Preserve lstLeftPanelFilters(2)
		' Three filter ListBoxes get the IDs lstLeftPanelFilters0 to lstLeftPanelFilters2.
		' AutoPostBack makes each selection change post back and raise _LeftPanelFilterClick.
		For iNumber = 0 To 2

			lstLeftPanelFilters(iNumber) = New ListBox
			lstLeftPanelFilters(iNumber).ID = "lstLeftPanelFilters" & iNumber
			lstLeftPanelFilters(iNumber).AutoPostBack = True
			Controls.Add(lstLeftPanelFilters(iNumber))

			AddHandler lstLeftPanelFilters(iNumber).SelectedIndexChanged, AddressOf _LeftPanelFilterClick

		Next
	End Sub

#End Region

#Region " PUBLIC METHODS "

	''' <summary>
	''' Frames the grid only when there is an HTTP context and at least one of a caption, a record
	''' count or a border is requested. Otherwise it jumps to SimpleRender and the base WebControl
	''' renders. Only the framed path calls AddClientScripts.
	''' </summary>
	Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
		If Me.Context Is Nothing Then GoTo SimpleRender
		If Not (TableCaption > "" Or RecordCountVisible Or ShowBorder) Then GoTo SimpleRender

		Dim sResponse, sSubTablesHtml, sPicFieldsHtml As String
		Dim nCurrentSubTableTab As Integer

		Dim sLeftPanelFilters As String

		Dim bMustChooseView, bNoRecords As Boolean

		Dim sCurRecordContents As String

		sSubTablesHtml = ""
		sPicFieldsHtml = ""

		' -------------------- Filters

		sLeftPanelFilters = LeftPanelFilters

		sResponse = "<table id=""tblContainer"" border=""0"" cellspacing=""0"" cellpadding=""0"" style=""caret-color: transperent;"""

		' (2009.12.02)
		If (Width.ToString()) > "" Then sResponse = sResponse _
			& " width=""" & (Width.ToString()) & """"

		sResponse = sResponse & ">" & vbCr
		sResponse = sResponse & "<tr valign=""top"">" & vbCr
		sResponse = sResponse & "<td colspan=""9"">" & vbCr
		writer.Write(sResponse)

		Dim rowCount As Integer
		' RenderToolbar reports through rowCount how many rows it used, and that value decides
		' below whether a separate filters row is written.
		RenderToolbar(writer, rowCount)

		'Filters
		If ChooseMode Then
			RenderFilters(writer, False)
		End If
		writer.Write("</td>" & vbCr & "</tr>" & vbCr) ' 2010.06.10


		' The filters row is added only when the toolbar reports more than one row; in choose mode
		' the filters stand in the toolbar's row already.
		If rowCount > 1 And Not ChooseMode Then

			If FiltersPanel Then
				writer.Write("<tr valign=""top"">" & vbCr)

				writer.Write("" _
				& vbCr & "<td>" _
				& vbCr)
				RenderFilters(writer, False)
				writer.Write("<br />" _
				& "</td>" _
				& vbCr & "</tr>" _
				& vbCr)
			End If
		End If


		If TableCaption > "" Or RecordCountVisible Then
			sResponse = "<tr>" & vbCr ' 2010.06.10
			sResponse = sResponse & "<td>" & vbCr
			sResponse = sResponse & "<table border=""0"" width=""100%"">" & vbCr

			' Наименование таблицы
			sResponse = sResponse _
					& "<tr valign=""bottom"" height=""20"">" & vbCr

			sResponse = sResponse & "<td nowrap width=""1%"">"
			' Table names starting with "tbl" get the table icon, and any other name is shown as a
			' view.
			If DbTable Like "tbl*" Then
				sResponse = sResponse _
					& "<img src=""Images/Table.gif"" " _
					& "title=""" _
					& "Тип таблицы: физическая таблица (TABLE), " _
					& "внутреннее имя: " & DbTable & """ " _
					& "alt=""""" _
					& " />" _
					& "</td>" & vbCr
			Else
				sResponse = sResponse _
					& "<img src=""Images/View.gif"" " _
					& "title=""" _
					& "Тип таблицы: представление (VIEW), " _
					& "внутреннее имя: " & DbTable & """ " _
					& "alt=""""" _
					& " />" _
					& "</td>" & vbCr
			End If


			If TableCaption > "" Then
				sResponse = sResponse & "<td nowrap width=""1%"" class=""CTableCaption"">" & TableCaption & "</td>" & vbCr
			End If

			If TableTypeCaption > "" Then
				sResponse = sResponse & "<td nowrap class=""CTableTypeCaption"">" & TableTypeCaption & "</td>" & vbCr
			End If

			If TableDescription > "" Then
				sResponse = sResponse & "<td nowrap class=""CTableDescription"">" & TableDescription & "</td>" & vbCr
			End If

			' Общее количество записей в таблице
			If RecordCountVisible Then
				sResponse = sResponse & "<td id=""tdRecordCountText"" nowrap"
				' The record count is right-aligned and styled only when a caption shares its row.
				If TableCaption > "" Then
					sResponse = sResponse & " align=""right"" class=""CRecordCount"""
				End If
				sResponse = sResponse _
						& " style=""padding-left:5px;padding-right:5px;"">" _
						& RecordCountText _
						& "</td>" _
						& vbCr
			End If

			sResponse = sResponse & "</tr>" & vbCr
			sResponse = sResponse & "</table>" & vbCr
			sResponse = sResponse & "</td>" & vbCr
			sResponse = sResponse & "</tr>" & vbCr
			writer.Write(sResponse)
		End If

		sResponse = "<tr valign=""top"">" _
							& vbCr

		writer.Write(sResponse)

		' The left panel and tree are drawn only when LeftPanelFilters starts with "1|". The whole
		' string is passed on to RenderLeftPanelAndTree.
		bMustChooseView = sLeftPanelFilters Like "1|*" And Not bNoRecords
		If bMustChooseView Then RenderLeftPanelAndTree(writer, sLeftPanelFilters, m_bLeftPanelCalendar)
		' ------------------- Основная таблица
		sResponse = "<td" _
					 & IIf(ShowBorder, " class=""CBorder""", "") _
					 & ">" _
					 & vbCr
		writer.Write(sResponse)

		' Wraps the grid in a fixed-height scrolling div whose id is "pnl" plus AfterCapital of
		' the control ID.
		If HorizontalScrollBar And HorizontalScrollBarHeight > 0 Then ' (2010.02.25)
			writer.Write("<div id=""pnl" & AfterCapital(Me.ID, True) & """ class=""C2"" style=""OVERFLOW:auto;height:" & HorizontalScrollBarHeight & "px;"">" _
						& vbCr)
		End If

		' Grids of up to ten columns stretch to full width, while wider grids keep their natural
		' width.
		If grdMain.Columns.Count <= 10 Then
			grdMain.Width = Unit.Percentage(100)
		End If

		grdMain.RenderControl(writer)

		If HorizontalScrollBar And HorizontalScrollBarHeight > 0 Then
			writer.Write("</div>" _
						& vbCr)
		End If

		If Not ChooseMode Then
			' ------------------- Проверяем
			' наобходимость вывода связанных таблиц ------------------------------

			' Вытягиваем строку из курсора в строковый буфер
			sCurRecordContents = GetRecordString(GetSourceDataTable(), "|", True, grdMain.SelectedIndex, True)

			' The active sub-table tab comes from the posted hidden field. When that field is
			' missing or 0 (Val returns 0 for empty text), it falls back to the session key
			' DbTable & "|SubTableTab".
			nCurrentSubTableTab = Val(Page.Request.Form("hidSubTableTab"))
			If nCurrentSubTableTab = 0 Then
				nCurrentSubTableTab = Page.Session(DbTable & "|SubTableTab")
			End If

			sSubTablesHtml = GetSubTablesHtml(CType(grdMain.DataSource, DataSet), SubTables, sCurRecordContents, Me.ID, _
						nCurrentSubTableTab, False)
			If m_sPicFieldsExisting > "" Then
				sPicFieldsHtml = GetPicFieldsHtml(GetSourceDataTable(), grdMain.SelectedIndex, _
					m_sPicFieldsExisting, sCurRecordContents, Me.ID, 0)
			End If

			sResponse = ""
			' Either part alone is written as it is. When both exist they sit side by side in a
			' one-row table, with the pictures 20px to the right.
			If sSubTablesHtml > "" And sPicFieldsHtml = "" Then
				sResponse = sSubTablesHtml
			ElseIf sSubTablesHtml = "" And sPicFieldsHtml > "" Then
				sResponse = sPicFieldsHtml
			ElseIf sSubTablesHtml > "" And sPicFieldsHtml > "" Then
				sResponse = "<table border=""0"" cellSpacing=""0"" cellPadding=""0"" id=""tblSubTablesAndPicsCont"" width=""100%"">"
				sResponse = sResponse _
						& "<tr>" _
						& "<td valign=""top"">" _
						& sSubTablesHtml _
						& "</td>" _
						& "<td valign=""top"" style=""padding-left:20px"">" _
						& sPicFieldsHtml _
						& "</td>" _
						& "</tr>" _
						& "</table>"
			End If
			writer.Write(sResponse)
		End If

		writer.Write("</td>" _
					 & vbCr)

		writer.Write("</tr>" _
					& vbCr)

		' With no records, a gray NOROWS_MESSAGE row is added, using MessageCssClass or, when that
		' is empty, the control's CssClass.
		If RecordCount = 0 Then
			sResponse = "<tr>" & vbCr
			sResponse = sResponse & "<td class=""" & IIf(MessageCssClass > "", MessageCssClass, CssClass) & """>" & "<br />" & vbCr
			sResponse = sResponse & "<b><div style=""color:Gray;"">" & NOROWS_MESSAGE & "</div></b>" & vbCr
			sResponse = sResponse & "</td>" & vbCr
			sResponse = sResponse & "</tr>" & vbCr
			writer.Write(sResponse)
		End If

		writer.Write("</table>" & vbCr & vbCr)

		AddClientScripts()

		Exit Sub

SimpleRender:
		MyBase.Render(writer)
	End Sub

#End Region

End Class
