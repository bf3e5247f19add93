Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The test site (tests/Site, with the roles-disabled application /noroles) served the way the
''' example is: example/serve.sh starts the SQL Server stand-in, fastcgi-mono-server4 and nginx.
''' </summary>
Public Class TestSite
    Implements IDisposable

    Public Const BaseUrl As String = "http://127.0.0.1:18081/"
    Public Const ConnectionString As String = "Data Source=127.0.0.1,14331;Initial Catalog=aspnetdb;User ID=sa;Password=standin;Encrypt=false"
    Public Const MailFolder As String = "/tmp/eldafen-tests-mail"

    Private ReadOnly _host As Process

    Public Sub New()
        Dim tests As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", ".."))
        Dim site As String = Path.Combine(tests, "Site")
        Directory.CreateDirectory(MailFolder)
        Dim start As New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}"" 18081 14331", Path.Combine(tests, "..", "example", "serve.sh"), site))
        start.UseShellExecute = False
        start.EnvironmentVariables("NO_BUILD") = "1"
        start.EnvironmentVariables("APPS") = String.Format("/:{0},/noroles:{0}/noroles", site)
        _host = Process.Start(start)

        ' The first request compiles the page, so the site gets a while to answer.
        Dim deadline As Date = Date.Now.AddMinutes(3)
        Do
            Try
                Using client As New WebClient()
                    client.DownloadString(BaseUrl & "Run.aspx?type=TestSite&method=Ready")
                End Using
                Exit Do
            Catch ex As WebException
                If Date.Now > deadline Then Throw
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    Public Shared Function Ready() As String
        Return "ready"
    End Function

    ''' <summary>
    ''' Runs a Public Shared method of this assembly inside a request of the site (Run.aspx) and
    ''' gives back what it returned; an exception there fails the calling test with its text.
    ''' </summary>
    Public Shared Function [Call](ByVal typeName As String, ByVal method As String, ByVal ParamArray args() As String) As String
        Dim url As String = String.Format("{0}Run.aspx?type={1}&method={2}", BaseUrl, typeName, method)
        For Each arg As String In args
            url &= "&arg=" & Uri.EscapeDataString(arg)
        Next
        Dim result As String = Browser.Read(CType(WebRequest.Create(url), HttpWebRequest))
        If Not result.StartsWith("ok:") Then Throw New Xunit.Sdk.XunitException(result)
        Return result.Substring(3)
    End Function

    ''' <summary>
    ''' A name no other test uses.
    ''' </summary>
    Public Shared Function UniqueName(ByVal prefix As String) As String
        Return prefix & "-" & Guid.NewGuid.ToString("N").Substring(0, 10)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & _host.Id).WaitForExit()
        _host.WaitForExit(20000)
    End Sub
End Class

<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of TestSite)
End Class

''' <summary>
''' Posts a page's form back the way a browser does: every field with its current value, view
''' state included, plus the clicked button or the __doPostBack target and argument.
''' </summary>
Public Class Browser
    Private ReadOnly _cookies As New CookieContainer
    Private _url As String
    Private _fields As New List(Of KeyValuePair(Of String, String))
    Public Html As String

    Public Sub New(ByVal page As String)
        _url = TestSite.BaseUrl & page
        Load(CreateRequest("GET"))
    End Sub

    Private Function CreateRequest(ByVal method As String) As HttpWebRequest
        Dim request As HttpWebRequest = CType(WebRequest.Create(_url), HttpWebRequest)
        request.Method = method
        request.CookieContainer = _cookies
        request.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/120.0 Safari/537.36"
        request.Timeout = 120000
        Return request
    End Function

    Private Sub Load(ByVal request As HttpWebRequest)
        Html = Read(request)
        ReadFields()
    End Sub

    ''' <summary>
    ''' The response text; a server error fails the test with the error page's text.
    ''' </summary>
    Public Shared Function Read(ByVal request As HttpWebRequest) As String
        Try
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return reader.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using reader As New StreamReader(ex.Response.GetResponseStream())
                Dim errorPage As String = Regex.Replace(reader.ReadToEnd(), "<style.*?</style>|<script.*?</script>|<[^>]*>", " ", RegexOptions.Singleline)
                Throw New Xunit.Sdk.XunitException(ex.Message & Regex.Replace(errorPage, "\s+", " "))
            End Using
        End Try
    End Function

    Private Sub ReadFields()
        _fields = New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim type As String = Attribute(m.Value, "type")
            Dim name As String = Attribute(m.Value, "name")
            If name Is Nothing OrElse type = "submit" OrElse type = "image" OrElse type = "button" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not m.Value.Contains("checked") Then Continue For
            _fields.Add(New KeyValuePair(Of String, String)(name, If(Attribute(m.Value, "value"), If(type = "checkbox", "on", ""))))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim options As MatchCollection = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If options.Count = 0 Then Continue For
            Dim chosen As String = options(0).Value
            For Each o As Match In options
                If o.Value.Contains("selected") Then chosen = o.Value
            Next
            _fields.Add(New KeyValuePair(Of String, String)(Decode(m.Groups(1).Value), Attribute(chosen, "value")))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            _fields.Add(New KeyValuePair(Of String, String)(Decode(m.Groups(1).Value), Decode(m.Groups(2).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))))
        Next
    End Sub

    Private Shared Function Attribute(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\b" & name & "=""([^""]*)""", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return Decode(m.Groups(1).Value)
    End Function

    Private Shared Function Decode(ByVal text As String) As String
        Return WebUtility.HtmlDecode(text)
    End Function

    ''' <summary>
    ''' The full name of the field whose ID is id (the last part of its name).
    ''' </summary>
    Private Function FieldName(ByVal id As String) As String
        For Each m As Match In Regex.Matches(Html, "name=""([^""]*)""")
            Dim name As String = Decode(m.Groups(1).Value)
            If name = id OrElse name.EndsWith("$" & id) Then Return name
        Next
        Throw New Xunit.Sdk.XunitException("No field " & id & " on the page")
    End Function

    Public Sub SetField(ByVal id As String, ByVal value As String)
        Dim name As String = FieldName(id)
        _fields.RemoveAll(Function(f) f.Key = name)
        If value IsNot Nothing Then _fields.Add(New KeyValuePair(Of String, String)(name, value))
    End Sub

    ''' <summary>
    ''' Ticks the check box labelled label.
    ''' </summary>
    Public Sub Check(ByVal label As String)
        Dim m As Match = Regex.Match(Html, "<input[^>]*id=""([^""]*)""[^>]*name=""([^""]*)""[^>]*>\s*<label for=""\1"">" & Regex.Escape(label) & "</label>")
        If Not m.Success Then Throw New Xunit.Sdk.XunitException("No check box " & label)
        _fields.Add(New KeyValuePair(Of String, String)(Decode(m.Groups(2).Value), If(Attribute(m.Value, "value"), "on")))
    End Sub

    ''' <summary>
    ''' Clicks a link button (a __doPostBack target ending in id) or a submit button with that ID.
    ''' </summary>
    Public Sub Click(ByVal id As String, Optional ByVal argument As String = "")
        Dim m As Match = Regex.Match(Html, "__doPostBack\((?:'|&#39;)([^'&]*\$" & Regex.Escape(id) & ")(?:'|&#39;)")
        If m.Success Then
            Post(m.Groups(1).Value, argument, Nothing)
        Else
            Post(String.Empty, String.Empty, FieldName(id))
        End If
    End Sub

    Private Sub Post(ByVal target As String, ByVal argument As String, ByVal button As String)
        Dim fields As New List(Of KeyValuePair(Of String, String))(_fields.Where(Function(f) f.Key <> "__EVENTTARGET" AndAlso f.Key <> "__EVENTARGUMENT"))
        fields.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", target))
        fields.Add(New KeyValuePair(Of String, String)("__EVENTARGUMENT", argument))
        If button IsNot Nothing Then fields.Add(New KeyValuePair(Of String, String)(button, If(Attribute(Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(button) & """[^>]*>").Value, "value"), "")))
        Dim body As String = String.Join("&", fields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))
        Dim request As HttpWebRequest = CreateRequest("POST")
        request.ContentType = "application/x-www-form-urlencoded"
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(body)
        Using stream As Stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Load(request)
    End Sub

    ''' <summary>
    ''' The decoded text of the element whose ID ends in id, or Nothing when it is not rendered.
    ''' </summary>
    Public Function Text(ByVal id As String) As String
        Dim m As Match = Regex.Match(Html, "<(\w+)\b[^>]*id=""(?:[^""]*_)?" & Regex.Escape(id) & """[^>]*>(.*?)</\1>", RegexOptions.Singleline)
        If Not m.Success Then Return Nothing
        Return Decode(m.Groups(2).Value)
    End Function

    ''' <summary>
    ''' Selects the user list row whose link shows text.
    ''' </summary>
    Public Sub SelectRow(ByVal text As String)
        Dim rows As MatchCollection = Regex.Matches(Html, "__doPostBack\((?:'|&#39;)([^'&]*gridViewMembershipUsers[^'&]*)(?:'|&#39;),(?:'|&#39;)([^'&]*)(?:'|&#39;)\)""[^>]*>([^<]*)<")
        For Each row As Match In rows
            If Decode(row.Groups(3).Value) = text Then
                Post(row.Groups(1).Value, row.Groups(2).Value, Nothing)
                Return
            End If
        Next
        Throw New Xunit.Sdk.XunitException("No row " & text & " in the user list")
    End Sub
End Class
