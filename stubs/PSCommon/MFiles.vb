' Stand-in for the maker's helper library PSCommon (module MFiles): only the members DalnoTix calls.

' File and folder helpers. Paths written Windows-style ("C:\Site\Images\x.gif") by settings or
' session values are also tried with "/" separators where the system uses "/".
Public Module MFiles

    ''' <summary>The folder and the file name joined into one path.</summary>
    Public Function BuildPath(ByVal sFolder As String, ByVal sFileName As String) As String
        If sFolder = "" Then Return sFileName
        If sFileName = "" Then Return sFolder
        Return Path.Combine(sFolder, sFileName)
    End Function

    ''' <summary>Creates the folder (with any missing parents). Returns its full path, or "" when
    ''' no folder is named or it cannot be created.</summary>
    Public Function CreateFolder(ByVal sFolder As String) As String
        If Trim(sFolder) = "" Then Return ""
        Try
            Return Directory.CreateDirectory(sFolder).FullName
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>True when the folder exists.</summary>
    Public Function FolderExists(ByVal sFolder As String) As Boolean
        If Trim(sFolder) = "" Then Return False
        Return Directory.Exists(sFolder) OrElse
            (Path.DirectorySeparatorChar = "/"c AndAlso Directory.Exists(sFolder.Replace("\", "/")))
    End Function

    ''' <summary>True when the file exists.</summary>
    Public Function FileExists(ByVal sFile As String) As Boolean
        If Trim(sFile) = "" Then Return False
        Return File.Exists(sFile) OrElse
            (Path.DirectorySeparatorChar = "/"c AndAlso File.Exists(sFile.Replace("\", "/")))
    End Function

    ''' <summary>Writes the bytes to the file, replacing it when it exists.</summary>
    Public Sub FromArrayToFile(ByVal abBytes As Byte(), ByVal sFile As String)
        File.WriteAllBytes(sFile, abBytes)
    End Sub

    ''' <summary>The file name without its folder ("C:\Docs\a.rtf" and "/docs/a.rtf" give
    ''' "a.rtf").</summary>
    Public Function GetShortFileName(ByVal sFile As String) As String
        If sFile Is Nothing Then Return ""
        Return sFile.Substring(sFile.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
    End Function

    ''' <summary>A bare or relative file name placed in sFolder; a rooted path, or any name when
    ''' no folder is given, stays as it is.</summary>
    Public Function EnsureFullFileName(ByVal sFileName As String, ByVal sFolder As String) As String
        If sFileName = "" OrElse sFolder = "" OrElse Path.IsPathRooted(sFileName) Then Return sFileName
        Return Path.Combine(sFolder, sFileName)
    End Function

    ''' <summary>The file path that text starts with, up to the end of its extension, with any
    ''' enclosing quotes dropped: "Шаблон.rtf, FileFormula:=..." gives "Шаблон.rtf" and
    ''' sExt_out ".rtf". Text with no path and extension at its start gives its part before the
    ''' first comma, trimmed, and sExt_out "".</summary>
    Public Function GetStartingFilePath(ByVal sText As String, Optional ByRef sExt_out As String = "") As String
        sExt_out = ""
        If sText Is Nothing Then Return ""
        ' A name formula such as 'Doc_' + [ID] + '.rtf' (its apostrophes may come as Chr(145)) is kept
        ' whole, up to the quote that closes its extension.
        Dim m As Match = Regex.Match(sText, "^\s*(?<path>[""'‘’][^""'‘’]*[""'‘’]\s*[+&].*?(?<ext>\.[\p{L}\p{N}]+)[""'‘’])")
        If m.Success Then
            sExt_out = m.Groups("ext").Value
            Return m.Groups("path").Value
        End If
        ' An optional opening quote, then the shortest text without quotes that ends in
        ' ".letters" followed by no letter, digit or path separator.
        m = Regex.Match(sText, "^\s*[""'‘’]?(?<path>[^""'‘’]*?(?<ext>\.[\p{L}\p{N}]+))(?=[^\p{L}\p{N}/\\]|$)")
        If m.Success Then
            sExt_out = m.Groups("ext").Value
            Return Trim(m.Groups("path").Value)
        End If
        Dim iComma As Integer = sText.IndexOf(","c)
        If iComma >= 0 Then sText = sText.Substring(0, iComma)
        Return Trim(sText)
    End Function

    ''' <summary>The web address of a file kept in sFolder (sFileName may also be a full path).
    ''' A file under the site's folder gets the address of the site (scheme and host taken from
    ''' sRequestUrl) plus its path from the site's folder; any other file gets a file: URL. A
    ''' name that is already a URL is returned as it is.</summary>
    Public Function TranslateToWebUrl(ByVal sFolder As String, ByVal sFileName As String, ByVal sRequestUrl As String) As String
        If sFileName = "" Then Return ""
        If sFileName.Contains("://") Then Return sFileName

        Dim sFull As String = Path.GetFullPath(EnsureFullFileName(sFileName, sFolder))
        Dim sSite As String = HttpRuntime.AppDomainAppPath
        If sSite > "" Then
            sSite = Path.GetFullPath(sSite).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If sFull.StartsWith(sSite, StringComparison.OrdinalIgnoreCase) Then
                Dim asParts() As String = sFull.Substring(sSite.Length).Replace("\", "/").Split("/"c)
                For i As Integer = 0 To asParts.Length - 1
                    asParts(i) = Uri.EscapeDataString(asParts(i))
                Next
                Dim sPath As String = (HttpRuntime.AppDomainAppVirtualPath & "").TrimEnd("/"c) & "/" & String.Join("/", asParts)
                Dim oBase As Uri = Nothing
                If Uri.TryCreate(sRequestUrl, UriKind.Absolute, oBase) Then Return New Uri(oBase, sPath).AbsoluteUri
                Return sPath
            End If
        End If
        Return New Uri(sFull).AbsoluteUri
    End Function

End Module
