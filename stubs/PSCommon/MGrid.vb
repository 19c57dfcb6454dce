' Stand-in for the maker's helper library PSCommon (module MGrid): only the members DalnoTix calls.

' Column and cell helpers for a System.Web.UI.WebControls.DataGrid. Field names compare ignoring
' case; a cell whose text is "&nbsp;" (what the grid shows for an empty value) reads as "".
Public Module MGrid

    ''' <summary>The field a grid column shows: DataField of a BoundColumn, DataTextField of a
    ''' HyperLinkColumn, else its SortExpression, else its HeaderText.</summary>
    Public Function GetColumnName(oColumn As DataGridColumn) As String
        Dim sName As String = ""
        If oColumn Is Nothing Then Return ""
        If TypeOf oColumn Is BoundColumn Then
            sName = CType(oColumn, BoundColumn).DataField
        ElseIf TypeOf oColumn Is HyperLinkColumn Then
            sName = CType(oColumn, HyperLinkColumn).DataTextField
        End If
        If sName = "" Then sName = oColumn.SortExpression
        If sName = "" Then sName = oColumn.HeaderText
        Return sName
    End Function

    ''' <summary>Index of the first column whose SortExpression, DataField (BoundColumn) or
    ''' DataTextField (HyperLinkColumn) is sField; -1 when there is none or sField is empty.</summary>
    Public Function GetColumnIndex(grid As DataGrid, sField As String) As Integer
        Dim i As Integer
        Dim oColumn As DataGridColumn
        Dim sData As String

        If grid Is Nothing OrElse Trim(sField) = "" Then Return -1
        For i = 0 To grid.Columns.Count - 1
            oColumn = grid.Columns(i)
            sData = ""
            If TypeOf oColumn Is BoundColumn Then
                sData = CType(oColumn, BoundColumn).DataField
            ElseIf TypeOf oColumn Is HyperLinkColumn Then
                sData = CType(oColumn, HyperLinkColumn).DataTextField
            End If
            If String.Equals(oColumn.SortExpression, sField, StringComparison.OrdinalIgnoreCase) Or
               String.Equals(sData, sField, StringComparison.OrdinalIgnoreCase) Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>Indexes of the columns named in sFields (names joined by sDelim), joined by sDelim
    ''' in the order named; names with no column are skipped. "Name Code" with " " may give "1 3".</summary>
    Public Function GetFieldIndexes(grid As DataGrid, sFields As String, sDelim As String) As String
        Dim sResult As String = ""
        Dim iCol As Integer
        If Trim(sFields) = "" Then Return ""
        For Each sField As String In Split(sFields, sDelim)
            iCol = GetColumnIndex(grid, Trim(sField))
            If iCol > -1 Then sResult &= IIf(sResult > "", sDelim, "") & CStr(iCol)
        Next
        Return sResult
    End Function

    ''' <summary>Index of the first visible column that is not a ButtonColumn or EditCommandColumn
    ''' (the row selector and command columns); else the first visible column; else 0.</summary>
    Public Function GetFirstVisibleColIndex(grid As DataGrid) As Integer
        Dim i As Integer
        For i = 0 To grid.Columns.Count - 1
            If grid.Columns(i).Visible AndAlso Not (TypeOf grid.Columns(i) Is ButtonColumn Or
                                                    TypeOf grid.Columns(i) Is EditCommandColumn) Then
                Return i
            End If
        Next
        For i = 0 To grid.Columns.Count - 1
            If grid.Columns(i).Visible Then Return i
        Next
        Return 0
    End Function

    ' Text of the first control in oParent (searched depth first) that shows some text.
    Private Function GrControlText(oParent As Control) As String
        Dim sText As String
        For Each oControl As Control In oParent.Controls
            sText = ""
            If TypeOf oControl Is LinkButton Then
                sText = CType(oControl, LinkButton).Text
            ElseIf TypeOf oControl Is HyperLink Then
                sText = CType(oControl, HyperLink).Text
            ElseIf TypeOf oControl Is CheckBox Then
                sText = CStr(CType(oControl, CheckBox).Checked)
            ElseIf TypeOf oControl Is ITextControl Then
                sText = CType(oControl, ITextControl).Text
            End If
            If Trim(sText) = "" And oControl.HasControls() Then sText = GrControlText(oControl)
            If Trim(sText) > "" And Trim(sText) <> "&nbsp;" Then Return Trim(sText)
        Next
        Return ""
    End Function

    ''' <summary>Value shown in a grid cell: its Text, or for a cell holding controls (template,
    ''' link, hyperlink columns) the text of its first LinkButton, HyperLink, Label, Literal,
    ''' TextBox or CheckBox (True/False). "&amp;nbsp;" reads as "".</summary>
    Public Function GetCellValue(grid As DataGrid, oCell As TableCell) As String
        Dim sText As String
        If oCell Is Nothing Then Return ""
        sText = oCell.Text
        If Trim(sText) = "" And oCell.HasControls() Then sText = GrControlText(oCell)
        If Trim(sText) = "&nbsp;" Then sText = ""
        Return sText
    End Function

    ''' <summary>Text of the cell in column iCol of item iRow (-1: the selected item); "" when the
    ''' item or the cell does not exist.</summary>
    Public Function GetCellText(grid As DataGrid, iCol As Integer, iRow As Integer) As String
        Dim oItem As DataGridItem
        If grid Is Nothing Then Return ""
        If iRow = -1 Then iRow = grid.SelectedIndex
        If iRow < 0 Or iRow >= grid.Items.Count Then Return ""
        oItem = grid.Items(iRow)
        If iCol < 0 Or iCol >= oItem.Cells.Count Then Return ""
        Return GetCellValue(grid, oItem.Cells(iCol))
    End Function

    ''' <summary>
    ''' Session/settings key under which a grid's sort is kept, per user (or role) and table:
    ''' "&lt;user&gt;.&lt;table&gt;.SortedField"; the choose (picker) mode keeps its own,
    ''' "ChooseMode.&lt;user&gt;.&lt;table&gt;.SortedField". A grid ID, when given, goes before
    ''' "SortedField" so two grids on one table sort apart.
    ''' </summary>
    Public Function GetKeyForSort(sUserIdOrRole As String, sDbTable As String, bChooseMode As Boolean,
                                  sGridID As String) As String
        Dim sKey As String = sUserIdOrRole & "." & sDbTable & "."
        If sGridID > "" Then sKey &= sGridID & "."
        sKey &= "SortedField"
        If bChooseMode Then sKey = "ChooseMode." & sKey
        Return sKey
    End Function

End Module
