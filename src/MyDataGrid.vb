' Declares the state of a web control that hosts a DataGrid and a Calendar as event-wired
' children, plus an array of list boxes, captions, sort-arrow markup, operation flags, filter and
' totals strings, and two events for re-querying and selection changes.
Imports PSCommon

<System.Web.UI.ToolboxData("<{0}:MyDataGrid runat=server></{0}:MyDataGrid>")> _
Partial Public Class MyDataGrid
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.IPostBackEventHandler

    ''' <summary>
    ''' WithEvents lets methods bind to this grid's events through Handles clauses.
    ''' </summary>
    Private WithEvents grdMain As System.Web.UI.WebControls.DataGrid
    Private WithEvents monLeftPanelCalendar As System.Web.UI.WebControls.Calendar
    ''' <summary>
    ''' No initializer, so the array is Nothing until assigned, and indexing it before then throws.
    ''' </summary>
    Private lstLeftPanelFilters As System.Web.UI.WebControls.ListBox()

#Region "CONSTs"
    Private Const TOTAL_REC_WORD As String = "всего"
    Private Const SHOWN_REC_WORD As String = "показано"
    Private Const TOTAL_WORD As String = "∑"
    Private Const ADD_FILTER_WORD As String = "Добавить фильтр"
    Private Const FILTERS_WORD As String = "Фильтры:"
    Private Const DELETE_FILTER_WORD As String = "Удалить"
    Private Const CHOOSE_FIELDS_WORD As String = "Выбрать поля"
    Private Const APPLY_FILTERS_WORD As String = "ОБНОВИТЬ"
    Private Const DELETE_CONFIRM As String = "Удалить текущую запись?"
    Private Const DUPLICATE_CONFIRM As String = "Дублировать текущую запись?"
    Private Const NOROWS_MESSAGE As String = "Нет записей"
    ''' <summary>
    ''' Doubled quotes escape quotes inside the VB string, and the relative image path resolves
    ''' against the requesting page's URL.
    ''' </summary>
    Private Const m_cSortSignASC As String = "<img src=""Images/SortAsc.gif"" alt="""" border=""0"" style=""margin:2px;"">"
    Private Const m_cSortSignDES As String = "<img src=""Images/SortDes.gif"" alt="""" border=""0"" style=""margin:2px;"">"
#End Region

#Region "Fields"
    ''' <summary>
    ''' These flags start False for each new control instance.
    ''' </summary>
    Private m_bSortPerformed As Boolean
    Private m_bEditOrAddPerformed As Boolean
    Private m_bUpdatePerformed As Boolean
    Private m_bDeletePerformed As Boolean
    Private m_sFilters As String
    Private m_iFiltersCount As Integer
    ''' <summary>
    ''' Both arrays stay Nothing until assigned.
    ''' </summary>
    Private m_a_sSumColumns As String()
    Private m_a_sSumColumnIndexes As String()
    Private m_sProcedure As String
    Private m_sKeyFieldValue As String
    Private m_sSubTableSort As String
    Private m_sFieldsLine As String
    Private m_sTotalsLine As String
    Private m_sTotalsFields As String
    Private m_bInvisibleID As Boolean
    Private m_bLeftPanelCalendar As Boolean
    Private m_sToolbarFullString As String
#End Region

    Public Event ReQuery As ReQueryEventHandler

    ''' <summary>
    ''' Uses the standard EventHandler signature of sender and EventArgs.
    ''' </summary>
    Public Event SelectedIndexChanged As EventHandler

End Class
