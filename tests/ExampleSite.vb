''' <summary>
''' Starts the example site with example/start on a free loopback port, served from a copy of the example with the
''' test's own page beside it, and speaks HTTP to it as a browser would: a GET, then postbacks that carry the page's
''' hidden state fields and the session cookie.
''' </summary>
Public Class ExampleSite
    Implements IDisposable

    Private ReadOnly m_oProcess As Process
    Public ReadOnly BaseUrl As String
    Public ReadOnly SiteFolder As String

    Public Sub New()
        Dim sRoot As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sRoot, "example", "start"))
            sRoot = Path.GetDirectoryName(sRoot.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        SiteFolder = Path.Combine(Path.GetTempPath(), "dalnotix-site-" & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(sRoot, "example"), SiteFolder)
        File.Copy(Path.Combine(sRoot, "tests", "HostCalls.aspx"), Path.Combine(SiteFolder, "HostCalls.aspx"))
        File.Copy(GetType(ExampleSite).Assembly.Location, Path.Combine(SiteFolder, "bin", "Tests.dll"))
        Dim oInfo As New ProcessStartInfo("bash", String.Format("""{0}"" {1} ""{2}""", Path.Combine(sRoot, "example", "start"), FreePort(), SiteFolder))
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        m_oProcess = Process.Start(oInfo)
        BaseUrl = m_oProcess.StandardOutput.ReadLine()
        If BaseUrl Is Nothing Then Throw New InvalidOperationException("example/start printed no address")
        BaseUrl = BaseUrl.Substring(0, BaseUrl.LastIndexOf("/"c) + 1)
        Dim dtUntil As DateTime = Now.AddMinutes(3)
        Do
            Try
                If New Browser(Me).Open("Default.aspx").Contains("form1") Then Exit Do
            Catch ex As Exception When Now < dtUntil
            End Try
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Private Shared Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each sFile As String In Directory.GetFiles(sFrom)
            File.Copy(sFile, Path.Combine(sTo, Path.GetFileName(sFile)))
        Next
        For Each sFolder As String In Directory.GetDirectories(sFrom)
            If Path.GetFileName(sFolder) <> "obj" Then CopyFolder(sFolder, Path.Combine(sTo, Path.GetFileName(sFolder)))
        Next
    End Sub

    ''' <summary>A port whose next one is free too (the fastcgi server's).</summary>
    Private Shared Function FreePort() As Integer
        Dim oRandom As New Random()
        Do
            Dim iPort As Integer = oRandom.Next(20000, 40000)
            Try
                For Each i As Integer In {iPort, iPort + 1}
                    Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, i)
                    oListener.Start()
                    oListener.Stop()
                Next
                Return iPort
            Catch ex As Sockets.SocketException
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & m_oProcess.Id).WaitForExit()
        m_oProcess.WaitForExit(20000)
        Directory.Delete(SiteFolder, True)
    End Sub
End Class

