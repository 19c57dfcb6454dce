' Builds the inner DataGrid's columns from the source DataTable and answers lookups against the
' per-field settings string kept with that table. CreateColumns runs once per empty column set. It
' turns each non-binary table column into a bound or hyperlink column, styled from settings, and
' records it in m_sFieldsLine; binary image fields are only collected into m_sPicFieldsExisting.
' GetFieldsFullString reads the table's "FieldsFullString" extended property and mirrors it into
' the session, so calls made without a table still see the last value; GetFieldByCaption searches
' that string. RemoveSortSign strips the header markers that CreateColumns appends, and
' GetRowIndexByText finds a rendered row by its key cell.
Imports System.Web
Imports System.Web.UI.WebControls

Imports PSCommon.MArraysAndCollections
Imports PSCommon.MConvert
Imports PSCommon.MDatasets
Imports PSCommon.MStrings
Imports PSCommon.MLocalization
Imports PSCommon.MDictionary

Partial Public Class MyDataGrid
    Inherits WebControl

#Region "GridSettings"

    ''' <summary>Returns databound columns as list of fieldnames, captions and visibility</summary>
    ''' <returns>String of fields and their properties concatenated with delimters</returns>
    Public Function GetFieldsFullString(Optional bFields As Boolean = True, Optional bFieldCaptions As Boolean = True,
                           Optional bVisibility As Boolean = True, Optional sColDelim As String = "|", Optional sRowDelim As String = "~") As String
        Dim i As Integer
        Dim arrRows() As String
        Dim arrCols() As String
        Dim tb As DataTable
        Dim sReturnString As String = ""
        Dim sFieldsFullString As String
        Dim sDbFieldName As String
        Dim sFieldCaption As String
        Dim sFieldExcepted As String
        Dim sRowString As String

        ' The table's extended property wins over the session copy; it is written back to the
        ' session so later calls where GetSourceDataTable returns Nothing still get this value
        ' under the key "<DbTable>.FieldsFullString".
        tb = GetSourceDataTable()
        If tb IsNot Nothing Then
            sFieldsFullString = ReadExtendedProperty(tb, "FieldsFullString", False)
            Page.Session(DbTable & ".FieldsFullString") = sFieldsFullString
        Else
            sFieldsFullString = Page.Session(DbTable & ".FieldsFullString")
        End If

        ' An empty or missing string skips the loop, so the result is "".
        If sFieldsFullString > "" Then
            arrRows = Split(sFieldsFullString, sRowDelim) 'rows
            For i = 0 To UBound(arrRows)
                sRowString = "" 'property of one field
                sDbFieldName = ""
                sFieldCaption = ""
                sFieldExcepted = "0"
                ' Item 1 is read without a bound check, so every row must contain at least one
                ' column delimiter.
                arrCols = Split(arrRows(i), sColDelim) 'columns
                ' A row without its third "|"-separated item keeps "0", as CreateColumns reads it.
                sDbFieldName = arrCols(0)
                sFieldCaption = arrCols(1)
                If UBound(arrCols) >= 2 Then sFieldExcepted = arrCols(2)

                'Add field property to line
                If bFields Then sRowString += sDbFieldName
                ' A delimiter is added only after something is already in the row, so deselected
                ' parts leave no gaps. For example, row "Name|Full name|1" with bVisibility False
                ' gives "Name|Full name", and with only bFieldCaptions True gives "Full name".
                If bFieldCaptions Then
                    sRowString += IIf(sRowString > "", sColDelim, "") & sFieldCaption
                End If
                If bVisibility Then
                    ' Rows are rejoined with the same sRowDelim used to split them, so the output
                    ' keeps the input's row and column delimiters.
                    sRowString += IIf(sRowString > "", sColDelim, "") & sFieldExcepted
                End If

                'Add line to output string
                sReturnString = IIf(sReturnString > "", sReturnString & sRowDelim, "") & sRowString
            Next
        End If

        Return sReturnString
    End Function

    ''' <summary>Removes sort sign from column header text</summary>
    Private Function RemoveSortSign(sHeaderText As String) As String

        Dim sHT As String = sHeaderText

        ' The signs are trimmed before matching because they may carry spaces when appended in
        ' CreateColumns. Replace removes every occurrence of the sign in the text, not only the
        ' trailing one, and the result is trimmed again.
        If sHeaderText.EndsWith(Trim(m_cSortSignASC)) Then
            sHT = Replace(sHT, Trim(m_cSortSignASC), "")
        End If
        If sHeaderText.EndsWith(Trim(m_cSortSignDES)) Then
            sHT = Replace(sHT, Trim(m_cSortSignDES), "")
        End If
        RemoveSortSign = Trim(sHT)

    End Function

    ''' <summary>Returns grid row index with given text in key field</summary>
    ''' <param name="sText">Text in Key field</param>
    ''' <returns>Number of grid row that corresponds to Key field value</returns>
    ''' <remarks>0 if input parameter is blank, grid row index if founded,
    ''' -1 if not founded</remarks>
    Private Function GetRowIndexByText(sText As String, Optional bNoLessThanZero As Boolean = False) As Integer
        Dim i As Integer

        ' A blank key yields row 0, the first row, rather than the not-found value.
        If Len(sText) = 0 Then
            GetRowIndexByText = 0
            Exit Function
        End If

        ' Compares the rendered cell text in the key column exactly; the first matching row wins.
        For i = 0 To grdMain.Items.Count - 1
            If grdMain.Items(i).Cells(KeyFieldIndex).Text = sText Then
                GetRowIndexByText = i
                Exit Function
            End If
        Next i

        ' Not found gives -1, or 0 when bNoLessThanZero is set, so the caller can use the result
        ' directly as a row index.
        GetRowIndexByText = IIf(bNoLessThanZero, 0, -1)
    End Function

    ''' <summary>Returns field name by caption</summary>
    ''' <param name="sFieldCaption"></param>
    ''' <returns>Name of a field with given caption</returns>
    ''' <remarks>Blank string if not found</remarks>
    Private Function GetFieldByCaption(sFieldCaption As String) As String
        Dim sFieldsFullString As String
        Dim sLine As String
        Dim sCaptionEnd As String

        ' Only names and captions are requested, so each row is "name|caption" with the default
        ' "|" and "~" delimiters that the hard-coded separators below rely on.
        sFieldsFullString = GetFieldsFullString(True, True, False)

        If sFieldsFullString > "" Then
            'Это для того, чтобы искать только с начала строки
            sLine = "~" & sFieldsFullString & "~"
            sCaptionEnd = "|" & sFieldCaption & "~"

            sFieldsFullString =
                BeforeSubstr(sLine, sCaptionEnd, False, 1, True, True, False, 0)
            sFieldsFullString = AfterSubstrRev(sFieldsFullString, "~", True, False, False, -1, 0)
        End If

        Return sFieldsFullString
    End Function

    ''' <summary>
    ''' Creates one grid column per non-binary source column, plus an optional selector column. Each
    ''' field's format, alignment, colors, sort sign and visibility come from settings strings.
    ''' </summary>
    Private Sub CreateColumns()

        Dim i, cLinkButton As Integer
        Dim bUnique, bRequired, bVisible As Boolean
        Dim sConfidential As String
        Dim oColumn As Object
        Dim sTableName As String
        Dim bcol As ButtonColumn
        Dim tb As DataTable
        Dim iCol, iLastField As Integer
        Dim cfield, cfieldcaption, cfieldtype As String
        Dim sFormat As String = "" 'Формат ячеек
        Dim sNetFormat As String
        Dim sFormatString As String = ""
        Dim sDataFormat As String
        Dim iLastIndex As Integer
        Dim sSortedFields As String
        Dim bSortDes As Boolean
        Dim arrFields() As String
        Dim arrProps() As String
        Dim sBackColors As String
        Dim sForeColors As String
        Dim sFieldVisible As String
        Dim sColorString As String
        Dim sForeColorString As String
        Dim sFieldsLine As String
        Dim sExtPropString As String
        Dim bIsCalcField As Boolean

        ' Existing columns are kept as they are, so settings changes take effect only after
        ' grdMain.Columns is cleared.
        If grdMain.Columns.Count > 0 Then Exit Sub

        tb = GetSourceDataTable()
        If tb Is Nothing Then Exit Sub

        sTableName = tb.TableName

        sSortedFields = SortedField
        ' "Name DESC" gives bSortDes True and a field name of "Name". Only a sort expression equal
        ' to a single field name gets a header sign below.
        bSortDes = sSortedFields Like "* DESC"
        sSortedFields = RemoveEndSubstr(sSortedFields, " DESC", False, True)
        ' Rebuilt by appending one entry per created column.
        m_sFieldsLine = ""

        ' Colors are space-separated "field=color" pairs and visibility is semicolon-separated
        ' "field=0" entries, as the lookups below read them.
        sBackColors = GridColBackColors
        sForeColors = GridColForeColors
        sFieldVisible = GridColVisible  'proworkerid=0;proKWookEresp=0;proAddress=0;progodid=0
        ' ID is hidden when the setting holds "ID=0", as the columns are hidden below.
        m_bInvisibleID = InStr(";" & sFieldVisible, ";ID=0") > 0

        iLastIndex = tb.Columns.Count
        For iCol = 0 To iLastIndex - 1

            cfield = "" 'column DB name
            cfieldtype = "" 'column DB type
            bIsCalcField = False 'Это таблица вычислимых полей или настоящая
            cfieldcaption = ""
            sFormatString = ""
            bUnique = False
            bRequired = False
            sExtPropString = "" 'one field property string
            sFormat = ""
            sNetFormat = ""

            cfield = tb.Columns(iCol).ColumnName
            cfieldtype = tb.Columns(iCol).DataType.Name
            bIsCalcField = IsCalcField(cfield)

            ' Binary columns get no grid column and do not advance the counter i. Image fields
            ' among them are collected as "name|caption" entries joined by "~".
            If cfieldtype = "Byte[]" Then
                'Collect list of existing image fields
                cfieldcaption = tb.Columns(iCol).Caption
                If IsPicField(cfield, "", True) Then
                    m_sPicFieldsExisting = IIf(m_sPicFieldsExisting > "", m_sPicFieldsExisting & "~", "") _
                         & cfield & "|" & cfieldcaption
                End If
            Else
                cfieldcaption = tb.Columns(iCol).Caption 'in XML it gives caption
                If NumericOrDateFieldType(cfieldtype) Then
                    sNetFormat = DbTable & "." & cfield & ".Format"

                    ' The format is looked up in order: the Settings dictionary key
                    ' "<DbTable>.<field>.Format", then the session under the same key, then a
                    ' guess from the field name and type.
                    sFormatString = GetDicItem(Settings, sNetFormat, "")
                    If sFormatString = "" Then sFormatString = HttpContext.Current.Session(sNetFormat)
                    If sFormatString = "" Then sFormatString = GuessFieldFormatByFieldName(cfield, cfieldtype, "")
                    If sFormatString > "" Then
                        sFormat = TranslateFormatInEng(sFormatString)
                        'Убираем бесполезные форматы
                        If StartsWith(sFormatString, "###", False) Then
                            sFormat = ""
                        End If
                    End If
                End If

                sConfidential = ReadExtendedProperty(tb.Columns(iCol), "Confidential", False)

                ' Val turns a missing or non-numeric value into 0, which gives a BoundColumn. Only
                ' 2 gives a hyperlink whose URL and text are both the field value. oColumn is
                ' Object, so the property sets here are late-bound.
                cLinkButton = Val(ReadExtendedProperty(tb.Columns(iCol), "LinkButton", False))
                bUnique = ReadExtendedProperty(tb.Columns(iCol), "Unique", True)
                bRequired = ReadExtendedProperty(tb.Columns(iCol), "Required", True)

                If cLinkButton = 2 Then
                    oColumn = New HyperLinkColumn
                    oColumn.DataNavigateUrlField = cfield
                    oColumn.DataTextField = cfield
                Else
                    oColumn = New BoundColumn
                    oColumn.DataField = cfield
                End If

                oColumn.HeaderText = IIf(cfieldcaption > "", cfieldcaption, cfield)
                oColumn.SortExpression = cfield
                'This include sort sign
                If oColumn.SortExpression > "" AndAlso oColumn.SortExpression = sSortedFields Then
                    oColumn.HeaderText += IIf(bSortDes, m_cSortSignDES, m_cSortSignASC)
                End If

                If Not grdMain.AllowSorting Then
                    CType(oColumn, DataGridColumn).HeaderStyle.BackColor = Drawing.Color.LightGray
                End If
                oColumn.FooterStyle.CssClass = "CGridFooter"

                ' Confidential columns are still added but get no format or alignment. String and
                ' Byte[] types also keep the default alignment.
                If sConfidential <> "1" Then
                    Select Case cfieldtype
                        Case "String"
                        Case "DateTime"
                            oColumn.ItemStyle.HorizontalAlign = HorizontalAlign.Right

                            ' With no usable format, dates show as day.month.year hours:minutes.
                            sDataFormat = IIf(sFormat > "", "{0:" & sFormat & "}",
                                                            "{0:dd.MM.yyyy HH:mm}")
                            oColumn.DataFormatString = sDataFormat
                        Case "Int16", "Int32", "Int64", "Integer", "Long",
                             "BigInt", "SmallInt", "TinyInt"
                            oColumn.ItemStyle.HorizontalAlign = HorizontalAlign.Right
                        Case "Double", "Single", "Decimal", "Currency", "Money", "Numeric"
                            'numeric, integer.
                            If sFormat > "" Then
                                sDataFormat = "{0:" & sFormat & "}"
                                oColumn.DataFormatString = sDataFormat
                                ' The named Standard format, in either its English or its
                                ' localized name, disables wrapping so the value stays on one
                                ' line.
                                If EqualsAny(sFormatString, New String() {"Standard", "Основной"}) Then oColumn.ItemStyle.Wrap = False
                            Else
                                ' Calculated fields with no format keep their raw value instead of
                                ' {0:N}.
                                If Not bIsCalcField Then
                                    sDataFormat = "{0:N}"
                                    oColumn.DataFormatString = sDataFormat
                                End If
                            End If
                            oColumn.ItemStyle.HorizontalAlign = HorizontalAlign.Right
                        Case "Boolean"
                            oColumn.ItemStyle.HorizontalAlign = HorizontalAlign.Center
                        Case "Byte[]"
                    End Select
                End If

                ' Header and footer alignment is copied after the type switch, so they line up
                ' with right-aligned numbers or centered booleans.
                oColumn.HeaderStyle.HorizontalAlign = oColumn.ItemStyle.HorizontalAlign
                oColumn.FooterStyle.HorizontalAlign = oColumn.ItemStyle.HorizontalAlign

                ' add formatting for unique fields
                If bUnique AndAlso cfield <> "ID" Then
                    oColumn.HeaderStyle.Font.Underline = True
                    oColumn.HeaderStyle.Font.Bold = True
                End If

                'Colors for readonly calculated fields
                If bIsCalcField Then
                    oColumn.ItemStyle.CssClass = "CCalcField"
                End If

                ' Padding with spaces makes " Price=" match only a whole field name, not
                ' "UnitPrice=". With "Price=Yellow Qty=Red" the value for Price is "Yellow", read
                ' up to the next space.
                sColorString = AfterAndBeforeSubstr(" " & sBackColors & " ", " " & cfield & "=", " ", True, False, False, False, 1, "")
                sForeColorString = AfterAndBeforeSubstr(" " & sForeColors & " ", " " & cfield & "=", " ", True, False, False, False, 1, "")
                If sColorString > "" Then
                    oColumn.ItemStyle.BackColor = ConvertColorToHtml(sColorString)
                End If
                If sForeColorString > "" Then
                    oColumn.ItemStyle.ForeColor = ConvertColorToHtml(sForeColorString)
                End If

                ' Hidden columns stay in the collection, so column positions do not depend on
                ' visibility.
                grdMain.Columns.Add(oColumn)
                'Hide column with Invisible subproperty
                If InStr(";" & sFieldVisible, ";" & cfield & "=0") > 0 Then
                    oColumn.Visible = False
                End If

                'Строка свойств колонок
                sExtPropString = cfield & "|" & cfieldtype & "|" & i + IIf(RecordSelectors, 1, 0) & "|" & cfieldcaption
                ' Each entry is "field|type|position|caption", where the position counts the
                ' selector column. With RecordSelectors on, the first two non-binary fields get
                ' positions 1 and 2, matching the AddAt(0) insert below.
                m_sFieldsLine = IIf(m_sFieldsLine > "", m_sFieldsLine & "~", "") & sExtPropString
                i += 1
            End If
        Next

        'Add link column for Row selecting as first visible column
        If RecordSelectors Then
            ' The selector is inserted at index 0 after all fields are added, shifting every field
            ' column right by one. Its "Select" command name lets the DataGrid handle row
            ' selection.
            bcol = New ButtonColumn
            bcol.ButtonType = ButtonColumnType.LinkButton
            bcol.CommandName = "Select"
            bcol.Text = "&#10148;"
            bcol.ItemStyle.Width = Unit.Pixel(1) 'Zero make column width bigger than default
            bcol.ItemStyle.Font.Bold = False
            bcol.ItemStyle.Font.Size = CType(6, FontUnit)
            grdMain.Columns.AddAt(0, bcol)
        End If

        'Add PICTURE HTML field for using in existing SQL queries
        If m_sPicFieldsExisting = "" Then
            sFieldsLine = Page.Session(sTableName & ".FieldsFullString")
            arrFields = Split(sFieldsLine, "~")
            iLastField = UBound(arrFields)

            For iCol = 0 To iLastField
                cfield = ""
                cfieldcaption = ""
                bVisible = False
                sExtPropString = arrFields(iCol)
                arrProps = Split(sExtPropString, "|")
                cfield = arrProps(0)
                If UBound(arrProps) >= 1 Then
                    cfieldcaption = arrProps(1)
                End If
                If UBound(arrProps) >= 2 Then
                    ' The string flag is converted to Boolean, so "0" is false and a nonzero
                    ' number is true.
                    bVisible = arrProps(2)
                End If
                If bVisible Then
                    If IsPicField(cfield, "", True) Then
                        m_sPicFieldsExisting = IIf(m_sPicFieldsExisting > "", m_sPicFieldsExisting & "~", "") _
                             & cfield & "|" & cfieldcaption
                    End If
                End If
            Next
        End If

        'Paging parameters
        'Вычисляем количество показываемых страниц в пейджере
        If grdMain.AllowPaging Then
            ' The column count includes the selector and hidden columns: fewer than 8 gives 25
            ' page buttons, otherwise 50.
            If grdMain.Columns.Count < 8 Then
                grdMain.PagerStyle.PageButtonCount = 25
            Else
                grdMain.PagerStyle.PageButtonCount = 50
            End If
        End If

    End Sub

#End Region

End Class
