' Stand-in for the maker's helper library PSCommon (module MNumbers): only the members DalnoTix calls.

' Tolerant conversions of values that come from forms, grid cells and settings: Nothing, DBNull
' and empty text never throw, numbers may use "," or "." as decimal separator and spaces as
' thousands separators, flags may be written as 1/0, True/False, Да/Нет, Yes/No or on/off.
Public Module MNumbers

    ''' <summary>Reads a flag: a Boolean as it is, a number as non-zero, the words
    ''' True/Yes/Да/On/Y/Д (any case) as True. Nothing, DBNull, empty and other text give
    ''' False.</summary>
    Public Function CBoolPS(ByVal vValue As Object) As Boolean
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return False
        If TypeOf vValue Is Boolean Then Return CBool(vValue)
        Dim sValue As String = Trim(CStr(vValue))
        If sValue = "" Then Return False
        Select Case LCase(sValue)
            Case "true", "yes", "да", "on", "y", "д"
                Return True
            Case "false", "no", "нет", "off", "n", "н"
                Return False
        End Select
        Dim dValue As Double
        If Double.TryParse(sValue.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then
            Return dValue <> 0
        End If
        Return False
    End Function

    ''' <summary>The value as text, or sDefault when it is missing: Nothing, DBNull or empty
    ''' text (and also zero when bZeroIsEmpty).</summary>
    Public Function GetValid(ByVal vValue As Object, Optional ByVal sDefault As String = "",
                             Optional ByVal bZeroIsEmpty As Boolean = False) As String
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return sDefault
        Dim sValue As String = CStr(vValue)
        If sValue = "" Then Return sDefault
        If bZeroIsEmpty AndAlso IsNumeric(sValue) AndAlso Val(Replace(sValue, ",", ".")) = 0 Then Return sDefault
        Return sValue
    End Function

    ''' <summary>The absolute value of a number; a Boolean counts as 1 (True) or 0 (False), so
    ''' the result can be written into a script as a number.</summary>
    Public Function MyAbs(ByVal vValue As Object) As Double
        If TypeOf vValue Is Boolean Then Return IIf(CBool(vValue), 1, 0)
        Return Math.Abs(CDbl(MyCDbl(vValue, 0)))
    End Function

    ''' <summary>Reads a date from text the way people type it: "dd.MM.yyyy", "d.M.yy",
    ''' "yyyy-MM-dd", "dd-MM-yyyy", "yyyyMMdd", each optionally followed by a time, else by the
    ''' current culture. Gives a Date, or the value unchanged when it is no date.</summary>
    Public Function MyCDate(ByVal vValue As Object) As Object
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return vValue
        If TypeOf vValue Is Date Then Return vValue
        Dim sValue As String = Trim(CStr(vValue))
        Dim dtResult As Date
        Dim asFormats() As String = {"dd.MM.yyyy", "d.M.yyyy", "dd.MM.yy", "d.M.yy",
            "dd.MM.yyyy HH:mm", "d.M.yyyy H:mm", "dd.MM.yyyy HH:mm:ss", "d.M.yyyy H:mm:ss",
            "dd.MM.yy HH:mm", "dd.MM.yy HH:mm:ss",
            "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss",
            "dd-MM-yyyy", "d-M-yyyy", "dd-MM-yyyy HH:mm:ss", "yyyyMMdd"}
        If Date.TryParseExact(sValue, asFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtResult) Then Return dtResult
        If Date.TryParse(sValue, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, dtResult) Then Return dtResult
        Return vValue
    End Function

    ''' <summary>Reads a number from text such as "1 234,56", "1,234.56", "12.5" or "-3":
    ''' spaces (also non-breaking ones and "&amp;nbsp;") are dropped; of "," and "." the last
    ''' one is the decimal separator, and a separator met more than once separates thousands.
    ''' Gives a Double, or vDefault when the value is missing or no number.</summary>
    Public Function MyCDbl(ByVal vValue As Object, Optional ByVal vDefault As Object = 0) As Object
        If vValue Is Nothing OrElse IsDBNull(vValue) OrElse TypeOf vValue Is Boolean Then Return vDefault
        If IsNumeric(vValue) AndAlso Not TypeOf vValue Is String Then Return CDbl(vValue)
        Dim sValue As String = CStr(vValue).Replace("&nbsp;", "").Replace(ChrW(160), "").Replace(ChrW(8239), "").Replace(" ", "")
        Dim iComma As Integer = sValue.LastIndexOf(","c)
        Dim iDot As Integer = sValue.LastIndexOf("."c)
        If iComma >= 0 AndAlso iDot >= 0 Then
            ' Both separators: the one that comes last is the decimal one.
            If iComma > iDot Then
                sValue = sValue.Replace(".", "").Replace(",", ".")
            Else
                sValue = sValue.Replace(",", "")
            End If
        ElseIf iComma >= 0 Then
            sValue = IIf(sValue.IndexOf(","c) <> iComma, sValue.Replace(",", ""), sValue.Replace(",", "."))
        ElseIf iDot >= 0 AndAlso sValue.IndexOf("."c) <> iDot Then
            sValue = sValue.Replace(".", "")
        End If
        Dim dValue As Double
        If Double.TryParse(sValue, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return dValue
        Return vDefault
    End Function

    ''' <summary>Reads a whole number the way MyCDbl reads a number, rounded (to even, as CLng
    ''' does); 0 when the value is missing or no number.</summary>
    Public Function MyCInt(ByVal vValue As Object) As Long
        If TypeOf vValue Is Boolean Then Return IIf(CBool(vValue), 1, 0)
        Return CLng(MyCDbl(vValue, 0))
    End Function

End Module
