' Stand-in for the maker's helper library PSCommon (module MStrings): only the members DalnoTix calls.

''' <summary>
''' String helpers. Conventions shared by the members:
''' - bCaseSensitive False compares as text (case-insensitive), True compares exactly.
''' - Positions are 1-based, as in InStr; a ByRef iPos argument receives where the match was found
'''   (0 when nothing was found).
''' - A Nothing source is treated as "".
''' </summary>
Public Module MStrings

    Private ReadOnly m_oRandom As New Random()

#Region "After / Before"

    ''' <summary>
    ''' Text after sAfter and before the next sBefore. With bBeforeLast the end is the last sBefore
    ''' instead. When sAfter is missing, sDefault is returned; when sBefore is missing, the rest of
    ''' the string is returned with bToEndIfNoBefore, else sDefault. Example: ("~A=1~B=2", "~B=",
    ''' "~", True, False, False, True) gives "2".
    ''' </summary>
    Public Function AfterAndBeforeSubstr(ByVal sSource As String, ByVal sAfter As String, ByVal sBefore As String,
                                         Optional ByVal bCaseSensitive As Boolean = True,
                                         Optional ByVal bTrim As Boolean = False,
                                         Optional ByVal bBeforeLast As Boolean = False,
                                         Optional ByVal bToEndIfNoBefore As Boolean = False,
                                         Optional ByVal iStart As Integer = 1,
                                         Optional ByVal sDefault As String = "") As String
        Dim iCompare As CompareMethod = If(bCaseSensitive, CompareMethod.Binary, CompareMethod.Text)
        Dim iPos, iEnd As Integer
        Dim sRest As String

        sSource = sSource & ""
        If sAfter & "" = "" Then Return sDefault
        iPos = InStr(Math.Max(iStart, 1), sSource, sAfter, iCompare)
        If iPos = 0 Then Return sDefault

        sRest = Mid(sSource, iPos + Len(sAfter))
        If sBefore & "" > "" Then
            If bBeforeLast Then
                iEnd = InStrRev(sRest, sBefore, -1, iCompare)
            Else
                iEnd = InStr(1, sRest, sBefore, iCompare)
            End If
            If iEnd > 0 Then
                sRest = Left(sRest, iEnd - 1)
            ElseIf Not bToEndIfNoBefore Then
                Return sDefault
            End If
        End If

        If bTrim Then sRest = Trim(sRest)
        Return sRest
    End Function

    ''' <summary>
    ''' The text from the first capital letter on: "grdOrders" gives "Orders". Without a capital the
    ''' whole text is returned when bWholeIfNoCapital, else "".
    ''' </summary>
    Public Function AfterCapital(ByVal sSource As String, ByVal bWholeIfNoCapital As Boolean) As String
        Dim i As Integer

        sSource = sSource & ""
        For i = 1 To Len(sSource)
            If Char.IsUpper(sSource, i - 1) Then Return Mid(sSource, i)
        Next
        Return If(bWholeIfNoCapital, sSource, "")
    End Function

    ''' <summary>Text after the first comma; "" when there is none.</summary>
    Public Function AfterComma(ByVal sSource As String) As String
        Dim iPos As Integer = InStr(sSource & "", ",")
        Return If(iPos = 0, "", Mid(sSource, iPos + 1))
    End Function

    ''' <summary>Text after the last comma; "" when there is none.</summary>
    Public Function AfterCommaRev(ByVal sSource As String) As String
        Dim iPos As Integer = InStrRev(sSource & "", ",")
        Return If(iPos = 0, "", Mid(sSource, iPos + 1))
    End Function

    ''' <summary>Text after the first dot: "[Orders].[ID]" gives "[ID]"; "" when there is none.</summary>
    Public Function AfterDot(ByVal sSource As String) As String
        Dim iPos As Integer = InStr(sSource & "", ".")
        Return If(iPos = 0, "", Mid(sSource, iPos + 1))
    End Function

    ''' <summary>Text after the first "=" ("ID=5" gives "5"), trimmed when bTrim; "" when there is none.</summary>
    Public Function AfterEqual(ByVal sSource As String, ByVal bTrim As Boolean) As String
        Dim iPos As Integer = InStr(sSource & "", "=")
        Dim sResult As String = If(iPos = 0, "", Mid(sSource, iPos + 1))
        Return If(bTrim, Trim(sResult), sResult)
    End Function

    ''' <summary>
    ''' Text after the first sSubstr found from iStart on. When it is missing: the whole text if
    ''' bWholeIfNotFound, else "".
    ''' </summary>
    Public Function AfterSubstr(ByVal sSource As String, ByVal sSubstr As String,
                                Optional ByVal bCaseSensitive As Boolean = True,
                                Optional ByVal iStart As Integer = 1,
                                Optional ByVal bWholeIfNotFound As Boolean = False) As String
        Dim iPos As Integer

        sSource = sSource & ""
        If sSubstr & "" > "" Then
            iPos = InStr(Math.Max(iStart, 1), sSource, sSubstr, If(bCaseSensitive, CompareMethod.Binary, CompareMethod.Text))
        End If
        If iPos = 0 Then Return If(bWholeIfNotFound, sSource, "")
        Return Mid(sSource, iPos + Len(sSubstr))
    End Function

    ''' <summary>
    ''' Text after the last sSubstr (searched backwards from iStart, -1 = from the end), trimmed when
    ''' bTrim. When it is missing: the whole text if bWholeIfNotFound, else "". iPos receives the
    ''' position of the match.
    ''' </summary>
    Public Function AfterSubstrRev(ByVal sSource As String, ByVal sSubstr As String,
                                   Optional ByVal bCaseSensitive As Boolean = True,
                                   Optional ByVal bTrim As Boolean = False,
                                   Optional ByVal bWholeIfNotFound As Boolean = False,
                                   Optional ByVal iStart As Integer = -1,
                                   Optional ByRef iPos As Integer = 0) As String
        Dim sResult As String

        sSource = sSource & ""
        If iStart < 1 OrElse iStart > Len(sSource) Then iStart = -1
        iPos = 0
        If sSubstr & "" > "" Then
            iPos = InStrRev(sSource, sSubstr, iStart, If(bCaseSensitive, CompareMethod.Binary, CompareMethod.Text))
        End If
        If iPos = 0 Then
            sResult = If(bWholeIfNotFound, sSource, "")
        Else
            sResult = Mid(sSource, iPos + Len(sSubstr))
        End If
        Return If(bTrim, Trim(sResult), sResult)
    End Function

    ''' <summary>
    ''' Trimmed text before the first comma. iPos receives the comma's position (Len + 1 when there
    ''' is no comma, so Mid(s, iPos + 1) is the rest in both cases); sRest receives the trimmed text
    ''' after the comma.
    ''' </summary>
    Public Function BeforeComma(ByVal sSource As String, ByRef iPos As Integer, Optional ByRef sRest As String = "") As String
        sSource = sSource & ""
        iPos = InStr(sSource, ",")
        If iPos = 0 Then
            iPos = Len(sSource) + 1
            sRest = ""
            Return Trim(sSource)
        End If
        sRest = Trim(Mid(sSource, iPos + 1))
        Return Trim(Left(sSource, iPos - 1))
    End Function

    ''' <summary>Text before the last comma; the whole text when there is none.</summary>
    Public Function BeforeCommaRev(ByVal sSource As String) As String
        Dim iPos As Integer = InStrRev(sSource & "", ",")
        Return If(iPos = 0, sSource & "", Left(sSource, iPos - 1))
    End Function

    ''' <summary>Text before the first dot: "[Orders].[ID]" gives "[Orders]"; the whole text when there is none.</summary>
    Public Function BeforeDot(ByVal sSource As String) As String
        Dim iPos As Integer = InStr(sSource & "", ".")
        Return If(iPos = 0, sSource & "", Left(sSource, iPos - 1))
    End Function

    ''' <summary>
    ''' Text before whichever of asSubstrs comes first: ("Doc_5", True, ",", "_") gives "Doc". When
    ''' none is there: the whole text if bWholeIfNotFound, else "".
    ''' </summary>
    Public Function BeforeNearestSubstr(ByVal sSource As String, ByVal bWholeIfNotFound As Boolean,
                                        ByVal ParamArray asSubstrs() As String) As String
        Dim iPos, iNearest As Integer

        sSource = sSource & ""
        For Each sSubstr As String In asSubstrs
            If sSubstr & "" > "" Then
                iPos = InStr(sSource, sSubstr)
                If iPos > 0 AndAlso (iNearest = 0 OrElse iPos < iNearest) Then iNearest = iPos
            End If
        Next
        If iNearest = 0 Then Return If(bWholeIfNotFound, sSource, "")
        Return Left(sSource, iNearest - 1)
    End Function

    ''' <summary>
    ''' Text before the first sSubstr found from iStart on (with the substring itself when
    ''' bIncludeSubstr), trimmed when bTrim. When it is missing: the whole text if
    ''' bWholeIfNotFound, else "". iPos receives the position of the match.
    ''' </summary>
    Public Function BeforeSubstr(ByVal sSource As String, ByVal sSubstr As String,
                                 Optional ByVal bCaseSensitive As Boolean = True,
                                 Optional ByVal iStart As Integer = 1,
                                 Optional ByVal bWholeIfNotFound As Boolean = True,
                                 Optional ByVal bTrim As Boolean = False,
                                 Optional ByVal bIncludeSubstr As Boolean = False,
                                 Optional ByRef iPos As Integer = 0) As String
        Dim sResult As String

        sSource = sSource & ""
        iPos = 0
        If sSubstr & "" > "" Then
            iPos = InStr(Math.Max(iStart, 1), sSource, sSubstr, If(bCaseSensitive, CompareMethod.Binary, CompareMethod.Text))
        End If
        If iPos = 0 Then
            sResult = If(bWholeIfNotFound, sSource, "")
        ElseIf bIncludeSubstr Then
            sResult = Left(sSource, iPos - 1 + Len(sSubstr))
        Else
            sResult = Left(sSource, iPos - 1)
        End If
        Return If(bTrim, Trim(sResult), sResult)
    End Function

    ''' <summary>Text before the last sSubstr; the whole text when it is missing.</summary>
    Public Function BeforeSubstrRev(ByVal sSource As String, ByVal sSubstr As String) As String
        Dim iPos As Integer

        sSource = sSource & ""
        If sSubstr & "" > "" Then iPos = InStrRev(sSource, sSubstr)
        Return If(iPos = 0, sSource, Left(sSource, iPos - 1))
    End Function

#End Region

#Region "Tests"

    ''' <summary>
    ''' True when the text holds a bookmark: sOpen, a name without spaces, sClose ("&lt;ID&gt;").
    ''' "a&lt;b AND c&gt;d" holds none.
    ''' </summary>
    Public Function BookmarksInAnglesExist(ByVal sSource As String, Optional ByVal sOpen As String = "<",
                                           Optional ByVal sClose As String = ">") As Boolean
        Return ContainsBookmarksInAngles(sSource, sOpen, sClose, False, False)
    End Function

    ''' <summary>
    ''' True when the text holds a bookmark: sOpen, a non-empty name, sClose. With bWholeStringOnly
    ''' the bookmark must be the whole (trimmed) text; with bAllowSpaces the name may hold spaces
    ''' ("&lt;Full Name&gt;").
    ''' </summary>
    Public Function ContainsBookmarksInAngles(ByVal sSource As String, ByVal sOpen As String, ByVal sClose As String,
                                              ByVal bWholeStringOnly As Boolean, ByVal bAllowSpaces As Boolean) As Boolean
        Dim iOpen, iClose As Integer
        Dim sName As String

        sSource = Trim(sSource & "")
        If sOpen & "" = "" OrElse sClose & "" = "" Then Return False

        iOpen = InStr(sSource, sOpen)
        Do While iOpen > 0
            iClose = InStr(iOpen + Len(sOpen), sSource, sClose)
            If iClose = 0 Then Return False
            sName = Mid(sSource, iOpen + Len(sOpen), iClose - iOpen - Len(sOpen))
            If sName > "" AndAlso InStr(sName, sOpen) = 0 AndAlso
               (bAllowSpaces OrElse sName.IndexOfAny(New Char() {" "c, ChrW(9), ChrW(10), ChrW(13)}) < 0) Then
                If Not bWholeStringOnly Then Return True
                Return iOpen = 1 AndAlso iClose + Len(sClose) = Len(sSource) + 1
            End If
            iOpen = InStr(iOpen + 1, sSource, sOpen)
        Loop
        Return False
    End Function

    ''' <summary>True when sSubstr occurs in the text; iPos receives the position of the first match.</summary>
    Public Function Contains(ByVal sSource As String, ByVal sSubstr As String,
                             Optional ByVal bCaseSensitive As Boolean = True,
                             Optional ByRef iPos As Integer = 0) As Boolean
        iPos = 0
        If sSubstr & "" = "" Then Return False
        iPos = InStr(1, sSource & "", sSubstr, If(bCaseSensitive, CompareMethod.Binary, CompareMethod.Text))
        Return iPos > 0
    End Function

    ''' <summary>True when the text holds a comma; iPos receives the position of the first one.</summary>
    Public Function ContainsComma(ByVal sSource As String, ByRef iPos As Integer) As Boolean
        iPos = InStr(sSource & "", ",")
        Return iPos > 0
    End Function

    ''' <summary>True when the text ends with any of asEnds (exact comparison).</summary>
    Public Function EndsWithAny(ByVal sSource As String, ByVal ParamArray asEnds() As String) As Boolean
        For Each sEnd As String In asEnds
            If sEnd & "" > "" AndAlso (sSource & "").EndsWith(sEnd, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when the text equals any of asValues (exact comparison).</summary>
    Public Function EqualsAny(ByVal sSource As String, ByVal ParamArray asValues() As String) As Boolean
        For Each sValue As String In asValues
            If String.Equals(sSource & "", sValue & "", StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function

    ''' <summary>True when the text matches any of the Like patterns; case is ignored unless bCaseSensitive.</summary>
    Public Function LikesAny(ByVal sSource As String, ByVal bCaseSensitive As Boolean,
                             ByVal ParamArray asPatterns() As String) As Boolean
        For Each sPattern As String In asPatterns
            If bCaseSensitive Then
                If (sSource & "") Like (sPattern & "") Then Return True
            Else
                If LCase(sSource & "") Like LCase(sPattern & "") Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when the text is an expression rather than a plain value: it references a field in
    ''' square brackets ("[ID]"), holds an apostrophe-quoted literal, or joins parts with + or &amp;.
    ''' </summary>
    Public Function IsExpression(ByVal sSource As String) As Boolean
        sSource = Trim(sSource & "")
        If sSource = "" Then Return False
        Return sSource Like "*[[]?*]*" OrElse sSource Like "*'*'*" OrElse
               InStr(sSource, " + ") > 0 OrElse InStr(sSource, " & ") > 0
    End Function

    ''' <summary>True when the trimmed text is wrapped in apostrophes: "'abc'".</summary>
    Public Function IsInApostrophe(ByVal sSource As String) As Boolean
        sSource = Trim(sSource & "")
        Return Len(sSource) >= 2 AndAlso sSource.StartsWith("'") AndAlso sSource.EndsWith("'")
    End Function

    ''' <summary>True when the trimmed text is one bookmark in angle brackets: "&lt;Url&gt;".</summary>
    Public Function IsInAngles(ByVal sSource As String) As Boolean
        sSource = Trim(sSource & "")
        Return Len(sSource) > 2 AndAlso sSource.StartsWith("<") AndAlso sSource.EndsWith(">") AndAlso
               InStr(2, sSource, "<") = 0 AndAlso InStr(sSource, ">") = Len(sSource)
    End Function

    ''' <summary>True when the text starts with sStart; case is ignored when bCaseSensitive is False.</summary>
    Public Function StartsWith(ByVal sSource As String, ByVal sStart As String,
                               Optional ByVal bCaseSensitive As Boolean = True) As Boolean
        If sStart & "" = "" Then Return False
        Return (sSource & "").StartsWith(sStart, If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Number of non-overlapping occurrences of sSubstr in the text.</summary>
    Public Function SubstringCount(ByVal sSource As String, ByVal sSubstr As String) As Integer
        Dim iPos, iCount As Integer

        If sSubstr & "" = "" Then Return 0
        iPos = InStr(sSource & "", sSubstr)
        Do While iPos > 0
            iCount += 1
            iPos = InStr(iPos + Len(sSubstr), sSource, sSubstr)
        Loop
        Return iCount
    End Function

#End Region

#Region "Lists and tags"

    ''' <summary>
    ''' Names of the items of a setting text, joined by sDelim. Items are separated by ";", "~",
    ''' line breaks or "," when the text has one of them, else by spaces: "a=0;b=1" and "a b" give
    ''' "a" & sDelim & "b". Each item is "name=value" or a bare name; bNamesOnly drops "=value",
    ''' and a non-empty sValue keeps only the items whose value equals it.
    ''' </summary>
    Public Function EnumByFullString(ByVal sText As String, ByVal sDelim As String, ByVal bNamesOnly As Boolean,
                                     ByVal sValue As String) As String
        Dim asItems() As String
        Dim lstOut As New List(Of String)
        Dim sSep As String = " "
        Dim sName, sItemValue As String
        Dim iEq As Integer

        sText = Trim(sText & "")
        If sText = "" Then Return ""

        For Each sCandidate As String In New String() {";", "~", vbLf, ","}
            If InStr(sText, sCandidate) > 0 Then sSep = sCandidate : Exit For
        Next
        If sSep = " " Then sText = Replace(Replace(sText, vbTab, " "), vbCr, " ")
        asItems = Split(sText, sSep)

        For Each sItem As String In asItems
            sItem = Trim(Replace(sItem, vbCr, ""))
            If sItem = "" Then Continue For
            iEq = InStr(sItem, "=")
            If iEq > 0 Then
                sName = Trim(Left(sItem, iEq - 1))
                sItemValue = Trim(Mid(sItem, iEq + 1))
            Else
                sName = sItem
                sItemValue = ""
            End If
            If sValue & "" > "" AndAlso sItemValue <> sValue Then Continue For
            lstOut.Add(If(bNamesOnly OrElse iEq = 0, sName, sName & "=" & sItemValue))
        Next
        Return String.Join(sDelim & "", lstOut.ToArray())
    End Function

    ''' <summary>
    ''' The delimiter of the items in a list: sDefault when the text holds it, else the first line
    ''' break kind or ";" found in it, else sDefault.
    ''' </summary>
    Public Function GetDelim(ByVal sSource As String, ByVal sDefault As String) As String
        sSource = sSource & ""
        If sDefault & "" > "" AndAlso InStr(sSource, sDefault) > 0 Then Return sDefault
        For Each sDelim As String In New String() {vbCrLf, vbLf, vbCr, ";"}
            If InStr(sSource, sDelim) > 0 Then Return sDelim
        Next
        Return sDefault
    End Function

    ''' <summary>
    ''' The delimiter of the rows in a setting text: a line break when the text is laid out in lines
    ''' (vbCrLf, vbLf or vbCr), else sDefault.
    ''' </summary>
    Public Function GetRowDelim(ByVal sSource As String, ByVal sDefault As String) As String
        sSource = sSource & ""
        For Each sDelim As String In New String() {vbCrLf, vbLf, vbCr}
            If InStr(sSource, sDelim) > 0 Then Return sDelim
        Next
        Return sDefault
    End Function

    ''' <summary>
    ''' Value of tag sTag in a string of "tag:value" items joined by sTagDelim (with sValueDelim ":"
    ''' and sTagDelim "~": "gridSelectedRow:ID=5~x:1" gives "ID=5" for "gridSelectedRow"). A value
    ''' wrapped in sQuote loses it. Tag names compare exactly when bCaseSensitive, else ignoring case.
    ''' sDefault when the tag is missing.
    ''' </summary>
    Public Function ReadTag(ByVal sSource As String, ByVal sTag As String, ByVal sDefault As String,
                            ByVal sValueDelim As String, ByVal sTagDelim As String, ByVal sQuote As String,
                            ByVal bCaseSensitive As Boolean) As String
        Dim iPos As Integer
        Dim sValue As String
        Dim iCompare As StringComparison = If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)

        If sSource & "" = "" OrElse sTag & "" = "" OrElse sValueDelim & "" = "" Then Return sDefault

        For Each sItem As String In If(sTagDelim & "" = "", New String() {sSource}, Split(sSource, sTagDelim))
            iPos = InStr(sItem, sValueDelim)
            If iPos > 0 AndAlso String.Equals(Left(sItem, iPos - 1), sTag, iCompare) Then
                sValue = Mid(sItem, iPos + Len(sValueDelim))
                If sQuote & "" > "" AndAlso Len(sValue) >= 2 * Len(sQuote) AndAlso
                   sValue.StartsWith(sQuote) AndAlso sValue.EndsWith(sQuote) Then
                    sValue = Mid(sValue, Len(sQuote) + 1, Len(sValue) - 2 * Len(sQuote))
                End If
                Return sValue
            End If
        Next
        Return sDefault
    End Function

    ''' <summary>
    ''' Keeps only some columns of a full string: rows split by sRowDelim, columns by sColDelim;
    ''' sColumns lists the 0-based column indexes to keep, comma-separated. Example:
    ''' ("Amount=1500.5~Qty=3", "0", "~", "=") gives "Amount~Qty". Empty rows are dropped.
    ''' </summary>
    Public Function ReformFullString(ByVal sFullString As String, ByVal sColumns As String,
                                     ByVal sRowDelim As String, ByVal sColDelim As String) As String
        Dim lstRows As New List(Of String)
        Dim lstCols As List(Of String)
        Dim asCols() As String
        Dim iCol As Integer

        If Trim(sFullString & "") = "" Then Return ""

        For Each sRow As String In Split(sFullString, sRowDelim)
            If Trim(sRow) = "" Then Continue For
            asCols = Split(sRow, sColDelim)
            lstCols = New List(Of String)
            For Each sIndex As String In Split(sColumns & "", ",")
                If Integer.TryParse(Trim(sIndex), iCol) AndAlso iCol >= 0 AndAlso iCol <= UBound(asCols) Then
                    lstCols.Add(asCols(iCol))
                End If
            Next
            lstRows.Add(String.Join(sColDelim, lstCols.ToArray()))
        Next
        Return String.Join(sRowDelim, lstRows.ToArray())
    End Function

