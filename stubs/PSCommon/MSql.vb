' Stand-in for the maker's helper library PSCommon (module MSql): only the members DalnoTix calls.

' Reading bits of SQL text and of the grid's filter lines. A filter line is
' "<active 1|0>|<conjunction>|<bracket>|<field>|<operator>|<value>|"; lines are joined by "~".
Public Module MSql

    ''' <summary>Finds the first comparison operator (&lt;&gt;, &gt;=, &lt;=, =, &gt;, &lt;, LIKE)
    ''' in "Field op Value" text, from the 1-based position iStart on (0 or less: from the start),
    ''' outside quoted parts. On success gives the operator in sOperator_out ("LIKE" upper-cased)
    ''' and the text before and after it in sColumn_out and sValue_out, and returns True.
    ''' bCaseSensitive: LIKE is found only in upper case. bSpacesAround: an operator counts only
    ''' with white space on both sides. bTrimParts: the column and value come back trimmed.
    ''' </summary>
    Public Function ContainsOperator(ByVal sText As String, ByVal bCaseSensitive As Boolean,
                                     ByVal bSpacesAround As Boolean, ByVal bTrimParts As Boolean,
                                     ByRef sOperator_out As String, ByVal iStart As Integer,
                                     ByRef sColumn_out As String, ByRef sValue_out As String) As Boolean
        Dim asOperators() As String = {"<>", ">=", "<=", "=", ">", "<", "LIKE"}
        Dim sQuote As String = ""
        Dim i As Integer

        sOperator_out = ""
        sColumn_out = ""
        sValue_out = ""
        If sText Is Nothing Then Return False

        For i = Math.Max(iStart - 1, 0) To sText.Length - 1
            ' Quoted text is skipped up to its closing quote.
            If sQuote > "" Then
                If sText(i) = sQuote Then sQuote = ""
                Continue For
            End If
            If sText(i) = "'"c OrElse sText(i) = """"c Then
                sQuote = sText(i)
                Continue For
            End If
            For Each sOp As String In asOperators
                If String.Compare(sText, i, sOp, 0, sOp.Length,
                                  If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) <> 0 Then Continue For
                Dim iEnd As Integer = i + sOp.Length
                Dim bSpaceBefore As Boolean = (i > 0 AndAlso Char.IsWhiteSpace(sText(i - 1)))
                Dim bSpaceAfter As Boolean = (iEnd < sText.Length AndAlso Char.IsWhiteSpace(sText(iEnd)))
                ' A word operator must stand apart from the words around it.
                If sOp = "LIKE" AndAlso Not (bSpaceBefore And bSpaceAfter) Then Continue For
                If bSpacesAround AndAlso Not (bSpaceBefore And bSpaceAfter) Then Continue For
                sOperator_out = sOp
                sColumn_out = sText.Substring(0, i)
                sValue_out = sText.Substring(iEnd)
                If bTrimParts Then
                    sColumn_out = Trim(sColumn_out)
                    sValue_out = Trim(sValue_out)
                End If
                Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>The bare name of the first table in the FROM clause of a query: schema,
    ''' brackets and quotes dropped ("SELECT ID FROM [dbo].[tblUsers] WHERE ..." gives
    ''' "tblUsers"). Text with no FROM clause is returned trimmed.</summary>
    Public Function GetFromClauseTable(ByVal sQuery As String) As String
        If sQuery Is Nothing Then Return ""
        Dim sPart As String = "(?:\[[^\]]+\]|""[^""]+""|`[^`]+`|[\w$#@]+)"
        Dim m As Match = Regex.Match(sQuery, "\bFROM\s+(?<name>" & sPart & "(?:\s*\.\s*" & sPart & ")*)", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Trim(sQuery)
        ' The last part of "schema.table" is the table.
        Dim mcParts As MatchCollection = Regex.Matches(m.Groups("name").Value, sPart)
        Return mcParts(mcParts.Count - 1).Value.Trim("["c, "]"c, """"c, "`"c)
    End Function

    ''' <summary>True when the text is a SELECT query (it starts with SELECT, optionally inside
    ''' an opening parenthesis), rather than a table name.</summary>
    Public Function IsSelectQuery(ByVal sText As String) As Boolean
        If sText Is Nothing Then Return False
        Return Regex.IsMatch(sText, "^\s*\(?\s*SELECT\s", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>The active filter lines (first part "1") of a filters string, joined by "~";
    ''' "" when none is active.</summary>
    Public Function GetActiveFiltersFromFiltersLine(ByVal sFilters As String) As String
        Dim sRes As String = ""
        If sFilters Is Nothing Then Return ""
        For Each sLine As String In Split(sFilters, "~")
            If Trim(sLine).StartsWith("1|") Then sRes = IIf(sRes > "", sRes & "~", "") & sLine
        Next
        Return sRes
    End Function

    ''' <summary>The Russian word shown for a totals operation: Sum - Сумма, Avg/Average -
    ''' Среднее, Count - Количество, Min - Минимум, Max - Максимум (any case). Any other text is
    ''' returned as it is.</summary>
    Public Function TranslateGroupOperation(ByVal sOperation As String) As String
        Select Case LCase(Trim(sOperation))
            Case "sum"
                Return "Сумма"
            Case "avg", "average"
                Return "Среднее"
            Case "count"
                Return "Количество"
            Case "min"
                Return "Минимум"
            Case "max"
                Return "Максимум"
        End Select
        Return sOperation
    End Function

End Module
