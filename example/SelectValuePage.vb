''' <summary>
''' The picker that a lookup editor's "..." button opens: the grid in choose mode for the table in the page's
''' address. A double click on a row returns the value of the column of the field asked for (Field=).
''' </summary>
Public Class SelectValuePage
    Inherits GridPage

    Protected hidTag As HtmlInputHidden

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        ' The grid's TrDblClick reads the returned column's index (the row selector being cell 0) from hidTag.
        Dim iColumn As Integer = 0
        For i As Integer = 0 To Grid1.MainGrid.Columns.Count - 1
            If Grid1.MainGrid.Columns(i).SortExpression = Request.QueryString("Field") Then iColumn = i
        Next
        hidTag.Value = "LookupsTableFieldIndex:" & iColumn
    End Sub

End Class
