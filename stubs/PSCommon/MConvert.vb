' Stand-in for the maker's helper library PSCommon (module MConvert): only the members DalnoTix calls.

' Conversions of colour settings into the colours that web control styles take.
Public Module MConvert

    ''' <summary>The colour a setting names: a colour name ("Red", "LightGray"), "#rrggbb" or
    ''' "#rgb" (also without "#"), or a whole number as an OLE colour (&amp;HBBGGRR).
    ''' Color.Empty (no colour) for empty or unknown text.</summary>
    Public Function ConvertColorToHtml(ByVal sColor As String) As Color
        sColor = Trim(sColor)
        If sColor = "" Then Return Color.Empty
        If Not (sColor Like "*[!0-9]*") Then
            Return ColorTranslator.FromOle(CInt(Val(sColor)))
        End If
        If Not sColor.StartsWith("#") AndAlso (sColor Like "[0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f]" OrElse
                                                sColor Like "[0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f][0-9A-Fa-f]") Then
            sColor = "#" & sColor
        End If
        Try
            Return ColorTranslator.FromHtml(sColor)
        Catch
            Return Color.Empty
        End Try
    End Function

End Module
