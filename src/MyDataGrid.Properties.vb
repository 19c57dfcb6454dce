' Holds the state of a DataGrid-based web control and exposes it as properties. Most settings live
' in ViewState so they survive postbacks. Sorting, filters, the caption, sub-tables and the
' selected row are also copied into Session, under keys mostly built from DbTable, so that other
' pages can read them. Filter rows are read from posted form fields named with a prefix derived
' from the control ID, and are saved as pipe-separated fields joined by "~". Filters,
' ActiveFilters and FiltersFromForm all share the cached m_sFilters. Most getters return empty
' defaults when there is no HttpContext, so DbTable should be set before any member whose storage
' key depends on it.
#Region " Options "
Option Explicit On
#End Region

#Region " Imports "
Imports System.Web
Imports System.Web.UI
Imports System.ComponentModel
Imports System.Web.UI.WebControls

Imports PSCommon
#End Region

Partial Public Class MyDataGrid
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.IPostBackEventHandler

    ' Переменные края.

    ' Без подтягивания из View, т.к. до OnLoad не нужен, всегда обновляется в RequestFiltersFromForm().

    ' К подтягиванию из View в property.

    ' Если на сервере, то в OnLoad() подтягиваются из ViewState, используется в AddFilter().
    Private m_sAllowSort As String = "1"

    ' Типа список реквизитов с картинками, существующих в типе (в отличие от Me.PicFields) (чтоб в AddFilter, EditChange были в точности), определяется (и путь проверяется) в OnInit().
    Private m_sPicFieldsExisting As String = ""

    ''' <summary>
    ''' Turns the filter panel and adding filters on by default, then builds the child controls at
    ''' once so that properties which read or write grdMain work right after construction.
    ''' </summary>
    Public Sub New()
        FiltersPanel = True
        AllowAddFilter = True
        Me.EnsureChildControls()
    End Sub

