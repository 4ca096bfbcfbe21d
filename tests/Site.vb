Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports Xunit

' Tests run one at a time: under Mono, test classes that start System.Web and read configuration
' in parallel have failed at random.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The site started with the README's start command on a free loopback port, stopped at the end.
Public Class Site
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly BaseUrl As String
    Private ReadOnly server As Process

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(Root, "start.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        End While
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        BaseUrl = "http://127.0.0.1:" & port & "/"
        server = Process.Start(New ProcessStartInfo("bash", "start.sh " & port) With {.WorkingDirectory = Root, .UseShellExecute = False})
        For i As Integer = 1 To 240
            Try
                Call New Browser(Me).Open("Search2.aspx")
                Exit Sub
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Throw New TimeoutException("The site did not start at " & BaseUrl)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & server.Id).WaitForExit()
        server.WaitForExit(20000)
    End Sub
End Class

<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

' A browser-like client: keeps the session cookie and posts forms back with their hidden fields.
Public Class Browser
    Private ReadOnly cookies As New CookieContainer
    Private ReadOnly site As Site
    Public Page As String
    Public Url As Uri

    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    Public Function Open(ByVal path As String) As String
        Return Send(path, Nothing)
    End Function

    ' Posts the current page's form; each field is "Name=value", Name being a control's id.
    Public Function Post(ByVal ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        ' As a browser does: the hidden fields, the checked radio buttons and the selected options.
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""|type=""radio"" name=""([^""]*)"" value=""([^""]*)"" checked|<select name=""([^""]*)""[^>]*>\s*(?:<option value[^>]*>[^<]*</option>\s*)*<option selected=""selected"" value=""([^""]*)""")
            Dim g As Integer = If(m.Groups(1).Success, 1, If(m.Groups(3).Success, 3, 5))
            form(m.Groups(g).Value) = HttpUtility.HtmlDecode(m.Groups(g + 1).Value)
        Next
        For Each field As String In fields
            Dim pair() As String = field.Split("="c)
            Dim name As String = Regex.Match(Page, "name=""((?:[^""]*\$)?" & Regex.Escape(pair(0)) & ")""").Groups(1).Value
            form(If(name = "", pair(0), name)) = pair(1)
        Next
        Dim body As String = String.Join("&", form.Select(Function(f) f.Key & "=" & HttpUtility.UrlEncode(f.Value)))
        Return Send(Regex.Match(Page, "action=""([^""]*)""").Groups(1).Value.Replace("./", ""), body)
    End Function

    ' Clicks the map at a pixel with one of the tools.
    Public Function ClickMap(ByVal tool As String, ByVal x As Integer, ByVal y As Integer) As String
        Return Post("Tool=" & tool, "MapImage.x=" & x, "MapImage.y=" & y)
    End Function

    Private Function Send(ByVal path As String, ByVal body As String) As String
        Dim request As HttpWebRequest = WebRequest.Create(New Uri(If(Url, New Uri(site.BaseUrl)), path))
        request.CookieContainer = cookies
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(body)
            request.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Using response As HttpWebResponse = request.GetResponse()
            Url = response.ResponseUri
            Page = New StreamReader(response.GetResponseStream()).ReadToEnd()
        End Using
        Return Page
    End Function
End Class
