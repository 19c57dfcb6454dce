' Stand-in for the maker's helper library PSCommon (module MDatasets): only the members DalnoTix calls.

' Field-type predicates take .NET type names as DataColumn.DataType.Name gives them ("String",
' "DateTime", "Int32", "Decimal", ...) and the Access/SQL names the callers use ("Integer",
' "BigInt", "Currency", "Numeric", "DBTimeStamp", ...); the compare ignores case and a "System."
' prefix.
'
' The "current row" of a DataTable is the row whose "ID" column (or first column) text equals the
' key of the row chosen on the client (the posted hidTag, "<grid>SelectedRow:ID=<key>"), else
' Session(<table name> & "|KeyFieldValue"); without such a row it is the first row, and Nothing
' for an empty table.
Public Module MDatasets

    Private ReadOnly m_a_sIntTypes As String() = {"Byte", "SByte", "Int16", "Int32", "Int64", "UInt16", "UInt32",
        "UInt64", "Short", "Integer", "Long", "Int", "BigInt", "SmallInt", "TinyInt", "Counter", "AutoNumber",
        "UnsignedTinyInt", "UnsignedSmallInt", "UnsignedInt", "UnsignedBigInt"}
    Private ReadOnly m_a_sFractionalTypes As String() = {"Double", "Single", "Decimal", "Currency", "Money",
        "SmallMoney", "Numeric", "Float", "Real", "VarNumeric"}
    Private ReadOnly m_a_sDateTypes As String() = {"DateTime", "Date", "DBTimeStamp", "DBDate", "SmallDateTime",
        "DateTime2", "DateTimeOffset"}
    Private ReadOnly m_a_sStringTypes As String() = {"String", "Char", "VarChar", "NVarChar", "NChar", "Text",
        "NText", "Memo", "WChar", "VarWChar", "BSTR", "LongVarChar", "LongVarWChar", "Xml"}
    Private ReadOnly m_a_sBinaryTypes As String() = {"Byte[]", "Binary", "VarBinary", "LongVarBinary", "Image",
        "OLE Object", "LongBinary"}
    ' Words that name a picture or a file when they head a field name ("DiseasePic1", "ScanFile").
    Private ReadOnly m_a_sPicWords As String() = {"Pic", "Pics", "Pict", "Picture", "Pictures", "Photo", "Photos",
        "Image", "Images", "Img", "Foto", "Logo", "Фото", "Рисунок", "Картинка"}
    Private ReadOnly m_a_sFileWords As String() = {"File", "Files", "Doc", "Docs", "Document", "Documents",
        "Attachment", "Attachments", "Scan", "Файл", "Документ"}

    ' True when sWord (without a "System." prefix) is one of a_sList, ignoring case: type names,
    ' name words, Boolean texts.
    Private Function DsIsOneOf(sWord As String, a_sList As String()) As Boolean
        Dim sName As String = Trim(CStr(sWord))
        If sName.StartsWith("System.", StringComparison.OrdinalIgnoreCase) Then sName = Mid(sName, 8)
        For Each sItem As String In a_sList
            If String.Equals(sName, sItem, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function DateTimeFieldType(sTypeName As String) As Boolean
        Return DsIsOneOf(sTypeName, m_a_sDateTypes)
    End Function

    Public Function IntNumericFieldType(sTypeName As String) As Boolean
        Return DsIsOneOf(sTypeName, m_a_sIntTypes)
    End Function

    Public Function FractionalNumericFieldType(sTypeName As String) As Boolean
        Return DsIsOneOf(sTypeName, m_a_sFractionalTypes)
    End Function

    ''' <summary>Same test as FractionalNumericFieldType, for a type name read from the fields line.</summary>
    Public Function IsFractionalTypeName(sTypeName As String) As Boolean
        Return FractionalNumericFieldType(sTypeName)
    End Function

    Public Function StringFieldType(sTypeName As String) As Boolean
        Return DsIsOneOf(sTypeName, m_a_sStringTypes)
    End Function

    ''' <summary>Integer or fractional type; Boolean (Bit, YesNo) counts too with bIncludeBoolean,
    ''' and date types with bIncludeDate.</summary>
    Public Function NumericFieldType(sTypeName As String, bIncludeBoolean As Boolean, bIncludeDate As Boolean) As Boolean
        If IntNumericFieldType(sTypeName) Or FractionalNumericFieldType(sTypeName) Then Return True
        If bIncludeBoolean AndAlso DsIsOneOf(sTypeName, {"Boolean", "Bit", "YesNo"}) Then Return True
        If bIncludeDate AndAlso DateTimeFieldType(sTypeName) Then Return True
        Return False
    End Function

    Public Function NumericOrDateFieldType(sTypeName As String) As Boolean
        Return NumericFieldType(sTypeName, False, True)
    End Function

    ''' <summary>True when dt has a column named sField (names compare ignoring case). sField may list
    ''' several names joined by sDelim, and then all must exist. With sFieldType given, each column's
    ''' DataType.Name must also equal it.</summary>
    Public Function FieldExistsInDataTable(dt As DataTable, sField As String, sFieldType As String, sDelim As String) As Boolean
        Dim a_sFields As String()
        If dt Is Nothing OrElse Trim(sField) = "" Then Return False
        If sDelim > "" Then
            a_sFields = Split(sField, sDelim)
        Else
            a_sFields = New String() {sField}
        End If
        For Each sName As String In a_sFields
            sName = Trim(sName)
            If Not dt.Columns.Contains(sName) Then Return False
            If sFieldType > "" AndAlso Not DsIsOneOf(dt.Columns(sName).DataType.Name, {sFieldType}) Then Return False
        Next
        Return True
    End Function

    ' The row a caller means: the row whose sKeyField text is sKeyValue when sKeyField is given and
    ' such a row exists; else row iRow when it is in range; else the current row (see the top).
    Private Function DsPickRow(dt As DataTable, iRow As Integer, sKeyField As String, sKeyValue As String) As DataRow
        Dim sSessionKey As String = ""
        Dim iKeyCol As Integer

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        If sKeyField > "" AndAlso dt.Columns.Contains(sKeyField) Then
            For Each oRow As DataRow In dt.Rows
                If oRow(sKeyField).ToString() = sKeyValue Then Return oRow
            Next
        End If
        If iRow >= 0 And iRow < dt.Rows.Count Then Return dt.Rows(iRow)

        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            sSessionKey = CStr(HttpContext.Current.Session(dt.TableName & "|KeyFieldValue"))
            Dim sSelectedRow As String = HttpContext.Current.Request.Form("hidTag")
            If sSelectedRow Like "*SelectedRow:*=?*" Then sSessionKey = Mid(sSelectedRow, InStr(sSelectedRow, "=") + 1)
        End If
        If sSessionKey > "" And dt.Columns.Count > 0 Then
            iKeyCol = IIf(dt.Columns.Contains("ID"), dt.Columns.IndexOf("ID"), 0)
            For Each oRow As DataRow In dt.Rows
                If oRow(iKeyCol).ToString() = sSessionKey Then Return oRow
            Next
        End If
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' Value of sField in a row of dt as text: row iRow (-1 or out of range: the current row), or the
    ''' row whose sKeyField text equals sKeyValue when sKeyField is given. A missing table, row or
    ''' field gives oDefault. DBNull gives sNullText; a Byte[] value gives "".
    ''' Then, in this order: numbers are rounded to iDecimals places (-1 leaves them), sFormat is
    ''' applied with Format(), bTrim trims, bReplaceNbsp turns "&amp;nbsp;" into a space (so a lone
    ''' "&amp;nbsp;" gives ""), bHtmlEncode / bUrlEncode encode, and bSqlQuote wraps the text in
    ''' single quotes with inner quotes doubled.
    ''' </summary>
    Public Function GetFieldValue(dt As DataTable, sField As String, Optional iRow As Integer = -1,
                                  Optional sKeyField As String = "", Optional sKeyValue As String = "",
                                  Optional bReplaceNbsp As Boolean = False, Optional oDefault As Object = Nothing,
                                  Optional bTrim As Boolean = False, Optional bHtmlEncode As Boolean = False,
                                  Optional sFormat As String = "", Optional bUrlEncode As Boolean = False,
                                  Optional sNullText As String = "", Optional bSqlQuote As Boolean = False,
                                  Optional iDecimals As Integer = -1) As Object
        Dim oRow As DataRow
        Dim oValue As Object
        Dim sValue As String

        If dt Is Nothing OrElse Not dt.Columns.Contains(sField) Then Return oDefault
        oRow = DsPickRow(dt, iRow, sKeyField, sKeyValue)
        If oRow Is Nothing Then Return oDefault

        oValue = oRow(sField)
        If IsDBNull(oValue) Then Return sNullText
        If TypeOf oValue Is Byte() Then Return ""

        If iDecimals >= 0 Then
            If TypeOf oValue Is Decimal Then
                oValue = Math.Round(CDec(oValue), Math.Min(iDecimals, 28))
            ElseIf TypeOf oValue Is Double Or TypeOf oValue Is Single Then
                oValue = Math.Round(CDbl(oValue), Math.Min(iDecimals, 15))
            End If
        End If
        If sFormat > "" Then
            sValue = Format(oValue, sFormat)
        Else
            sValue = CStr(oValue)
        End If

        If bTrim Then sValue = Trim(sValue)
        If bReplaceNbsp Then sValue = IIf(Trim(sValue) = "&nbsp;", "", Replace(sValue, "&nbsp;", " "))
        If bHtmlEncode Then sValue = HttpUtility.HtmlEncode(sValue)
        If bUrlEncode Then sValue = HttpUtility.UrlEncode(sValue)
        If bSqlQuote Then sValue = "'" & Replace(sValue, "'", "''") & "'"
        Return sValue
    End Function

    ''' <summary>
    ''' A row of dt as text: "Field=Value" pairs joined by sDelim when bWithNames, else the values
    ''' joined by sDelim; DBNull and Byte[] values give "". The row is iRow (-1 or out of range: the
    ''' current row). With bCurrentRowFirst the row whose key ("ID", else the first column) equals the
    ''' session's "&lt;table&gt;|KeyFieldValue" (else the "ID=" of the session's "MainTableLine", the
    ''' grid's selected item) wins over iRow, since a grid's item index is only the position on its
    ''' page. An empty or missing table gives "".
    ''' </summary>
    Public Function GetRecordString(dt As DataTable, sDelim As String, bWithNames As Boolean, iRow As Integer,
                                    bCurrentRowFirst As Boolean) As String
        Dim oRow As DataRow
        Dim sKeyField As String = ""
        Dim sKeyValue As String = ""
        Dim sValue As String
        Dim sResult As String = ""
        Dim i As Integer

        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return ""
        If bCurrentRowFirst AndAlso HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then
            sKeyValue = CStr(HttpContext.Current.Session(dt.TableName & "|KeyFieldValue"))
            ' Without a kept key (a new page), the grid's selected item as it was bound, in "MainTableLine".
            If sKeyValue = "" Then sKeyValue = ReadTag(CStr(HttpContext.Current.Session("MainTableLine")), "ID", "", "=", "|", "", True)
            If sKeyValue > "" Then sKeyField = IIf(dt.Columns.Contains("ID"), "ID", dt.Columns(0).ColumnName)
        End If
        oRow = DsPickRow(dt, iRow, sKeyField, sKeyValue)
        If oRow Is Nothing Then Return ""

        For i = 0 To dt.Columns.Count - 1
            If IsDBNull(oRow(i)) OrElse TypeOf oRow(i) Is Byte() Then
                sValue = ""
            Else
                sValue = CStr(oRow(i))
            End If
            If bWithNames Then sValue = dt.Columns(i).ColumnName & "=" & sValue
            sResult &= IIf(i > 0, sDelim, "") & sValue
        Next
        Return sResult
    End Function

    ' Splits a field name into its words: at "_", spaces, digits and lower-to-upper case changes.
    ' "DiseasePic1" gives {"Disease", "Pic"}.
    Private Function DsNameWords(sField As String) As List(Of String)
        Dim lstWords As New List(Of String)
        Dim sWord As String = ""
        Dim ch As Char
        For Each ch In CStr(sField)
            If Char.IsLetter(ch) Then
                If Char.IsUpper(ch) AndAlso sWord > "" AndAlso Char.IsLower(sWord(sWord.Length - 1)) Then
                    lstWords.Add(sWord)
                    sWord = ""
                End If
                sWord &= ch
            ElseIf sWord > "" Then
                lstWords.Add(sWord)
                sWord = ""
            End If
        Next
        If sWord > "" Then lstWords.Add(sWord)
        Return lstWords
    End Function

    ' True when the field name is named by one of a_sWords (ignoring case): with bByLastWord the
    ' name's last word must be one ("ScanFile" yes, "FileName" no); else any part of the name may
    ' hold one. With sFieldType given, the type must be binary as well.
    Private Function DsNamedBy(sField As String, sFieldType As String, bByLastWord As Boolean, a_sWords As String()) As Boolean
        Dim lstWords As List(Of String)
        If Trim(CStr(sField)) = "" Then Return False
        If sFieldType > "" AndAlso Not DsIsOneOf(sFieldType, m_a_sBinaryTypes) Then Return False
        If bByLastWord Then
            lstWords = DsNameWords(sField)
            Return lstWords.Count > 0 AndAlso DsIsOneOf(lstWords(lstWords.Count - 1), a_sWords)
        End If
        For Each sWord As String In a_sWords
            If sField.IndexOf(sWord, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>True for a picture field: its name says picture (Pic, Picture, Photo, Image, Foto,
    ''' Logo, ...). bByLastWord: the name's last word must say it ("DiseasePic1"), else any part may.
    ''' With sFieldType given, the type must be binary (Byte[], Image, VarBinary, ...).</summary>
    Public Function IsPicField(sField As String, sFieldType As String, bByLastWord As Boolean) As Boolean
        Return DsNamedBy(sField, sFieldType, bByLastWord, m_a_sPicWords)
    End Function

    ''' <summary>True for a file field: its name says file (File, Doc, Document, Attachment, Scan,
    ''' ...); the arguments work as in IsPicField.</summary>
    Public Function IsFileField(sField As String, sFieldType As String, bByLastWord As Boolean) As Boolean
        Return DsNamedBy(sField, sFieldType, bByLastWord, m_a_sFileWords)
    End Function

    ''' <summary>True for a calculated (read-only) field: its name ends with "Calc", digits after it
    ''' allowed ("AgeNowCalc", "MoneySumCalc", "TotalCalc2").</summary>
    Public Function IsCalcField(sField As String) As Boolean
        Dim sName As String = Trim(CStr(sField)).TrimEnd("0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c)
        Return sName.Length > 4 AndAlso sName.EndsWith("Calc", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A display format guessed from a field's name and type, in the names TranslateFormatInEng
    ''' takes: date types named *DateTime give "dd.mm.yyyy hh:mm", named *Time "hh:mm", named
    ''' *Date / Date* / *DT "dd.mm.yyyy"; numeric types whose name has a money word (Sum, Price,
    ''' Amount, Total, Cost, Money, ...) give "Standard". Anything else gives sDefault.
    ''' </summary>
    Public Function GuessFieldFormatByFieldName(sField As String, sFieldType As String, sDefault As String) As String
        Dim lstWords As List(Of String) = DsNameWords(sField)
        Dim sLast As String
        If lstWords.Count = 0 Then Return sDefault
        sLast = lstWords(lstWords.Count - 1)

        If DateTimeFieldType(sFieldType) Then
            If sLast.Equals("Time", StringComparison.OrdinalIgnoreCase) Then
                If lstWords.Count > 1 AndAlso lstWords(lstWords.Count - 2).Equals("Date", StringComparison.OrdinalIgnoreCase) Then
                    Return "dd.mm.yyyy hh:mm"
                End If
                Return "hh:mm"
            End If
            If DsIsOneOf(sLast, {"Date", "DT", "Дата"}) OrElse DsIsOneOf(lstWords(0), {"Date", "Дата"}) Then
                Return "dd.mm.yyyy"
            End If
        ElseIf NumericFieldType(sFieldType, False, False) Then
            For Each sWord As String In lstWords
                If DsIsOneOf(sWord, {"Sum", "Price", "Amount", "Total", "Cost", "Money", "Income", "Debit",
                                    "Credit", "Balance", "Salary", "Payment", "Сумма", "Цена", "Стоимость"}) Then
                    Return "Standard"
                End If
            Next
        End If
        Return sDefault
    End Function

    ''' <summary>
    ''' The extended property sKey of a DataSet, DataTable or DataColumn (any object with
    ''' ExtendedProperties): as text, "" when the object or the property is missing; with
    ''' bBoolean as a Boolean ("1", "-1", "True", "Yes", "Да" give True, anything else False).
    ''' </summary>
    Public Function ReadExtendedProperty(oSource As Object, sKey As String, bBoolean As Boolean) As Object
        Dim sValue As String = ""
        Dim oValue As Object = Nothing

        If oSource IsNot Nothing Then
            If oSource.ExtendedProperties.ContainsKey(sKey) Then oValue = oSource.ExtendedProperties(sKey)
        End If
        If oValue IsNot Nothing AndAlso Not IsDBNull(oValue) Then sValue = CStr(oValue)

        If bBoolean Then
            Return DsIsOneOf(Trim(sValue), {"1", "-1", "True", "Yes", "Да"})
        End If
        Return sValue
    End Function

    ' Replaces every sOpen & Field & sClose (also sOpen & Table.Field & sClose, Table being dt's
    ' name) whose Field is a column of dt by the current row's value (DBNull: sNullText), URL-
    ' encoded with bUrlEncode. Names that are not columns stay as they are.
    Private Function DsReplaceFieldBookmarks(sText As String, dt As DataTable, sNullText As String, sOpen As String,
                                             sClose As String, bUrlEncode As Boolean) As String
        Dim oRow As DataRow
        Dim sValue As String
        Dim sName As String

        ' Before the grid is bound in a request, the rows it showed last are those of the row it keeps
        ' in the session.
        If dt Is Nothing AndAlso HttpContext.Current IsNot Nothing AndAlso TypeOf HttpContext.Current.Session("MainTableRow") Is DataRow Then
            dt = CType(HttpContext.Current.Session("MainTableRow"), DataRow).Table
        End If
        If sText = "" OrElse dt Is Nothing Then Return sText
        oRow = DsPickRow(dt, -1, "", "")
        If oRow Is Nothing Then Return sText

        For Each oCol As DataColumn In dt.Columns
            If IsDBNull(oRow(oCol)) Then
                sValue = sNullText
            ElseIf TypeOf oRow(oCol) Is Byte() Then
                sValue = ""
            Else
                sValue = CStr(oRow(oCol))
                If bUrlEncode Then sValue = HttpUtility.UrlEncode(sValue)
            End If
            For Each sName In New String() {oCol.ColumnName, dt.TableName & "." & oCol.ColumnName}
                sText = Replace(sText, sOpen & sName & sClose, sValue, 1, -1, CompareMethod.Text)
            Next
        Next
        Return sText
    End Function

    ''' <summary>
    ''' Replaces every "&lt;Field&gt;" in sText whose Field is a column of dt by the value of that
    ''' field in the current row (DBNull gives sNullText); unknown names stay. sOpen and sClose
    ''' name other brackets than "&lt;" and "&gt;" ("" keeps those).
    ''' </summary>
    Public Function ReplaceSomethingInAngles(sText As String, dt As DataTable, Optional sNullText As String = "NULL",
                                             Optional sOpen As String = "", Optional sClose As String = "") As String
        Return DsReplaceFieldBookmarks(sText, dt, sNullText, IIf(sOpen > "", sOpen, "<"), IIf(sClose > "", sClose, ">"), False)
    End Function

    ''' <summary>
    ''' Replaces every "&lt;Field&gt;" in a URL by the current row's value of that field of dt
    ''' (DBNull gives ""), URL-encoded when bEncode; unknown names stay.
    ''' </summary>
    Public Function ReplaceBookmarksInUrl(sUrl As String, dt As DataTable, bEncode As Boolean) As String
        Return DsReplaceFieldBookmarks(sUrl, dt, "", "<", ">", bEncode)
    End Function

End Module
