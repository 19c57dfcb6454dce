' Stand-in for the maker's helper library PSCommon (module MDictionary): only the members DalnoTix calls.

' The grid's settings dictionary: made from the tblSettings table (first column the key, second
' the value) and read item by item with a default.
Public Module MDictionary

    ''' <summary>The value kept under sKey; when the exact key is missing a key differing only in
    ''' case is taken. sDefault when there is no dictionary, no such key, or the value is
    ''' empty.</summary>
    Public Function GetDicItem(ByVal dic As Dictionary(Of String, String), ByVal sKey As String, ByVal sDefault As String) As String
        If dic Is Nothing OrElse sKey Is Nothing Then Return sDefault
        Dim sValue As String = Nothing
        If Not dic.TryGetValue(sKey, sValue) Then
            For Each kv As KeyValuePair(Of String, String) In dic
                If String.Equals(kv.Key, sKey, StringComparison.OrdinalIgnoreCase) Then
                    sValue = kv.Value
                    Exit For
                End If
            Next
        End If
        If String.IsNullOrEmpty(sValue) Then Return sDefault
        Return sValue
    End Function

    ''' <summary>A dictionary of the table's rows: the "Key" column (else the first) as key, the
    ''' "Value" column (else the second) as value, DBNull read as "". Rows with an empty key and
    ''' deleted rows are skipped; a later duplicate key wins. No table gives an empty
    ''' dictionary.</summary>
    Public Function FillDictionaryByDataTable(ByVal dt As DataTable) As Dictionary(Of String, String)
        Dim dic As New Dictionary(Of String, String)
        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return dic

        Dim iKey As Integer = IIf(dt.Columns.Contains("Key"), dt.Columns.IndexOf("Key"), 0)
        Dim iValue As Integer = IIf(dt.Columns.Contains("Value"), dt.Columns.IndexOf("Value"), 1)
        For Each row As DataRow In dt.Rows
            If row.RowState = DataRowState.Deleted Then Continue For
            Dim sKey As String = IIf(IsDBNull(row(iKey)), "", CStr(row(iKey)))
            If sKey = "" Then Continue For
            If iValue < dt.Columns.Count AndAlso Not IsDBNull(row(iValue)) Then
                dic(sKey) = CStr(row(iValue))
            Else
                dic(sKey) = ""
            End If
        Next
        Return dic
    End Function

End Module
