' Stand-in for the maker's helper library PSCommon (module MColorize): only the members DalnoTix calls.

' Colorize rules (the "<table>.Colorize" setting): rules joined by "~", each
'     <Field>|<operator>|<value>|<colour>
' operator: =  <>  >  <  >=  <=  Contains ; colour: an HTML colour name or "#RRGGBB" ("RRGGBB" too).
' Example: "Status|=|Closed|LightGray~Amount|>|1000|#FFE0E0~Name|Contains|test|Yellow".
' A data row whose cell for Field matches gets that background colour; the first matching rule
' wins. The cell is read as displayed ("&nbsp;" as ""); both sides numeric: compared as numbers,
' else as text ignoring case. A rule naming a field the grid does not show is skipped.
Public Module MColorize

    ''' <summary>
    ''' Colours the data row being bound (e.Item) by the rules in sColorize (format above).
    ''' sFieldsLine gives each field's cell: "field|type|colIndex|caption" entries joined by "~".
    ''' </summary>
    Public Sub DoColorize(sColorize As String, sFieldsLine As String, e As DataGridItemEventArgs)
        Dim a_sRule As String()
        Dim a_sEntry As String()
        Dim iCell As Integer
        Dim sCell As String

        If Trim(sColorize) = "" Or e Is Nothing Then Exit Sub
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem, ListItemType.SelectedItem, ListItemType.EditItem
            Case Else
                Exit Sub
        End Select

        For Each sRule As String In Split(sColorize, "~")
            a_sRule = Split(sRule, "|")
            If UBound(a_sRule) < 3 Then Continue For

            ' The field's cell index from the fields line.
            iCell = -1
            For Each sEntry As String In Split(CStr(sFieldsLine), "~")
                a_sEntry = Split(sEntry, "|")
                If UBound(a_sEntry) >= 2 AndAlso String.Equals(a_sEntry(0), Trim(a_sRule(0)), StringComparison.OrdinalIgnoreCase) Then
                    iCell = Val(a_sEntry(2))
                    Exit For
                End If
            Next
            If iCell < 0 Or iCell >= e.Item.Cells.Count Then Continue For

            sCell = Trim(e.Item.Cells(iCell).Text)
            If sCell = "&nbsp;" Then sCell = ""
            If CzMatches(sCell, Trim(a_sRule(1)), a_sRule(2)) Then
                Try
                    e.Item.BackColor = CzColor(Trim(a_sRule(3)))
                    Exit Sub
                Catch ex As Exception
                    ' An unknown colour name: the rule is skipped.
                End Try
            End If
        Next
    End Sub

    ' True when sCell (operator sOp) sValue holds.
    Private Function CzMatches(sCell As String, sOp As String, sValue As String) As Boolean
        Dim iCompare As Integer
        If sOp.Equals("Contains", StringComparison.OrdinalIgnoreCase) Then
            Return sCell.IndexOf(sValue, StringComparison.OrdinalIgnoreCase) >= 0
        End If
        If IsNumeric(sCell) And IsNumeric(sValue) Then
            iCompare = CDbl(sCell).CompareTo(CDbl(sValue))
        Else
            iCompare = String.Compare(sCell, sValue, StringComparison.OrdinalIgnoreCase)
        End If
        Select Case sOp
            Case "=", "==" : Return iCompare = 0
            Case "<>", "!=" : Return iCompare <> 0
            Case ">" : Return iCompare > 0
            Case "<" : Return iCompare < 0
            Case ">=" : Return iCompare >= 0
            Case "<=" : Return iCompare <= 0
        End Select
        Return False
    End Function

    ' An HTML colour name or "#RRGGBB"; six hex digits without "#" are taken as well.
    Private Function CzColor(sColour As String) As System.Drawing.Color
        If sColour Like "[0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f]" Then sColour = "#" & sColour
        Return System.Drawing.ColorTranslator.FromHtml(sColour)
    End Function

End Module
