' Stand-in for the maker's helper library PSCommon (module MLocalization): only the members DalnoTix calls.

' Format names and patterns as kept in the settings (Russian or English names, Access-style
' patterns such as "dd.mm.yyyy" or "#,##0.00") turned into .NET format strings.
Public Module MLocalization

    ''' <summary>The .NET format string, usable in "{0:&lt;fmt&gt;}" and in VB Format(), for a
    ''' format name or pattern kept in the settings. Named formats (Russian or English, any case):
    ''' Основной/Standard "#,##0.00", Общий/General Number "G", Денежный/Currency "C2",
    ''' Евро/Euro "#,##0.00 €", Фиксированный/Fixed "0.00", Процентный/Percent "0.00%",
    ''' Экспоненциальный/Scientific "0.00E+00", Полный формат даты/General Date
    ''' "dd.MM.yyyy HH:mm:ss", Длинный формат даты/Long Date "d MMMM yyyy", Средний формат
    ''' даты/Medium Date "dd-MMM-yy", Краткий формат даты/Short Date "dd.MM.yyyy", Длинный формат
    ''' времени/Long Time "HH:mm:ss", Средний формат времени/Medium Time "hh:mm tt", Краткий
    ''' формат времени/Short Time "HH:mm"; the Boolean ones (Да/Нет, Yes/No, True/False, On/Off)
    ''' give "". A .NET standard format ("N2", "d") stays. In a custom date or time pattern "m"
    ''' and "mm" are the minutes after an hour or before seconds and the month elsewhere ("M",
    ''' "MM"), "mmm"/"mmmm" the month's name, "n"/"nn" the minutes, hours are 24-hour "H"/"HH"
    ''' unless "AM/PM" (which becomes "tt") or "A/P" ("t") is there; quoted and escaped text
    ''' stays. A number pattern stays as it is.</summary>
    Public Function TranslateFormatInEng(ByVal sFormat As String) As String
        If sFormat Is Nothing Then Return ""
        Dim sName As String = LCase(Trim(sFormat))
        Select Case sName
            Case "основной", "standard", "стандартный", "с разделителями разрядов" : Return "#,##0.00"
            Case "общий", "general number" : Return "G"
            Case "денежный", "currency" : Return "C2"
            Case "евро", "euro" : Return "#,##0.00 €"
            Case "фиксированный", "fixed" : Return "0.00"
            Case "процентный", "percent" : Return "0.00%"
            Case "экспоненциальный", "scientific" : Return "0.00E+00"
            Case "полный формат даты", "general date" : Return "dd.MM.yyyy HH:mm:ss"
            Case "длинный формат даты", "long date" : Return "d MMMM yyyy"
            Case "средний формат даты", "medium date" : Return "dd-MMM-yy"
            Case "краткий формат даты", "short date" : Return "dd.MM.yyyy"
            Case "длинный формат времени", "long time" : Return "HH:mm:ss"
            Case "средний формат времени", "medium time" : Return "hh:mm tt"
            Case "краткий формат времени", "short time" : Return "HH:mm"
            Case "да/нет", "yes/no", "true/false", "on/off", "вкл/выкл" : Return ""
        End Select
        If Regex.IsMatch(sFormat, "^[A-Za-z]\d{0,2}$") Then Return sFormat

        ' Split into pieces: literal text as it is, and runs of one date letter as "?" & letter
        ' & run (e.g. "?m2"), so that each minute-or-month run can look at its neighbours.
        Dim lstPieces As New List(Of String)
        Dim bTwelveHours As Boolean = False
        Dim i As Integer = 0
        Do While i < sFormat.Length
            Dim c As Char = sFormat(i)
            Dim cLow As Char = Char.ToLowerInvariant(c)
            If c = """"c OrElse c = "'"c Then
                Dim iClose As Integer = sFormat.IndexOf(c, i + 1)
                If iClose < 0 Then iClose = sFormat.Length - 1
                lstPieces.Add(sFormat.Substring(i, iClose - i + 1))
                i = iClose + 1
            ElseIf c = "\"c AndAlso i + 1 < sFormat.Length Then
                lstPieces.Add(sFormat.Substring(i, 2))
                i += 2
            ElseIf String.Compare(sFormat, i, "AM/PM", 0, 5, StringComparison.OrdinalIgnoreCase) = 0 Then
                lstPieces.Add("tt")
                bTwelveHours = True
                i += 5
            ElseIf String.Compare(sFormat, i, "A/P", 0, 3, StringComparison.OrdinalIgnoreCase) = 0 Then
                lstPieces.Add("t")
                bTwelveHours = True
                i += 3
            ElseIf "dmyhns".IndexOf(cLow) >= 0 Then
                Dim iLen As Integer = 1
                Do While i + iLen < sFormat.Length AndAlso Char.ToLowerInvariant(sFormat(i + iLen)) = cLow
                    iLen += 1
                Loop
                lstPieces.Add("?" & cLow & iLen)
                i += iLen
            Else
                lstPieces.Add(c)
                i += 1
            End If
        Loop
        If Not lstPieces.Exists(Function(s As String) s.StartsWith("?")) Then Return sFormat

        Dim sb As New StringBuilder
        For i = 0 To lstPieces.Count - 1
            Dim sPiece As String = lstPieces(i)
            If Not sPiece.StartsWith("?") Then
                sb.Append(sPiece)
                Continue For
            End If
            Dim iLen As Integer = CInt(sPiece.Substring(2))
            Select Case sPiece(1)
                Case "d"c : sb.Append("d"c, Math.Min(iLen, 4))
                Case "y"c : sb.Append(If(iLen >= 3, "yyyy", New String("y"c, iLen)))
                Case "h"c : sb.Append(If(bTwelveHours, "h"c, "H"c), Math.Min(iLen, 2))
                Case "n"c : sb.Append("m"c, Math.Min(iLen, 2))
                Case "s"c : sb.Append("s"c, Math.Min(iLen, 2))
                Case "m"c
                    ' Minutes when the nearest date letter before is an hour or the nearest
                    ' after is a second; the month otherwise.
                    Dim sBefore As String = ""
                    Dim sAfter As String = ""
                    For j As Integer = i - 1 To 0 Step -1
                        If lstPieces(j).StartsWith("?") Then sBefore = lstPieces(j) : Exit For
                    Next
                    For j As Integer = i + 1 To lstPieces.Count - 1
                        If lstPieces(j).StartsWith("?") Then sAfter = lstPieces(j) : Exit For
                    Next
                    If iLen <= 2 AndAlso (sBefore Like "?h*" OrElse sAfter Like "?s*") Then
                        sb.Append("m"c, iLen)
                    Else
                        sb.Append("M"c, Math.Min(iLen, 4))
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

End Module
