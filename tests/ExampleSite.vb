Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the example site with example/start on a free loopback port, and speaks HTTP to it as a browser would:
''' a GET, then postbacks that carry the page's hidden state fields and the session cookie.
''' </summary>
Public Class ExampleSite
    Implements IDisposable

    Private ReadOnly m_oProcess As Process
    Public ReadOnly BaseUrl As String

    Public Sub New()
        Dim sRoot As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(sRoot, "example", "start"))
            sRoot = Path.GetDirectoryName(sRoot.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim oInfo As New ProcessStartInfo("bash", """" & Path.Combine(sRoot, "example", "start") & """ " & FreePort())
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
    End Sub
End Class

''' <summary>One user's browser: its own session cookie, the last page it got, and the page's hidden fields.</summary>
Public Class Browser
    Private ReadOnly m_oSite As ExampleSite
    Private ReadOnly m_oClient As HttpClient
    Public Page As String = ""
    Public Url As String = ""
    Public Location As String = ""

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

    ''' <summary>Posts the current page back as __doPostBack(sTarget, sArgument) would, with extra form fields.</summary>
    Public Function PostBack(ByVal sTarget As String, ByVal sArgument As String, Optional ByVal oFields As Dictionary(Of String, String) = Nothing) As String
        Dim oForm As New Dictionary(Of String, String)
        For Each sName As String In {"__VIEWSTATE", "__VIEWSTATEGENERATOR", "__EVENTVALIDATION"}
            Dim oMatch As Match = Regex.Match(Page, "id=""" & sName & """ value=""([^""]*)""")
            If oMatch.Success Then oForm(sName) = WebUtility.HtmlDecode(oMatch.Groups(1).Value)
        Next
        oForm("__EVENTTARGET") = sTarget
        oForm("__EVENTARGUMENT") = sArgument
        If oFields IsNot Nothing Then
            For Each oPair In oFields
                oForm(oPair.Key) = oPair.Value
            Next
        End If
        Return Answer(m_oClient.PostAsync(Url, New FormUrlEncodedContent(oForm)).Result)
    End Function

    Private Function Answer(ByVal oResponse As HttpResponseMessage) As String
        Dim sBody As String = oResponse.Content.ReadAsStringAsync().Result
        Location = If(oResponse.Headers.Location Is Nothing, "", oResponse.Headers.Location.ToString())
        If CInt(oResponse.StatusCode) >= 500 OrElse sBody.Contains("Server Error") Then
            Throw New InvalidOperationException("server error: " & sBody)
        End If
        If Location = "" Then Page = sBody
        Return sBody
    End Function
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of ExampleSite)
End Class
