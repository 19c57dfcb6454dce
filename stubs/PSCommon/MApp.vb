' Stand-in for the maker's helper library PSCommon (module MApp): only the members DalnoTix calls.

' Application-level helpers: the postback argument of a user-defined button and small numeric
' guards used when laying out controls.
Public Module MApp

    ''' <summary>Splits a user-defined button's postback argument "UDB_&lt;type&gt;_&lt;udb&gt;_&lt;key&gt;"
    ''' (built by the grid's toolbar) into its parts: sButtonName_out gets the prefix "UDB",
    ''' sOption_out the type (which holds no "_"), sValue_out the udb text (which may hold "_")
    ''' and sLastID_out the record key, the text after the last "_". Returns False, leaving the
    ''' out-arguments empty, when the argument does not start with "UDB_".</summary>
    Public Function ParseUdbButtonLine(ByVal sLine As String, ByRef sButtonName_out As String,
                                       ByRef sOption_out As String, ByRef sValue_out As String,
                                       ByRef sLastID_out As String) As Boolean
        sButtonName_out = ""
        sOption_out = ""
        sValue_out = ""
        sLastID_out = ""
        If sLine Is Nothing OrElse Not sLine.StartsWith("UDB_", StringComparison.Ordinal) Then Return False

        sButtonName_out = "UDB"
        Dim sRest As String = sLine.Substring(4)
        Dim iPos As Integer = sRest.IndexOf("_"c)
        If iPos < 0 Then
            ' Only the type is there.
            sOption_out = sRest
            Return True
        End If
        sOption_out = sRest.Substring(0, iPos)
        sRest = sRest.Substring(iPos + 1)

        iPos = sRest.LastIndexOf("_"c)
        If iPos < 0 Then
            ' "UDB_<type>_<key>": no udb text.
            sLastID_out = sRest
        Else
            sValue_out = sRest.Substring(0, iPos)
            sLastID_out = sRest.Substring(iPos + 1)
        End If
        Return True
    End Function

    ''' <summary>The value, raised to vMin when it is smaller (a size or an index that must not
    ''' drop below a floor).</summary>
    Public Function fNoLess(ByVal vValue As Double, ByVal vMin As Double) As Double
        Return Math.Max(vValue, vMin)
    End Function

End Module