#Region " Events "

    ''' <summary>
    ''' Raises ReQuery with the control itself as sender, not the inner grid. The event args carry
    ''' the name of the step that asked for the requery, such as "SelectedIndexChanged".
    ''' </summary>
    Protected Overloads Sub OnReQuery(e As ReQueryEventArgs)
        RaiseEvent ReQuery(Me, e)
    End Sub

    ''' <summary>
    ''' Runs when a grid row is selected. It saves the row's key to Session as
    ''' "&lt;DbTable&gt;|KeyFieldValue" and raises SelectedIndexChanged for the page. If the grid is
    ''' in edit mode and no edit or add was carried out, it also asks for a requery. Finally it
    ''' stores the row as a "field=value" line.
    ''' </summary>
    Private Sub grdMain_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles grdMain.SelectedIndexChanged
        Dim dt As DataTable
        Dim sTmp, sPair As String

        Dim sKeyFieldValue As String = Me.KeyFieldValue

        sTmp = Me.DbTable

        ' Если не DataBound.
        If Not sKeyFieldValue Is Nothing Then
            ' The key value cached in KeyFieldValue is what gets stored here. Because that cache
            ' is kept for the whole request, the stored key is the first non-empty value read
            ' during the request.
            Page.Session.Item(sTmp & "|KeyFieldValue") = sKeyFieldValue

            RaiseEvent SelectedIndexChanged(grdMain, e)
            If grdMain.EditItemIndex > -1 And Not m_bEditOrAddPerformed Then
                OnReQuery(New ReQueryEventArgs("SelectedIndexChanged"))
            End If
        End If

        ' Only columns with a SortExpression take part, and the expression is used as the field
        ' name. For example, columns "Name" and "Code" give "Name=Box|Code=7".
        dt = Me.GetSourceDataTable()

        sTmp = ""
        Dim iCol As Integer
        Dim sField, sValue As String
        For iCol = 0 To grdMain.Columns.Count - 1
            sField = grdMain.Columns(iCol).SortExpression
            If sField > "" Then
                ' Replacing &nbsp; in GetFieldValue().
                sValue = CStr(MDatasets.GetFieldValue(dt, sField, -1, "", "", True, Nothing, False, False, "", False, "", False, -1))

                sPair = sField & "=" & sValue
                sTmp = CStr(IIf(sTmp > "", sTmp & "|", "") & sPair)
            End If
        Next iCol

        ' This Session key does not include DbTable, so whichever grid was selected last in the
        ' session overwrites it.
        Page.Session.Item("MainTableLine") = sTmp
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property MainGrid As DataGrid
        Get
            Return grdMain
        End Get
    End Property

    ''' <summary>
    ''' At design time there is no HttpContext, so most getters below check this first and return an
    ''' empty default instead of touching Page, Session or the grid's items.
    ''' </summary>
    Public ReadOnly Property IsRuntime() As Boolean
        Get
            ' Development Environment No HttpContext.Current
            IsRuntime = (Me.Context IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property Procedure() As String
        Get
            Return m_sProcedure
        End Get
    End Property

    ' Страница, где GridView со своими методами. Для ReQuery().
    Public Property Tag() As String
        Get
            Return CStr(ViewState("Tag"))
        End Get

        Set(value As String)
            ViewState("Tag") = value
        End Set
    End Property

    <DefaultValue("qdfMain")> _
    Public Property DbTable() As String
        Get
            Return CStr(ViewState("DbTable"))
        End Get

        Set(value As String)
            ViewState("DbTable") = value
        End Set
    End Property

    ''' <summary>
    ''' The getter falls back to grdMain.DataKeyField when nothing is stored. The setter writes to
    ''' both places, so the grid and ViewState stay in step.
    ''' </summary>
    <DefaultValue("ID")> _
    Public Property KeyField() As String
        Get
            Dim sKeyField As String = CStr(ViewState("KeyField"))
            If (sKeyField = "") Then
                sKeyField = grdMain.DataKeyField
            End If
            KeyField = sKeyField
        End Get

        Set(value As String)
            grdMain.DataKeyField = value
            ViewState("KeyField") = value
        End Set
    End Property

    <DefaultValue("")> _
    Public Property BaseDbTable() As String
        Get
            Return CStr(ViewState("BaseDbTable"))
        End Get

        Set(value As String)
            ViewState("BaseDbTable") = value
        End Set
    End Property

    ' To form WHERE when Done.
    <DefaultValue("")> _
    Public ReadOnly Property SelectedKey() As String
        Get
            If Not Me.IsRuntime Then Return ""

            ' Bounds-checks SelectedIndex against the rendered items. The text returned is the raw
            ' cell text, so an empty cell comes back as "&nbsp;", unlike KeyFieldValue, which
            ' strips it.
            If grdMain.Items.Count > 0 And grdMain.SelectedIndex > -1 And grdMain.SelectedIndex < grdMain.Items.Count Then
                Return grdMain.Items.Item(grdMain.SelectedIndex).Cells(Me.KeyFieldIndex).Text
            Else
                Return ""
            End If
        End Get
    End Property

    <DefaultValue(0)> _
    Public ReadOnly Property KeyFieldIndex() As Integer
        Get
            If Not Me.IsRuntime Then Return -1

            ' A key column that cannot be found, or any negative result, is clamped to column 0.
            ' Callers therefore always get a usable index at runtime, though it may point at the
            ' first column.
            KeyFieldIndex = Math.Max(MGrid.GetColumnIndex(grdMain, grdMain.DataKeyField), 0)
        End Get
    End Property

    Public ReadOnly Property KeyFieldValue() As String
        Get
            ' With On Error Resume Next, a failure while reading the selected cell leaves the
            ' cached value as it was instead of throwing.
            On Error Resume Next

            If Not Me.IsRuntime Then Return ""

            ' The value is cached for the rest of the request once it is non-empty, so a later
            ' change of selection in the same request is not picked up. Empty cells render as
            ' "&nbsp;", which is stripped so they read as "".
            If m_sKeyFieldValue = "" Then
                If grdMain.SelectedItem IsNot Nothing Then
                    m_sKeyFieldValue = grdMain.SelectedItem.Cells(Me.KeyFieldIndex).Text
                    m_sKeyFieldValue = Replace(m_sKeyFieldValue, "&nbsp;", "", 1, -1, CompareMethod.Text)
                End If
            End If

            Return m_sKeyFieldValue
        End Get
    End Property

    <DefaultValue(False)> _
    Public Property ChooseMode() As Boolean
        Get
            ' Pattern shared by the Boolean properties: the stored value has " 0" appended, is cut
            ' to 5 characters and trimmed. An unset value gives "0", which is False. True gives
            ' "True 0", cut to "True", which is True. False gives "False", which is False.
            ' Properties that use " 1" default to True instead.
            Return CBool(Trim(Left(CStr(ViewState("ChooseMode") & " 0"), 5)))
        End Get

        Set(value As Boolean)
            ' value = False "" 0 | value = True <Expression>
            ViewState("ChooseMode") = value
        End Set
    End Property

    ' Имена Field-ов, по которым делается Group в DdlGroup.PickUpTableFieldsForList(), пляя для AddFilter, EditChange.
    '10.08.11 Used in PrintInDoc() to fill FieldHeaders of FilterValues by ddlItem.Tag.
    <DefaultValue("")> _
    Public Property LookupsTableField() As String
        Get
            Return CStr(ViewState("LookupsTableField"))
        End Get

        Set(value As String)
            On Error Resume Next

            ViewState("LookupsTableField") = value
        End Set
    End Property

    <DefaultValue("")> _
    Public Property AddNewCssClass() As String
        Get
            Return CStr(ViewState("AddNewCssClass"))
        End Get

        Set(value As String)
            ViewState("AddNewCssClass") = value
        End Set
    End Property

    <DefaultValue("")> _
    Public Property MessageCssClass() As String
        Get
            Return CStr(ViewState("MessageCssClass"))
        End Get

        Set(value As String)
            ViewState("MessageCssClass") = value
        End Set
    End Property

    <DefaultValue("")> _
    Public Property SortedField() As String
        Get
            If Me.IsRuntime Then
                ' With late binding, a missing Session "UserID" compares equal to 0. Anonymous
                ' sessions and sessions without that entry both get no sort.
                If HttpContext.Current.Session("UserID") = 0 Then
                    Return ""
                End If
            Else
                Return ""
            End If

            Dim sSortedField As String = ""
            ' The sort key combines the user id or role, the table and ChooseMode, so the choose
            ' dialog keeps a sort separate from the main grid. Session takes precedence, and the
            ' Settings dictionary is read only when Session holds nothing.
            Dim sKeyForSort As String = MGrid.GetKeyForSort(Me.UserIdOrRole, Me.DbTable, Me.ChooseMode, "")
            If Not Page Is Nothing Then
                sSortedField = CStr(Page.Session(sKeyForSort))
                If (sSortedField = "") Then
                    sSortedField = MDictionary.GetDicItem(Me.Settings, sKeyForSort, "")
                End If
            End If
            Return sSortedField
        End Get

        Set(value As String)
            ' Writes are skipped at design time, for UserID 0, and when DbTable is empty. The
            ' value goes into both Settings and Session, so the getter finds it whichever it
            ' reads.
            If Me.IsRuntime Then
                If HttpContext.Current.Session("UserID") = 0 Then
                    Exit Property
                End If
                If Me.DbTable = "" Then Exit Property
            Else
                Exit Property
            End If

            Dim sKeyForSort As String = MGrid.GetKeyForSort(Me.UserIdOrRole, Me.DbTable, Me.ChooseMode, "")
            Me.Settings(sKeyForSort) = value
            If Not Page Is Nothing Then
                Page.Session(sKeyForSort) = value
            End If
        End Set
    End Property

    <DefaultValue("")> _
    Public Property SumColumns() As String
        Get
            Return CStr(ViewState("SumColumns"))
        End Get
        Set(value As String)
            ViewState("SumColumns") = value
        End Set
    End Property

    <DefaultValue("")> _
    Public Property Totals() As String
        Get
            Return CStr(ViewState("Totals"))
        End Get
        Set(value As String)
            ViewState("Totals") = value
        End Set
    End Property

    <DefaultValue("Таблица")> _
    Public Property TableCaption() As String
        Get
            Return CStr(ViewState("TableCaption"))
        End Get

        Set(value As String)
            ViewState("TableCaption") = value
            ' The Session copy is keyed by DbTable, so DbTable must be set first. Otherwise the
            ' key becomes ".TableCaption".
            HttpContext.Current.Session.Item(Me.DbTable & ".TableCaption") = value
        End Set
    End Property

    Public Property TableDescription() As String
        Get
            Return CStr(ViewState("TableDescription"))
        End Get

        Set(value As String)
            ViewState("TableDescription") = value
        End Set
    End Property

    ' 23.03.09
    Public Property Colorize() As String
        Get
            Return CStr(ViewState("Colorize"))
        End Get

        Set(value As String)
            ViewState("Colorize") = value
        End Set
    End Property

    Public Property TableTypeCaption() As String
        Get
            Return CStr(ViewState("TableTypeCaption"))
        End Get

        Set(value As String)
            ViewState("TableTypeCaption") = value
        End Set
    End Property

    ' Default True.
    <DefaultValue(True)> _
    Public Property RecordCountVisible() As Boolean
        Get
            Return CBool(Trim(Left(CStr(ViewState("RecordCountVisible") & " 1"), 5)))
        End Get

        Set(value As Boolean)
            ViewState("RecordCountVisible") = value
        End Set
    End Property

    <DefaultValue(0)> _
    Public Property RecordCount() As Integer
        Get
            ' The ViewState key is prefixed with AfterCapital of the control ID, so changing the
            ' ID between requests loses the stored count.
            Return CInt(ViewState(MStrings.AfterCapital(Me.ID, True) & "RecordCount"))
        End Get

        Set(value As Integer)
            ViewState(MStrings.AfterCapital(Me.ID, True) & "RecordCount") = value
        End Set
    End Property

    <DefaultValue("всего 0")> _
    Public ReadOnly Property RecordCountText() As String
        Get
            If Not (Me.IsRuntime) Then Return ""

            Dim iRecordCount As Integer = Me.RecordCount
            Dim iRecordsShown As Integer
            Dim sKey As String = ""
            ' Builds text from TOTAL_REC_WORD and the count. A single row whose ID field is empty
            ' is reported as zero records.
            Dim sReturn As String = TOTAL_REC_WORD & " " & iRecordCount
            If iRecordCount = 1 Then
                sKey = CStr(MDatasets.GetFieldValue(Me.DataSourceTable, "ID", -1, "", "", False, Nothing, False, False, "", False, "", False, 0))
                If sKey = "" Then
                    Return TOTAL_REC_WORD & " 0"
                End If
            End If

            ' Shown rows are added only when paging hides some rows. For example, with 25 records
            ' and PageSize 10: page 0 shows 10, and the last page (index 2) shows 25 Mod 10 = 5.
            ' With 20 records the last page gives 0, so no suffix is added there.
            If grdMain.AllowPaging Then
                If grdMain.CurrentPageIndex = grdMain.PageCount - 1 Then
                    iRecordsShown = iRecordCount Mod grdMain.PageSize
                Else
                    If grdMain.CurrentPageIndex > -1 AndAlso grdMain.PageSize < iRecordCount Then
                        iRecordsShown = grdMain.PageSize
                    End If
                End If

                If iRecordsShown > 0 AndAlso iRecordsShown < iRecordCount Then
                    sReturn &= " (" & SHOWN_REC_WORD & " " & iRecordsShown & ")"
                End If
            End If

            Return sReturn
        End Get

    End Property

    '   RecordSelectors
    '   Интерфейс для вывода информации о текущей записи за счет применения Label-ей,
    '   числящихся RecordSelectors-ами текущей таблицы.
    <DefaultValue(True)> _
    Public Property RecordSelectors() As Boolean
        Get
            Return CBool(Trim(Left(CStr(ViewState("RecordSelectors") & " 1"), 5)))
        End Get

        Set(value As Boolean)
            ViewState("RecordSelectors") = value
        End Set
    End Property

    <Category("Appearance"), DefaultValue(False)> _
    Public Property ShowBorder() As Boolean
        Get
            Return CBool(Trim(Left(CStr(ViewState("ShowBorder") & " 0"), 5)))
        End Get
        Set(value As Boolean)
            ViewState("ShowBorder") = value
        End Set
    End Property

    Private ReadOnly Property UserIdOrRole() As String
        Get
            Return CStr(HttpContext.Current.Session("UserIdOrRole"))
        End Get
    End Property

    ' Один Dictionary забирает уже поля таблицы текущего (ой) User или Role.
    Public ReadOnly Property GridColVisible() As String
        Get
            If Not (Me.IsRuntime) Then Return ""

            ' The setting key has the form "<UserIdOrRole>.<DbTable>.GridColVisible", for example
            ' "7.qdfMain.GridColVisible". Different users and roles therefore see different column
            ' sets for the same table.
            Dim sSettingKey As String = UserIdOrRole & "." & Me.DbTable & ".GridColVisible"
            Return MDictionary.GetDicItem(Me.Settings, sSettingKey, "")
        End Get
    End Property

    Public ReadOnly Property Merge() As String
        Get
            If Not (Me.IsRuntime) Then Return ""

            Dim sSettingKey As String = UserIdOrRole & "." & Me.DbTable & ".GridColMerge"
            Dim sGridColMerge As String
            sGridColMerge = MDictionary.GetDicItem(Me.Settings, sSettingKey, "")
            ' The stored merge list is trimmed and passed to EnumByFullString with a space
            ' separator before it is returned.
            sGridColMerge = MStrings.EnumByFullString(Trim(sGridColMerge), " ", True, "")
            Return sGridColMerge
        End Get
    End Property

    ' Поля в строку из GridColVisible.Settings.
    ' Where: Search.AddFilter() (433*).
    Public ReadOnly Property SelectedFields() As String
        Get
            If Not (Me.IsRuntime) Then Return ""

            ' Reuses GridColVisible, so the same per-user setting drives both the visible columns
            ' and this comma-separated field list.
            Return MStrings.EnumByFullString(GridColVisible, ", ", True, "")
        End Get
    End Property

    Public ReadOnly Property GroupPanelText() As String
        Get
            If Not (Me.IsRuntime) Then Return ""

            Dim sTmp As String = ""
            ' Reads the posted group drop-down, named "ddl" plus the ID prefix plus "Group". If
            ' that field was not posted, the result is "" rather than Nothing.
            sTmp = Page.Request.Form("ddl" & MStrings.AfterCapital(Me.ID, True) & "Group")
            GroupPanelText = CStr(IIf(sTmp Is Nothing, "", sTmp))
        End Get
    End Property

    ' Property-для ActiveFilters
    ' Вспомогательный массив с разбивкой IDs по Branch-ам, a ActiveFilters - в строку, взяв массив filters.
    ' Method have to call this Property.
    ' (Page: In CreateChildControls() to Visible-и,
    ' Display in PageHeader & btnAddFilter.Enabled - 424, HideColumnOrAddFilter(), 04.03.07.)

    <DefaultValue(False)> _
    Public Property AllowAddFilter() As Boolean
        Get
            Return CBool(Trim(Left(CStr(ViewState("AllowAddFilter") & " 0"), 5)))
        End Get

        Set(value As Boolean)
            ViewState("AllowAddFilter") = value
        End Set
    End Property

    <DefaultValue(1)> _
    Public Property FiltersCount() As Integer
        Get
            If Not (Me.IsRuntime) Then Return 0

            ' Seeds ViewState with 1 on first read, so an unset count means one filter row. Val
            ' turns a non-numeric stored value into 0.
            If ViewState("FiltersCount") Is Nothing Then ViewState("FiltersCount") = 1
            Return CInt(Val(ViewState("FiltersCount")))
        End Get

        Set(value As Integer)
            ViewState("FiltersCount") = value
        End Set
    End Property

    ' Filters отдельно идут в ViewState для возможности последующей обработки в Page.
    Public ReadOnly Property ActiveFilters() As String
        Get
            ' Replaces the shared m_sFilters cache with only the active rows. A later read of
            ' Filters in the same request returns this reduced list.
            m_sFilters = RequestFiltersFromForm(True)
            Return m_sFilters
        End Get
    End Property

    ' Not ViewState()
    Public ReadOnly Property FiltersFromForm() As String
        Get
            ' Reads every filter row again, active or not, and overwrites the shared cache. This
            ' read may also save the rows to Session (see RequestFiltersFromForm).
            m_sFilters = RequestFiltersFromForm()
            Return m_sFilters
        End Get
    End Property

    ' From some ViewState() to Web.Search.RequestFilter() mostly.
    Public Property Filters() As String
        Get
            ' The first read in a request reads the posted filter rows. If none are found, it
            ' falls back to the filters saved in Session. Later reads return the cached value.
            If m_sFilters Is Nothing Then
                m_sFilters = RequestFiltersFromForm()
                If m_sFilters = "" Then
                    m_sFilters = CStr(Page.Session(FiltersSessionKey))
                End If
            End If

            Return m_sFilters
        End Get

        Set(value As String)
            m_sFilters = value
            ' Also persists to session under FiltersSessionKey so the value outlives the page.
            Page.Session(FiltersSessionKey) = m_sFilters
        End Set
    End Property

    ' The session key of this grid's filters: the choose dialog keeps its own, as RenderFilters reads them.
    Private ReadOnly Property FiltersSessionKey() As String
        Get
            ' For example, DbTable "qdfMain" gives "qdfMain.Filters", or
            ' "ChooseMode.5.qdfMain.Filters" in choose mode for UserId 5.
            If ChooseMode Then Return "ChooseMode." & Page.Session("UserId") & "." & DbTable & ".Filters"
            Return DbTable & ".Filters"
        End Get
    End Property

    <DefaultValue(False)> _
    Public Property FiltersPanel() As Boolean
        Get
            Return CBool(Trim(Left(CStr(ViewState("FiltersPanel") & " 0"), 5)))
        End Get

        Set(value As Boolean)
            ViewState("FiltersPanel") = value
        End Set
    End Property

    ' Where: HideColumn().
    Public Property LeftPanelFilters() As String
        Get
            Return CStr(ViewState("LeftPanelFilters"))
        End Get

        Set(value As String)
            ViewState("LeftPanelFilters") = value

            ' A value that starts with "1|" and contains "Date", such as "1|OrderDate", hides the
            ' filter panel and the record count. Setting a different value later does not turn
            ' them back on.
            If value Like "1|*" AndAlso value Like "*Date*" Then
                Me.FiltersPanel = False
                Me.RecordCountVisible = False
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Builds the filter string from posted form fields. Each row is numbered from 1 to
    ''' m_iFiltersCount, and its fields are named with the ID prefix plus the row number. For prefix
    ''' P, row 2 reads chkPTurnOn2, ddlPConj2, ddlPField2, ddlPOp2 and txtPFind2.
    ''' </summary>
    Private Function RequestFiltersFromForm(Optional ByVal bOnlyActive As Boolean = False) As String
        If Not (Me.IsRuntime) Then Return ""

        '   Me.Filters propety.
        ' String - concatenation of all Filters.
        '   HideColumn() (618, 619*).

        Dim sActive As String
        Dim sConj As String, sField As String, sComment As String, sOp As String, sFind As String, sType As String
        Dim sAttr As String, sFilter As String

        Dim iCurr As Integer
        Dim sCustomField As String, sCustomOp As String, sCustomFind As String
        Dim sFilters As String = ""
        For iCurr = 1 To m_iFiltersCount
            sActive = ""
            sConj = ""
            sComment = ""
            sField = ""
            sOp = ""
            sFind = ""
            sAttr = ""
            sFilter = ""

            ' A checked checkbox posts "on", and an unchecked one posts nothing, so any value
            ' other than "on" counts as inactive ("0").
            sActive = CStr(IIf(Page.Request.Form("chk" & MStrings.AfterCapital(Me.ID, True) & "TurnOn" & iCurr) = "on", "1", "0"))

            ' Delete in RequestFilterFromForm() & PickUp it from panel.

            ' bOnlyActive not True only on Event like btnAddFilter.Click() & I didn't c. Go on form then!
            If sActive = "1" Or Not bOnlyActive Then
                ' The conjunction is passed through MNumbers.GetValid with "AND" as its fallback
                ' argument.
                sConj = MNumbers.GetValid(Page.Request.Form("ddl" & MStrings.AfterCapital(Me.ID, True) & "Conj" & iCurr), "AND", False)
                sField = Page.Request.Form("ddl" & MStrings.AfterCapital(Me.ID, True) & "Field" & iCurr)
                sOp = Page.Request.Form("ddl" & MStrings.AfterCapital(Me.ID, True) & "Op" & iCurr)
                sFind = Page.Request.Form("txt" & MStrings.AfterCapital(Me.ID, True) & "Find" & iCurr)

                '11.04.07 Don't add filter if no field AND no value yet because of changes in ActiveFilters display in PageHeader & RowSearch.

                If sField > "" Or (sField = "" And sOp = "" And sFind = "") And m_sProcedure = "AddFilter" Then
                    ' Each row becomes "active|conj|comment|field|op|find|attr", with comment and
                    ' attr always empty here. An example is "1|AND||Name|=|Box|", and rows are
                    ' joined by "~".
                    sFilter = sActive & "|" & sConj & "|" & _
                     sComment & "|" & _
                     sField & "|" & sOp & "|" & sFind & "|" & sAttr

                    ' Often page may have none and we pass nothing here, so no error msg.
                    sFilters = CStr(IIf(sFilters > "", sFilters & "~", "") & sFilter)
                End If
            End If
        Next iCurr

        ' Not called on Load.
        If bOnlyActive = False Then
            ' Session is written only for full reads outside the Load procedure of a form that holds
            ' filter rows, so ActiveFilters and a form without them never overwrite the saved filters.
            If Not m_sProcedure = "Load" And Page.Request.Form("txt" & MStrings.AfterCapital(Me.ID, True) & "Find1") IsNot Nothing Then
                ' The Find1 box shows that the posted form actually contains filter rows.
                Page.Session.Item(FiltersSessionKey) = sFilters
            End If
        End If

        Return sFilters
    End Function

    Public Property SQL() As String
        Get
            ' The ViewState key includes DbTable, so changing DbTable after setting SQL makes the
            ' getter return the value stored under the new table name.
            Return CStr(ViewState(Me.DbTable & "_SQL"))
        End Get

        Set(value As String)
            ViewState(Me.DbTable & "_SQL") = value
        End Set
    End Property

    Public Property WHERE() As String
        Get
            Return CStr(ViewState("WHERE"))
        End Get

        Set(value As String)
            ViewState("WHERE") = value
        End Set
    End Property

#Region "Grid - ПОСТАНОВКА ДАННЫХ"

    ''' <summary>
    ''' Per-column colour lists are kept as plain strings in ViewState. How they are split and
    ''' applied is left to the code that renders the grid.
    ''' </summary>
    Public Property GridColBackColors() As String
        Get
            Return CStr(ViewState("GridColBackColors"))
        End Get

        Set(value As String)
            ViewState("GridColBackColors") = value
        End Set
    End Property


    Public Property GridColForeColors() As String
        Get
            Return CStr(ViewState("GridColForeColors"))
        End Get

        Set(value As String)
            ViewState("GridColForeColors") = value
        End Set
    End Property

#End Region

    <DefaultValue("")> _
     Public Property AddedRecordKey() As String
        Get
            Return CStr(ViewState("AddedRecordKey"))
        End Get

        Set(value As String)
            ViewState("AddedRecordKey") = value
        End Set
    End Property

#Region " HorizontalScrollBar "
    <DefaultValue(False)> _
    Public Property HorizontalScrollBar() As Boolean
        Get
            ' The ViewState key here is "bHorizontalScrollBar", which differs from the property
            ' name, so any code reading ViewState directly must use that key.
            Return CBool(Trim(Left(CStr(ViewState("bHorizontalScrollBar") & " 0"), 5)))
        End Get

        Set(value As Boolean)
            ViewState("bHorizontalScrollBar") = value
        End Set
    End Property

    Public Property HorizontalScrollBarHeight() As Integer
        Get
            ' The height is stored as a string and read back with Val, so an unset or non-numeric
            ' value gives 0.
            Return CInt(Val(ViewState("HorizontalScrollBarHeight")))
        End Get

        Set(value As Integer)
            ViewState("HorizontalScrollBarHeight") = value.ToString
        End Set
    End Property
#End Region

#Region " Datasets & Data "
    Public ReadOnly Property DataSourceTable() As DataTable
        Get
            ' The grid's DataSource must be a DataView, whose DataSet is used, or a DataSet; any
            ' other type fails the DirectCast. A DataView not attached to a DataSet yields
            ' Nothing.
            If Not (Me.IsRuntime) Then Return Nothing

            Dim ds As DataSet = Nothing
            If Not grdMain.DataSource Is Nothing Then
                If grdMain.DataSource.GetType().Name = "DataView" Then
                    ds = DirectCast(grdMain.DataSource, DataView).Table.DataSet
                Else
                    ds = DirectCast(grdMain.DataSource, DataSet)
                End If
            End If

            If ds Is Nothing Then Return Nothing

            ' If DataMember is set, the table is matched by that name. Otherwise the table named
            ' DbTable is returned, which is Nothing when the set has no such table.
            If grdMain.DataMember > "" Then
                For Each dt As DataTable In ds.Tables
                    If dt.TableName = grdMain.DataMember Then
                        Return dt
                    End If
                Next
            Else
                If ds.Tables.Count > 0 Then
                    Return ds.Tables(Me.DbTable)
                End If
            End If

            Return Nothing
        End Get
    End Property

    ' Passing grdMain property.
    ' Web.MuchPickUp.Show().
    ' EditorSave().
    Default Public ReadOnly Property ColumnText(sIndexOrField As String) As String
        Get
            If Not (Me.IsRuntime) Then Return ""

            Dim iCol As Integer
            ' A numeric string is treated as a column index, and anything else as a field name
            ' looked up in the grid. The cell text is then read through MGrid.GetCellText.
            If IsNumeric(sIndexOrField) Then
                iCol = CInt(sIndexOrField)
            Else
                iCol = MGrid.GetColumnIndex(grdMain, sIndexOrField)
            End If

            Return MGrid.GetCellText(grdMain, iCol, -1)
        End Get
    End Property

    ' One or delimited (New - "Path|DbTable").
    Public Property SubTables() As String
        Get
            Return CStr(ViewState("SubTables"))
        End Get

        Set(value As String)
            ViewState("SubTables") = value
            ' Also saved to Session under "<DbTable>.SubTables", so DbTable must be set first.
            Page.Session(Me.DbTable & ".SubTables") = value
        End Set
    End Property
#End Region

#Region " MyColumns "
    ''' <summary>
    ''' <para> Работа с Me.grd (в ячеечном, Text-ном представлении).</para>
    ''' <para> имеет смысл в DataBound GridView.EditorSave().</para>
    ''' </summary>
    Public ReadOnly Property MyColumns(sIndexOrField As String) As DataGridColumn
        Get
            ' With On Error Resume Next, an index out of range makes the failing assignment be
            ' skipped, and the property returns Nothing instead of throwing. An empty name or an
            ' unknown field also returns Nothing.
            On Error Resume Next

            ' No Runtime - No Errors.
            If Not (Me.IsRuntime) Then Return Nothing

            ' DataGridColumn for DataGrid.
            Dim oColumn As DataGridColumn = Nothing

            Dim iCol As Integer
            If IsNumeric(sIndexOrField) Then
                oColumn = grdMain.Columns(CInt(sIndexOrField))
                Return oColumn
            Else
                If sIndexOrField > "" Then
                    iCol = MGrid.GetColumnIndex(grdMain, sIndexOrField)
                    If iCol > -1 Then
                        oColumn = grdMain.Columns(iCol)
                        Return oColumn
                    Else
                        oColumn = Nothing
                    End If
                End If
            End If

            Return oColumn
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Per-user settings dictionary kept in ViewState. SortedField, GridColVisible and Merge look
    ''' up keys in it, and the SortedField setter writes into it. At design time the getter returns
    ''' Nothing.
    ''' </summary>
    Public Property Settings() As Dictionary(Of String, String)
        Get
            If Not (Me.IsRuntime) Then Return Nothing
            Return DirectCast(ViewState("Settings"), Dictionary(Of String, String))
        End Get

        Set(value As Dictionary(Of String, String))
            ViewState("Settings") = value
        End Set
    End Property

End Class