#End Region

#Region "Pieces and numbers"

    ''' <summary>The text with its first character in upper case.</summary>
    Public Function FirstCharToCapital(ByVal sSource As String) As String
        sSource = sSource & ""
        If sSource = "" Then Return ""
        Return UCase(Left(sSource, 1)) & Mid(sSource, 2)
    End Function

    ''' <summary>
    ''' The first number in the text: "DeleteFilter3" gives 3, "x-2.5y" gives -2.5 (a "," also
    ''' counts as the decimal mark). 0 when there is none.
    ''' </summary>
    Public Function GetFirstNumber(ByVal sSource As String) As Double
        Dim m As System.Text.RegularExpressions.Match

        m = System.Text.RegularExpressions.Regex.Match(sSource & "", "-?\d+([.,]\d+)?")
        If Not m.Success Then Return 0
        Return Double.Parse(m.Value.Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A random piece for file names: iLetters lower-case Latin letters followed by iDigits digits
    ''' (GetRandomString(3, 4) gives e.g. "kqz4071").
    ''' </summary>
    Public Function GetRandomString(ByVal iLetters As Integer, ByVal iDigits As Integer) As String
        Dim sb As New System.Text.StringBuilder()
        Dim i As Integer

        SyncLock m_oRandom
            For i = 1 To iLetters
                sb.Append(ChrW(AscW("a"c) + m_oRandom.Next(26)))
            Next
            For i = 1 To iDigits
                sb.Append(ChrW(AscW("0"c) + m_oRandom.Next(10)))
            Next
        End SyncLock
        Return sb.ToString()
    End Function

    ''' <summary>The text wrapped in apostrophes, inner apostrophes doubled: 5 gives '5'.</summary>
    Public Function Quotes(ByVal sSource As String) As String
        Return "'" & Replace(sSource & "", "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Removes one pair of quotes around the text: double quotes, or apostrophes too when
    ''' bApostrophes. The text is trimmed first when bTrim. "'Sales'" gives "Sales".
    ''' </summary>
    Public Function RemoveQuotes(ByVal sSource As String, Optional ByVal bTrim As Boolean = True,
                                 Optional ByVal bApostrophes As Boolean = True) As String
        sSource = sSource & ""
        If bTrim Then sSource = Trim(sSource)
        If Len(sSource) >= 2 Then
            If (sSource.StartsWith("""") AndAlso sSource.EndsWith("""")) OrElse
               (bApostrophes AndAlso sSource.StartsWith("'") AndAlso sSource.EndsWith("'")) Then
                sSource = Mid(sSource, 2, Len(sSource) - 2)
            End If
        End If
        Return sSource
    End Function

    ''' <summary>
    ''' Removes every double quote (when bDoubleQuotes) and every apostrophe, straight or typographic
    ''' (when bApostrophes), wherever it is.
    ''' </summary>
    Public Function RemoveAllQuotes(ByVal sSource As String, ByVal bDoubleQuotes As Boolean, ByVal bApostrophes As Boolean) As String
        sSource = sSource & ""
        If bDoubleQuotes Then sSource = Replace(Replace(Replace(sSource, """", ""), ChrW(&H201C), ""), ChrW(&H201D), "")
        If bApostrophes Then sSource = Replace(Replace(Replace(sSource, "'", ""), ChrW(&H2018), ""), ChrW(&H2019), "")
        Return sSource
    End Function

    ''' <summary>Removes the angle brackets around the trimmed text: "&lt;Url&gt;" gives "Url".</summary>
    Public Function RemoveAngles(ByVal sSource As String) As String
        sSource = Trim(sSource & "")
        If Len(sSource) >= 2 AndAlso sSource.StartsWith("<") AndAlso sSource.EndsWith(">") Then
            Return Mid(sSource, 2, Len(sSource) - 2)
        End If
        Return sSource
    End Function

    ''' <summary>Removes every sOpen and sClose character: "[Orders]" gives "Orders", "{0:N}" with "{", "}" gives "0:N".</summary>
    Public Function RemoveBrackets(ByVal sSource As String, Optional ByVal sOpen As String = "[",
                                   Optional ByVal sClose As String = "]") As String
        sSource = sSource & ""
        If sOpen & "" > "" Then sSource = Replace(sSource, sOpen, "")
        If sClose & "" > "" Then sSource = Replace(sSource, sClose, "")
        Return sSource
    End Function

    ''' <summary>Removes one leading sOpen and one trailing sClose when the trimmed text has both: "{0:N}" gives "0:N".</summary>
    Public Function RemoveParentheses(ByVal sSource As String, ByVal sOpen As String, ByVal sClose As String) As String
        sSource = Trim(sSource & "")
        If sOpen & "" > "" AndAlso sClose & "" > "" AndAlso Len(sSource) >= Len(sOpen) + Len(sClose) AndAlso
           sSource.StartsWith(sOpen) AndAlso sSource.EndsWith(sClose) Then
            Return Mid(sSource, Len(sOpen) + 1, Len(sSource) - Len(sOpen) - Len(sClose))
        End If
        Return sSource
    End Function

    ''' <summary>
    ''' Removes round brackets that enclose the whole trimmed text, as many pairs as there are:
    ''' "((T, 5))" gives "T, 5", while "(a)+(b)" stays as it is.
    ''' </summary>
    Public Function RemoveOuterParentheses(ByVal sSource As String) As String
        Dim i, iDepth As Integer
        Dim bEnclosed As Boolean

        sSource = Trim(sSource & "")
        Do While Len(sSource) >= 2 AndAlso sSource.StartsWith("(") AndAlso sSource.EndsWith(")")
            iDepth = 0
            bEnclosed = True
            For i = 1 To Len(sSource) - 1
                Select Case Mid(sSource, i, 1)
                    Case "(" : iDepth += 1
                    Case ")" : iDepth -= 1
                End Select
                If iDepth = 0 Then bEnclosed = False : Exit For
            Next
            If Not bEnclosed Then Exit Do
            sSource = Trim(Mid(sSource, 2, Len(sSource) - 2))
        Loop
        Return sSource
    End Function

    ''' <summary>Keeps only the digits: "2020г." gives "2020".</summary>
    Public Function RemoveNonNumbers(ByVal sSource As String) As String
        Dim sb As New System.Text.StringBuilder()

        For Each c As Char In sSource & ""
            If c >= "0"c AndAlso c <= "9"c Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Removes sEnd from the end of the text as many times as it is there: "a~b~~" gives "a~b".</summary>
    Public Function RemoveAllEndSubstr(ByVal sSource As String, ByVal sEnd As String) As String
        sSource = sSource & ""
        If sEnd & "" = "" Then Return sSource
        Do While sSource.EndsWith(sEnd, StringComparison.Ordinal)
            sSource = Left(sSource, Len(sSource) - Len(sEnd))
        Loop
        Return sSource
    End Function

    ''' <summary>
    ''' Removes one sEnd from the end of the text ("Name DESC" less " DESC" gives "Name"); case is
    ''' ignored unless bCaseSensitive. With bTrim the text is trimmed before and after.
    ''' </summary>
    Public Function RemoveEndSubstr(ByVal sSource As String, ByVal sEnd As String, ByVal bCaseSensitive As Boolean,
                                    ByVal bTrim As Boolean) As String
        sSource = sSource & ""
        If bTrim Then sSource = Trim(sSource)
        If sEnd & "" > "" AndAlso sSource.EndsWith(sEnd, If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) Then
            sSource = Left(sSource, Len(sSource) - Len(sEnd))
        End If
        Return If(bTrim, Trim(sSource), sSource)
    End Function

    ''' <summary>Removes every leading sStart and every trailing sEnd: "__Contract_" with "_", "_" gives "Contract".</summary>
    Public Function RemoveStartAndEndSubstrs(ByVal sSource As String, ByVal sStart As String, ByVal sEnd As String) As String
        sSource = sSource & ""
        If sStart & "" > "" Then
            Do While sSource.StartsWith(sStart, StringComparison.Ordinal)
                sSource = Mid(sSource, Len(sStart) + 1)
            Loop
        End If
        Return RemoveAllEndSubstr(sSource, sEnd)
    End Function

    ''' <summary>Removes one sStart from the start of the text ("0:N" less "0:" gives "N"); case is ignored unless bCaseSensitive.</summary>
    Public Function RemoveStartSubstr(ByVal sSource As String, ByVal sStart As String, ByVal bCaseSensitive As Boolean) As String
        sSource = sSource & ""
        If StartsWith(sSource, sStart, bCaseSensitive) Then Return Mid(sSource, Len(sStart) + 1)
        Return sSource
    End Function

    ''' <summary>
    ''' Turns square-bracket field references into angle-bracket bookmarks: "[ID]" gives "&lt;ID&gt;",
    ''' and a qualified "[Orders].[CustomerID]" gives the one bookmark "&lt;Orders.CustomerID&gt;".
    ''' </summary>
    Public Function ReplaceBracketsForAngles(ByVal sSource As String) As String
        sSource = Replace(sSource & "", "].[", ".")
        Return Replace(Replace(sSource, "[", "<"), "]", ">")
    End Function

    ''' <summary>Replaces sOld at the end of the text by sNew; case is ignored unless bCaseSensitive. Unchanged when it does not end so.</summary>
    Public Function ReplaceEndSubstr(ByVal sSource As String, ByVal bCaseSensitive As Boolean, ByVal sOld As String,
                                     ByVal sNew As String) As String
        sSource = sSource & ""
        If sOld & "" > "" AndAlso sSource.EndsWith(sOld, If(bCaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) Then
            Return Left(sSource, Len(sSource) - Len(sOld)) & sNew
        End If
        Return sSource
    End Function

    ''' <summary>Replaces sOld at the start of the text by sNew ("1|AND|..." gives "0|AND|..."); case is ignored unless bCaseSensitive.</summary>
    Public Function ReplaceStartSubstr(ByVal sSource As String, ByVal sOld As String, ByVal sNew As String,
                                       ByVal bCaseSensitive As Boolean) As String
        sSource = sSource & ""
        If StartsWith(sSource, sOld, bCaseSensitive) Then Return sNew & Mid(sSource, Len(sOld) + 1)
        Return sSource
    End Function

#End Region

End Module
