' Stand-in for the maker's helper library PSCommon (module MMisc): only the members DalnoTix calls.

' Small helpers of the field editors and the grid.
Public Module MMisc

    ''' <summary>Whether a field with lookups from a table (or a SELECT query) gets the "..."
    ''' picker button, which opens the picker page, rather than a drop-down: it does whenever a
    ''' table or query is named; no name, no button.</summary>
    Public Function ChooseButtonOrDropDownLogic(ByVal sLookupsTable As String) As Boolean
        Return Trim(sLookupsTable) > ""
    End Function

    ''' <summary>Swaps the values of the two variables.</summary>
    Public Sub ExchangeValues(ByRef vFirst As Object, ByRef vSecond As Object)
        Dim vTemp As Object = vFirst
        vFirst = vSecond
        vSecond = vTemp
    End Sub

    ''' <summary>The caption of the grid column that shows sField: its header text without the
    ''' sort sign image. oGrid is the grid control (its MainGrid is the inner DataGrid) or a
    ''' DataGrid. The field name itself when no column shows it.</summary>
    Public Function GetFieldCaption(ByVal oGrid As Object, ByVal sField As String) As String
        Dim grd As DataGrid = TryCast(oGrid, DataGrid)
        Try
            If grd Is Nothing AndAlso oGrid IsNot Nothing Then grd = oGrid.MainGrid
        Catch
            grd = Nothing
        End Try
        Dim iCol As Integer = MGrid.GetColumnIndex(grd, sField)
        If iCol < 0 Then Return sField
        Dim sCaption As String = Regex.Replace(grd.Columns(iCol).HeaderText, "\s*<img[^>]*>\s*$", "", RegexOptions.IgnoreCase)
        Return IIf(Trim(sCaption) > "", Trim(sCaption), sField)
    End Function

End Module