''' <summary>One user's browser: its own session cookie, the last page it got, and the page's hidden fields.</summary>
Public Class Browser
    Private ReadOnly m_oSite As ExampleSite
    Private ReadOnly m_oClient As HttpClient
    Public Page As String = ""
    Public Url As String = ""
    Public Location As String = ""
    ''' <summary>Files the next postback uploads: the file input's name and the file's name.</summary>
    Public ReadOnly Files As New Dictionary(Of String, String)

    Public Sub New(ByVal oSite As ExampleSite)
        m_oSite = oSite
        Dim oHandler As New HttpClientHandler()
        oHandler.CookieContainer = New CookieContainer()
        oHandler.AllowAutoRedirect = False
        m_oClient = New HttpClient(oHandler)
        m_oClient.Timeout = TimeSpan.FromMinutes(2)
    End Sub

    Public Function Open(ByVal sPath As String) As String
        Url = m_oSite.BaseUrl & sPath
        Return Answer(m_oClient.GetAsync(Url).Result)
    End Function

    ''' <summary>
    ''' Posts the current page back as __doPostBack(sTarget, sArgument) would: with every field of the form as the
    ''' page drew it (checked boxes, chosen options), and the given fields ("name", "value", ...) as a user set them.
    ''' </summary>
    Public Function PostBack(ByVal sTarget As String, ByVal sArgument As String, ParamArray aFields() As String) As String
        Dim oForm As New Dictionary(Of String, String)
        For Each oTag As Match In Regex.Matches(Page, "<input\b(?:[^>""]|""[^""]*"")*>")
            Dim sType As String = Attribute(oTag.Value, "type")
            Dim sName As String = Attribute(oTag.Value, "name")
            If sName = "" OrElse {"button", "submit", "file", "image"}.Contains(sType) Then Continue For
            If (sType = "checkbox" OrElse sType = "radio") AndAlso Not Regex.IsMatch(oTag.Value, "\schecked\b") Then Continue For
            oForm(sName) = If(sType = "checkbox" AndAlso Attribute(oTag.Value, "value") = "", "on", Attribute(oTag.Value, "value"))
        Next
        For Each oSelect As Match In Regex.Matches(Page, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim aOptions = Regex.Matches(oSelect.Groups(2).Value, "<option\b(?:[^>""]|""[^""]*"")*>").Cast(Of Match)().Select(Function(o) o.Value).ToList()
            Dim sChosen As String = aOptions.FirstOrDefault(Function(o) Regex.IsMatch(o, "\sselected\b"))
            If sChosen Is Nothing AndAlso Not oSelect.Groups(1).Value.Contains("size=") Then sChosen = aOptions.FirstOrDefault()
            If sChosen IsNot Nothing Then oForm(Attribute("<x " & oSelect.Groups(1).Value & ">", "name")) = Attribute(sChosen, "value")
        Next
        oForm("__EVENTTARGET") = sTarget
        oForm("__EVENTARGUMENT") = sArgument
        For i As Integer = 0 To UBound(aFields) Step 2
            oForm(aFields(i)) = aFields(i + 1)
        Next
        oForm.Remove("")
        If Files.Count = 0 Then Return Answer(m_oClient.PostAsync(Url, New FormUrlEncodedContent(oForm)).Result)
        Dim oContent As New MultipartFormDataContent()
        For Each oPair In oForm
            oContent.Add(New StringContent(oPair.Value), oPair.Key)
        Next
        For Each oPair In Files
            oContent.Add(New ByteArrayContent(Text.Encoding.UTF8.GetBytes("{\rtf1 " & oPair.Value & "}")), oPair.Key, oPair.Value)
        Next
        Files.Clear()
        Return Answer(m_oClient.PostAsync(Url, oContent).Result)
    End Function

    Private Shared Function Attribute(ByVal sTag As String, ByVal sName As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(sTag, "\s" & sName & "=""([^""]*)""").Groups(1).Value)
    End Function

    Private Function Answer(ByVal oResponse As HttpResponseMessage) As String
        Dim sBody As String = oResponse.Content.ReadAsStringAsync().Result
        Location = If(oResponse.Headers.Location Is Nothing, "", Uri.UnescapeDataString(oResponse.Headers.Location.ToString()))
        If CInt(oResponse.StatusCode) >= 500 OrElse sBody.Contains("Server Error") Then
            Throw New InvalidOperationException("server error: " & sBody)
        End If
        If Location = "" Then Page = sBody
        Return sBody
    End Function

    ''' <summary>The grid's rows as the page shows them: the cells' texts joined by "|", a selected row marked "*".</summary>
    Public Function Rows() As List(Of String)
        Dim oRows As New List(Of String)
        Dim sGrid As String = Regex.Match(Page, "id=""grdMain"".*?</table>", RegexOptions.Singleline).Value
        For Each oRow As Match In Regex.Matches(sGrid, "<tr([^>]*)>(.*?)</tr>", RegexOptions.Singleline)
            Dim aCells = From oCell As Match In Regex.Matches(oRow.Groups(2).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline)
                         Select WebUtility.HtmlDecode(Regex.Replace(oCell.Groups(1).Value, "<[^>]+>", "")).Trim()
            oRows.Add(If(oRow.Groups(1).Value.Contains("class=""CSelectedRow"""), "*", "") & String.Join("|", aCells.Skip(1)))
        Next
        Return oRows
    End Function

    ''' <summary>The keys (second cells) of the grid's data rows.</summary>
    Public Function Keys() As String
        Return String.Join(",", From sRow In Rows() Let sKey = sRow.TrimStart("*"c).Split("|"c)(0) Where IsNumeric(sKey) Select sKey)
    End Function

    ''' <summary>The value the session holds under a key, as the test's own page HostCalls.aspx shows it (it is opened).</summary>
    Public Function SessionValue(ByVal sKey As String) As String
        Dim sSession As String = WebUtility.HtmlDecode(Regex.Match(Open("HostCalls.aspx"), "<pre id=""session"">(.*?)</pre>", RegexOptions.Singleline).Groups(1).Value)
        Return Regex.Match(sSession, "^" & Regex.Escape(sKey) & "=(.*)$", RegexOptions.Multiline).Groups(1).Value
    End Function

    ''' <summary>The record count text the page shows, as a number.</summary>
    Public Function RecordCount() As Integer
        Return CInt(Regex.Match(Page, "всего (\d+)").Groups(1).Value)
    End Function

    ''' <summary>Runs a page's script in node, as a browser would run it, with the stand-ins it is given; returns what it writes.</summary>
    Public Shared Function RunScript(ByVal sScript As String) As String
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllText(sFile, sScript)
        Dim oInfo As New ProcessStartInfo("node", sFile)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oInfo.StandardOutputEncoding = Text.Encoding.UTF8
        Using oNode As Process = Process.Start(oInfo)
            RunScript = oNode.StandardOutput.ReadToEnd()
            oNode.WaitForExit()
        End Using
        File.Delete(sFile)
    End Function

    Public Function SelectedKey() As String
        Return Rows().Where(Function(s) s.StartsWith("*")).Select(Function(s) s.Substring(1).Split("|"c)(0)).FirstOrDefault()
    End Function
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of ExampleSite)
End Class

''' <summary>A second site of its own data, for the tests that change the data.</summary>
Public Class ChangingSite
    Inherits ExampleSite
End Class

<CollectionDefinition("changing site")>
Public Class ChangingSiteCollection
    Implements ICollectionFixture(Of ChangingSite)
End Class
