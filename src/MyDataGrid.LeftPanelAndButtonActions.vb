Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PSCommon.MStrings
Imports PSCommon.MFiles
Imports PSCommon.MNumbers
Imports PSCommon.MCollections
Imports PSCommon.MBrowsersClient
Imports System.Globalization
Imports System.Threading
Imports PSCommon.MDatasets
Imports PSCommon.MArraysAndCollections
Imports PSCommon.MSql
Imports PSCommon.MList
Imports PSCommon.MApp

Partial Public Class MyDataGrid
    Inherits WebControl
    Implements IPostBackEventHandler

#Region " Properties "
#End Region
#Region " Variables "
#End Region

#Region " Methods "
    ''' <summary>
    ''' Reads a spec of the form "1|" followed by field names joined by "~", and checks each field
    ''' against the schema of the source table. Date fields only switch the calendar on. Each field
    ''' with a lookup list fills the next list box, so list j belongs to the j-th non-date field
    ''' that has lookups. For example, with "1|Date~Status~Name" where only Status has lookups, the
    ''' calendar shows, lstLeftPanelFilters(0) gets Status and Name gets no control. Under On Error
    ''' Resume Next a failing statement is skipped and the loop goes on.
    ''' </summary>
    Private Function CreateLeftPanelControls(ByVal sLeftPanelFilters As String) As Integer
        On Error Resume Next

        ' Returning Nothing from an Integer function gives 0.
        If sLeftPanelFilters = "" Then Return Nothing

        ' Only a spec starting with "1|" turns the panel on, and Mid(..., 3) then drops those two
        ' characters.
        If Not sLeftPanelFilters Like "1|*" Then Return Nothing

        sLeftPanelFilters = Mid(sLeftPanelFilters, 3)

        'Получаем и инициируем набор данных (без данных только пустой набор с описанием полей) 

        Dim oDataTable As DataTable = GetSourceDataTable()
        ' The table is needed here only for its column types, captions and extended properties.
        If oDataTable Is Nothing Then Return Nothing

        Dim arLeftPanelFilters() As String = Split(sLeftPanelFilters, "~")

        Dim i As Integer
        Dim j As Integer
        ' The calendar shows when any of the fields is a date.
        monLeftPanelCalendar.Visible = False
        For i = 0 To UBound(arLeftPanelFilters)


            Dim sField As String = ""
            Dim sCaption As String = ""
            Dim sType As String = ""
            Dim bIsDate As Boolean = False
            Dim sLookups As String = ""
            Dim bNeedsCreateControl As Boolean = False


            sField = arLeftPanelFilters(i)

            ' When the name is not a column, sType stays empty, so the field is treated as a
            ' non-date field. Its lookups are then read from a table-level extended property named
            ' "<field>.LookupsList".
            Dim oColumn As DataColumn = oDataTable.Columns(sField)
            If Not oColumn Is Nothing Then
                sType = oColumn.DataType.Name
                sCaption = oColumn.Caption
            End If

            If DateTimeFieldType(sType) Then
                bNeedsCreateControl = True
                bIsDate = True
            Else


                If Not oColumn Is Nothing Then
                    ' A column's lookups are taken from the string form first and from the list
                    ' form only when that is empty.
                    sLookups = ReadExtendedProperty(oColumn, "Lookups", False) 'объявление в строку
                    If sLookups = "" Then
                        sLookups = ReadExtendedProperty(oColumn, "LookupsList", False) 'или в колекцию
                    End If
                Else
                    sLookups = ReadExtendedProperty(oDataTable, sField & ".LookupsList", False)
                End If
                ' The string comparison is true for any non-empty lookup text.
                bNeedsCreateControl = sLookups > ""

            End If


            If bNeedsCreateControl Then
                If bIsDate Then monLeftPanelCalendar.Visible = True
                If bIsDate Then
                    Continue For
                Else
                    'We will create controls only for some fields, excluding Date fields
                    FillComboByFullString(Me.lstLeftPanelFilters(j), sLookups, "~", , , , False)

                    ' The list's DataTextField and DataValueField hold the field name and caption.
                    ' _LeftPanelFilterClick matches a list to its field by DataTextField.
                    Me.lstLeftPanelFilters(j).DataTextField = sField
                    Me.lstLeftPanelFilters(j).DataValueField = sCaption
                    Me.lstLeftPanelFilters(j).Visible = True
                    ' j counts only the lists filled so far. This loop and _LeftPanelFilterClick
                    ' must walk the fields in the same order for list j to stay matched to the
                    ' same field.
                    j = j + 1
                End If

            End If

        Next

    End Function

    ''' <summary>
    ''' Rebuilds Filters entirely from the panel, so any earlier filters are replaced, then raises a
    ''' requery. Each chosen value becomes a clause "1|AND||&lt;field&gt;|=|&lt;value&gt;|", and
    ''' clauses are joined by "~". For example, picking "Open" in the Status list gives
    ''' "1|AND||Status|=|Open|".
    ''' </summary>
    Private Sub _LeftPanelFilterClick(ByVal sender As ListBox, ByVal e As EventArgs)

        On Error Resume Next

        Dim arLeftPanelFilters() As String
        Dim i As Integer
        Dim j As Integer
        Dim sField As String
        Dim sCaption As String
        Dim sValue As String
        Dim sType As String
        Dim sNewFilter As String
        Dim sFilters As String = ""

        Dim sLeftPanelFilters As String = LeftPanelFilters

        ' The first character of the spec is the on/off flag. When it is off, nothing changes and
        ' no requery is raised.
        If Not CBoolPS(Left(sLeftPanelFilters, 1)) Then Exit Sub

        sLeftPanelFilters = Mid(sLeftPanelFilters, 3)

        arLeftPanelFilters = Split(sLeftPanelFilters, "~")
        For i = 0 To UBound(arLeftPanelFilters)
            sField = ""
            sType = ""
            sValue = ""
            sNewFilter = ""
            sCaption = ""

            sField = arLeftPanelFilters(i)

            ' The field type is the text between "~<field>|" and the next "|" in m_sFieldsLine.
            ' Prefixing "~" lets the first entry match as well.
            sType = AfterAndBeforeSubstr("~" & m_sFieldsLine, "~" & sField & "|", "|", True, False, False, False)

            ' Whenever the calendar is visible, the first field is also handled as the calendar
            ' field, even if its type is not a date type.
            If DateTimeFieldType(sType) Or (i = 0 And monLeftPanelCalendar.Visible) Then 'from calendar



                sCaption = MMisc.GetFieldCaption(Me, sField)
                ' The calendar always holds a day, today until one is clicked: it filters when it was
                ' clicked (its handler passes no sender) or when the filters hold its date already.
                If sender Is Nothing OrElse InStr("~" & Filters, "~1|AND||" & sField & "|=|") > 0 Then
                    ' The date is written as day, month and four-digit year separated by dots.
                    sValue = Format(monLeftPanelCalendar.SelectedDate, "dd.MM.yyyy")
                    sNewFilter = "1|AND||" & sField & "|=|" & sValue & "|"
                    sFilters = IIf(sFilters > "", sFilters & "~", "") & sNewFilter
                End If

            Else 'from comboboxes
                ' Lists were made only for the fields with lookups, each named after its field.
                If lstLeftPanelFilters(j).DataTextField <> sField Then Continue For
                ' The list's DataValueField holds the caption stored by CreateLeftPanelControls.
                sCaption = lstLeftPanelFilters(j).DataValueField
                If Not lstLeftPanelFilters(j).SelectedItem Is Nothing Then
                    ' For a ListBox, Text returns the value of the first selected item.
                    sValue = lstLeftPanelFilters(j).Text
                    sNewFilter = "1|AND||" & sField & "|=|" & sValue & "|"
                    sFilters = IIf(sFilters > "", sFilters & "~", "") & sNewFilter
                End If

                ' j advances only when a list matched this field, which keeps the same numbering
                ' as CreateLeftPanelControls.
                j = j + 1
            End If
        Next

        ' Filters is set before the requery is raised, so the requery runs with the new clauses.
        Filters = sFilters
        OnReQuery(New ReQueryEventArgs("LeftPanelFilterClick"))

    End Sub

    ''' <summary>
    ''' eventArgument carries "Template:=", "FileFormula:=" and "SaveFileNameInField:=" parts and
    ''' ends with "_&lt;record ID&gt;". The output name comes from the formula if one is given,
    ''' otherwise from the template name plus a random suffix. Both paths are resolved under the
    ''' folders held in Session. The export runs through ExportToRtf on Application("WS"). On
    ''' failure, Session("Message") gets the error and "" is returned.
    ''' </summary>
    Private Function DoDocumentByTemplate(ByVal eventArgument As String) As String
        Dim sSelectedID As String
        Dim sNewDocumentName As String = ""
        Dim sFileFormula As String

        Dim sTemplateFile As String
        Dim sExtension As String

        Dim bCreateDocument As Boolean
        Dim bBatchProcessing As Boolean
        Dim sResult As String = ""

        Dim sUserID As String = Page.Session("UserID")
        Dim sDbTable As String = Page.Session("DbTable")
        Dim sTemplatesFolder As String = Page.Session("TemplatesFolder")
        Dim sDocumentsFolder As String = Page.Session("DocumentsFolder")


        ' The selected record ID is the text after the last underscore.
        sSelectedID = AfterSubstrRev(eventArgument, "_")
        sTemplateFile = GetStartingFilePath(AfterSubstr(eventArgument, "Template:="), sExtension)


        sFileFormula = AfterSubstr(eventArgument, "FileFormula:=")

        ' When the formula is followed by ", ", the text before it is kept as it stands; otherwise
        ' GetStartingFilePath extracts it.
        If Contains(sFileFormula, ", ") Then
            sFileFormula = BeforeSubstr(sFileFormula, ", ")
        Else
            sFileFormula = GetStartingFilePath(sFileFormula)
        End If

        If sFileFormula > "" Then
            ' Chr(145) characters are turned into apostrophes before the formula is tested as an
            ' expression.
            sFileFormula = Replace(sFileFormula, Chr(145), "'")
            If IsExpression(sFileFormula) Then
                sFileFormula = Replace(sFileFormula, "[ID]", Quotes(sSelectedID))
                ' Removing quote-plus-quote joins adjacent literals, so "'Act_' + 'x'" becomes
                ' "'Act_x'".
                sFileFormula = Replace(sFileFormula, "' + '", "")
                sFileFormula = Replace(sFileFormula, "' & '", "")
                If IsInApostrophe(sFileFormula) Then sFileFormula = RemoveQuotes(sFileFormula)
                sNewDocumentName = sFileFormula
            Else
                sNewDocumentName = sFileFormula
            End If
        End If
        ' Example: template "Template_Act.rtf" with extension ".rtf" becomes "Template_Act", then
        ' "_Act", then "Act". The final name is "Act_", a random suffix and ".rtf".
        If sNewDocumentName = "" Then
            sNewDocumentName = sTemplateFile
            'Убрать слово шаблон
            sNewDocumentName = BeforeSubstr(sNewDocumentName, sExtension)
            sNewDocumentName = Replace(sNewDocumentName, "Шаблон", "", , , vbTextCompare)
            sNewDocumentName = Replace(sNewDocumentName, "Template", "", , , vbTextCompare)
            'Убрать сзади и спереди нижнее подчеркивание
            sNewDocumentName = RemoveStartAndEndSubstrs(sNewDocumentName, "_", "_")
            sNewDocumentName = FirstCharToCapital(sNewDocumentName) & "_" & GetRandomString(3, 3) & sExtension
        End If

        If sNewDocumentName > "" Then
            ' Relative names are placed under their folders before the containment checks below.
            sNewDocumentName = EnsureFullFileName(sNewDocumentName, sDocumentsFolder)
            sTemplateFile = EnsureFullFileName(sTemplateFile, sTemplatesFolder)
            ' The target must resolve inside the documents folder. The template must lie inside
            ' the templates folder and exist, otherwise no export runs.
            If Not IsPathInFolder(sNewDocumentName, sDocumentsFolder) Then
                Page.Session("Message") = "ОШИБКА: Целевой файл не задан!"
            ElseIf IsPathInFolder(sTemplateFile, sTemplatesFolder) AndAlso FileExists(sTemplateFile) Then
                bCreateDocument = True
                bBatchProcessing = False
                Dim sSaveFileNameInField As String
                sSaveFileNameInField = AfterSubstr(eventArgument, "SaveFileNameInField:=")
                ' The field name stops at the nearest comma or underscore, so the trailing "_<ID>"
                ' is not included.
                sSaveFileNameInField = BeforeNearestSubstr(sSaveFileNameInField, True, ",", "_")

                sResult = Page.Application("WS").ExportToRtf(sUserID, sDbTable, sSelectedID, sTemplateFile, sNewDocumentName, bCreateDocument, bBatchProcessing, False, sSaveFileNameInField)
            Else
                Page.Session("Message") = "ОШИБКА: Файл-шаблон не найден " & sTemplateFile
            End If
        Else
            Page.Session("Message") = "ОШИБКА: Целевой файл не задан!"
        End If

        Return sResult

    End Function

    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments are resolved before comparing. The base
    ''' gets exactly one trailing separator, so a folder "C:\Docs" does not accept "C:\Docs2\x". An
    ''' empty folder accepts any path, and a path that makes GetFullPath throw gives False.
    ''' </summary>
    Private Shared Function IsPathInFolder(ByVal sPath As String, ByVal sFolder As String) As Boolean
        If sFolder = "" Then Return True
        Try
            Dim sBase As String = System.IO.Path.GetFullPath(sFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
            Dim sFull As String = System.IO.Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The button value has the form "&lt;table&gt;, &lt;where&gt;[, &lt;show sub-tables
    ''' flag&gt;]". The result is stored in Session under keys prefixed with the table name, then
    ''' the browser is sent to Details.aspx.
    ''' </summary>
    Private Function DoOpenDetailsForm(ByVal eventArgument As String)
        On Error Resume Next

        Dim sButtonName As String = ""
        Dim sUdbButtonOption As String = ""
        Dim bShowSubTables As Boolean
        Dim sLastID As String = ""
        Dim sUdbButtonValue As String = ""


        Dim sWhere As String
        Dim sDbTable As String
        Dim sShowSubTables As String
        Dim sIDValue As String = ""

        ParseUdbButtonLine(eventArgument, sButtonName, sUdbButtonOption, sUdbButtonValue, sLastID)

        Dim iCommaPos As Integer

        sDbTable = BeforeComma(sUdbButtonValue, iCommaPos)

        sWhere = Trim(Mid(sUdbButtonValue, iCommaPos + 1))

        ' For "ID=5" the key value is "5", and bShowSubTables keeps its default of False.
        If LikesAny(sWhere, False, "ID=*", "ID =*") Then
            sIDValue = AfterSubstr(sWhere, "=", False, 1, True)
        Else

            If Contains(sWhere, "<ID>") Then
                ' <ID> is replaced by the last ID taken from the button line.
                sWhere = Replace(sWhere, "<ID>", sLastID)
            End If

            ' Example: "<ID>, False" with last ID 7 becomes "7, False", then bShowSubTables is
            ' False and the key value is "7". Without a trailing flag, sub-tables are shown.
            If EndsWithAny(sWhere, ", False", ", True", ", 0", ", 1") Then
                sShowSubTables = Trim(AfterCommaRev(sWhere))
                bShowSubTables = CBoolPS(sShowSubTables)
                sWhere = BeforeCommaRev(sWhere)
            Else

                bShowSubTables = True
            End If
            sIDValue = sWhere
        End If

        ' The return table is this grid's DbTable, saved before Session("DbTable") is switched to
        ' the target table.
        Page.Session("LastTable") = DbTable
        Page.Session("ReturnTable") = DbTable
        Page.Session("DbTable") = sDbTable

        Page.Session(sDbTable & "|KeyField") = "ID"
        Page.Session(sDbTable & "|KeyFieldValue") = sIDValue
        Page.Session(sDbTable & "|ShowSubTables") = bShowSubTables

        ' With endResponse True, processing of the current request ends at the redirect.
        Page.Response.Redirect("Details.aspx?DbTable=" & sDbTable, True)

    End Function
#End Region

#Region " Event Arguments "
    Public Class ReQueryEventArgs
        Inherits EventArgs

        Private _Procedure As String

        Public Sub New(ByVal sProcedure As String)
            ' Building these arguments sets the ru-RU culture on the current thread, which affects
            ' all later formatting and parsing on that thread.
            Dim oCulture As CultureInfo = New CultureInfo("ru-RU")
            Thread.CurrentThread.CurrentCulture = oCulture
            Thread.CurrentThread.CurrentUICulture = oCulture
            _Procedure = sProcedure
        End Sub

        Public ReadOnly Property Procedure() As String
            Get
                Return _Procedure
            End Get
        End Property
    End Class

    Public Delegate Sub ReQueryEventHandler(ByVal sender As Object, ByVal e As MyDataGrid.ReQueryEventArgs)
#End Region
End Class

''' <summary>
''' Renders a one-row table whose first, coloured cell is as wide as the progress percentage.
''' </summary>
<ToolboxData("<{0}:SSProgressBar runat=server></{0}:SSProgressBar>"), DefaultProperty("Value")> _
Public Class SSProgressBar
    Inherits WebControl
#Region " Properties "

    <DefaultValue(0)> _
    Public Property Value() As Integer
        Get
            ' An unset ViewState entry is Nothing, which converts to 0.
            Return ViewState("iValue")
        End Get
        Set(ByVal Value As Integer)
            ViewState("iValue") = Value
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property Max() As Integer
        Get
            Return ViewState("iMax")
        End Get
        Set(ByVal Value As Integer)
            ViewState("iMax") = Value
        End Set
    End Property

    Public Property BarColor() As String
        Get
            Return ViewState("BarColor")
        End Get
        Set(ByVal Value As String)
            ViewState("BarColor") = Value
        End Set
    End Property

#End Region

#Region " Methods "
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

        Dim iProgress As Integer = 1

        If Max > 0 Then
            ' Example: Value 3 and Max 8 give 37.5, which CInt rounds to 38.
            iProgress = CInt(Value * 100 / Max)
            ' At least 1% is kept so the bar cell stays visible; with Max 0 or less it also stays
            ' at 1%.
            If iProgress = 0 Then iProgress = 1
        End If

        Dim sTable As String = "<table " & IIf(CssClass > "", " class=""" & CssClass & """", "")
        ' An unset Width gives an empty string, so the table falls back to 100%.
        sTable += IIf(Width.ToString > "", " width=""" & Width.ToString & """", " width=""100%""")
        sTable += " style=""margin: 5px 0px 0px 0px; border: thin inset Gray;"">"
        sTable += "<tr>"
        ' The bar cell gets the control's ID as its id and name, so client script can find it by
        ' that ID.
        sTable += "<td bgcolor=""" & IIf(BarColor > "", BarColor, "ForestGreen") & """ width=""" & iProgress & "%"" id=""" & Me.ID & """ name=""" & Me.ID & """>&nbsp;</td>"
        sTable += "<td></td>"
        sTable += "</tr>"
        sTable += "</table>"

        output.Write(sTable)

    End Sub

#End Region


End Class
