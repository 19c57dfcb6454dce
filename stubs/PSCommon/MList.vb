' Stand-in for the maker's helper library PSCommon (module MList): only the members DalnoTix calls.

' Filling list controls (drop-downs, list boxes, check lists) from a lookups string and reading or
' setting their checked items. A lookups string holds items joined by a delimiter ("~" by
' default); an item "value|text" gives value and text, an item without "|" is both.
Public Module MList

    ''' <summary>Fills the list from the lookups string sFullString, items split by sDelim and
    ''' each item's value and text by sPairDelim. bClear empties the list first; bSort orders the
    ''' items by text; bAddEmptyItem puts a blank first item into a drop-down or list box (so an
    ''' empty value can be shown and chosen), never into a check or radio list. Returns the
    ''' number of items taken from the string.</summary>
    Public Function FillComboByFullString(ByVal oList As ListControl, ByVal sFullString As String,
                                          Optional ByVal sDelim As String = "~",
                                          Optional ByVal sPairDelim As String = "|",
                                          Optional ByVal bClear As Boolean = True,
                                          Optional ByVal bSort As Boolean = False,
                                          Optional ByVal bAddEmptyItem As Boolean = True) As Integer
        If oList Is Nothing Then Return 0
        ' A refill keeps the chosen item where it is still offered.
        Dim sSelected As String = If(oList.SelectedItem Is Nothing, "", oList.SelectedValue)
        If bClear Then oList.Items.Clear()

        Dim lstItems As New List(Of ListItem)
        If sFullString > "" Then
            For Each sItem As String In Split(sFullString, sDelim)
                If Trim(sItem) = "" Then Continue For
                Dim iPos As Integer = InStr(sItem, sPairDelim)
                If iPos > 0 Then
                    lstItems.Add(New ListItem(Trim(Mid(sItem, iPos + Len(sPairDelim))), Trim(Left(sItem, iPos - 1))))
                Else
                    lstItems.Add(New ListItem(Trim(sItem), Trim(sItem)))
                End If
            Next
        End If
        If bSort Then
            lstItems.Sort(Function(a As ListItem, b As ListItem) String.Compare(a.Text, b.Text, StringComparison.CurrentCultureIgnoreCase))
        End If

        If bAddEmptyItem AndAlso (TypeOf oList Is DropDownList OrElse TypeOf oList Is ListBox) AndAlso
           oList.Items.FindByValue("") Is Nothing Then
            oList.Items.Add(New ListItem("", ""))
        End If
        For Each oItem As ListItem In lstItems
            oList.Items.Add(oItem)
        Next
        If bClear AndAlso sSelected > "" AndAlso oList.Items.FindByValue(sSelected) IsNot Nothing Then oList.Items.FindByValue(sSelected).Selected = True
        Return lstItems.Count
    End Function

    ''' <summary>The values of the selected (checked) items joined by sDelim; "" when none is
    ''' selected.</summary>
    Public Function GetChecked(ByVal oList As ListControl, ByVal sDelim As String) As String
        Dim sRes As String = ""
        If oList Is Nothing Then Return ""
        For Each oItem As ListItem In oList.Items
            If oItem.Selected Then sRes = IIf(sRes > "", sRes & sDelim, "") & oItem.Value
        Next
        Return sRes
    End Function

    ''' <summary>Checks the items whose value occurs in sValues as a whole item (sValues being
    ''' item values joined by any delimiter) and unchecks the others. A whole item is not part of
    ''' a longer letter/digit run, and longer values are matched first, so "10" in "10,2" does
    ''' not also check "1".</summary>
    Public Sub SetChecked(ByVal oList As ListControl, ByVal sValues As String)
        If oList Is Nothing Then Return
        If sValues Is Nothing Then sValues = ""
        Dim abUsed(sValues.Length) As Boolean
        Dim lstItems As New List(Of ListItem)
        For Each oItem As ListItem In oList.Items
            lstItems.Add(oItem)
        Next
        lstItems.Sort(Function(a As ListItem, b As ListItem) b.Value.Length.CompareTo(a.Value.Length))

        For Each oItem As ListItem In lstItems
            Dim sValue As String = oItem.Value
            Dim bFound As Boolean = False
            Dim iPos As Integer = IIf(sValue = "", -1, sValues.IndexOf(sValue, StringComparison.Ordinal))
            Do While iPos >= 0 AndAlso Not bFound
                Dim iEnd As Integer = iPos + sValue.Length
                bFound = (iPos = 0 OrElse Not Char.IsLetterOrDigit(sValues(iPos - 1))) AndAlso
                         (iEnd = sValues.Length OrElse Not Char.IsLetterOrDigit(sValues(iEnd))) AndAlso
                         Array.IndexOf(abUsed, True, iPos, sValue.Length) < 0
                If bFound Then
                    For i As Integer = iPos To iEnd - 1
                        abUsed(i) = True
                    Next
                Else
                    iPos = sValues.IndexOf(sValue, iPos + 1, StringComparison.Ordinal)
                End If
            Loop
            oItem.Selected = bFound
        Next
    End Sub

End Module
