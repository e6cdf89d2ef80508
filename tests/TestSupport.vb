Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A database file with the schema and the sample data, reset to that state on demand.</summary>
Public Class TestDatabase
    ''' <summary>
    ''' Found once per run by walking up from the test binaries' folder until one holds site.sh.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Path As String

    Public Sub New(ByVal path As String)
        Me.Path = path
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(IO.Path.Combine(dir, "site.sh"))
            ' TrimEnd matters for a trailing slash: GetDirectoryName("/a/b/") gives "/a/b" again,
            ' whereas "/a/b" gives "/a".
            dir = IO.Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=" & Path
        End Get
    End Property

    ''' <summary>Empties every table and loads the sample data again (the schema first on a new file).</summary>
    Public Sub Reset()
        Dim script As String = File.ReadAllText(IO.Path.Combine(Root, "stubs/sample.sql"))
        ' The schema is added only for a missing file, checked before Query opens a connection to
        ' it.
        If Not File.Exists(Path) Then script = File.ReadAllText(IO.Path.Combine(Root, "src/App_Data/schema.sql")) & script
        Dim tables As DataTable = Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%'")
        For Each row As DataRow In tables.Rows
            ' The DELETEs go in front, so the tables are emptied before the inserts, and the whole
            ' text runs as one command.
            script = "DELETE FROM " & row(0) & ";" & script
        Next
        Execute(script)
    End Sub

    Public Sub Execute(ByVal sql As String)
        ' Each call opens and closes its own connection, so nothing holds the file between calls.
        Using cn As New SqliteConnection(ConnectionString), cmd As New SqliteCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Query(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using cn As New SqliteConnection(ConnectionString), da As New SqliteDataAdapter(sql, cn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function Count(ByVal table As String) As Integer
        Return Query("SELECT COUNT(*) FROM " & table).Rows(0)(0)
    End Function
End Class

''' <summary>Starts the site with site.sh on its own loopback port and stops both servers by process id.</summary>
Public Class SiteFixture
    Implements IDisposable
    Public Const Port As Integer = 18380
    ''' <summary>
    ''' The port also names the temporary folder given to site.sh, and the database file is looked
    ''' for inside it.
    ''' </summary>
    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "physio-site-" & Port)
    Public ReadOnly Db As TestDatabase
    Private ReadOnly pids() As Integer

    Public Sub New()
        ' site.sh runs from the repository root with NOBUILD=1, and its output is redirected so
        ' that the process ids it prints can be read.
        Dim psi As New ProcessStartInfo("bash", "site.sh " & Port & " " & Dir) With {.WorkingDirectory = TestDatabase.Root, .UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("NOBUILD") = "1"
        Using p As Process = Process.Start(psi)
            ' ReadToEnd waits for the script to close its output. Anything but integers separated
            ' by single spaces makes Integer.Parse throw.
            pids = p.StandardOutput.ReadToEnd().Trim().Split(" "c).Select(Function(s) Integer.Parse(s)).ToArray()
            p.WaitForExit()
        End Using
        Db = New TestDatabase(IO.Path.Combine(Dir, "App_Data/physio.db"))
        Dim b As New Browser()
        ' Polls the sign-in page up to 60 times, half a second apart. If the site never answers,
        ' the loop just ends and the tests fail on their own requests.
        For i As Integer = 1 To 60
            Try
                b.Get("/SignIn.aspx")
                Exit For
            Catch ex As Exception
                Threading.Thread.Sleep(500)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pid As Integer In pids
            Try
                ' A process that has already exited makes GetProcessById throw ArgumentException,
                ' which is ignored so that the other ids are still killed.
                Process.GetProcessById(pid).Kill()
            Catch ex As ArgumentException
            End Try
        Next
    End Sub
End Class

''' <summary>
''' Ties the "site" name to SiteFixture, so xUnit builds one fixture for the collection and disposes
''' it after its last test.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>What a browser does with the page: sign in, open, post the form back, call page methods.</summary>
Public Class Browser
    Public Const OpQuery As String = "OPIP=OP&pt_no=PT001&DoCode=D001&VisitNo=V001&VisitDate=01/12/2026"
    Public Const IpQuery As String = "OPIP=IP&pt_no=PT002&DoCode=D001&IpNo=IP001&AdmitDate=10/12/2026"
    ''' <summary>
    ''' The cookie container keeps the sign-in cookie for every later request of this Browser.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri("http://127.0.0.1:" & SiteFixture.Port)}
    Public Query As String
    Public Html As String

    Public Function [Get](ByVal url As String) As String
        Dim response As HttpResponseMessage = client.GetAsync(url).Result
        response.EnsureSuccessStatusCode()
        ' After redirects, RequestMessage is the last request made.
        LastUrl = response.RequestMessage.RequestUri.PathAndQuery
        Return response.Content.ReadAsStringAsync().Result
    End Function

    Public LastUrl As String

    ''' <summary>Signs in through the stand-in and opens the page with the query.</summary>
    Public Function Open(ByVal query As String) As String
        Me.Query = query
        ' ReturnUrl is escaped so that the page query's own & and = stay inside that parameter.
        Html = [Get]("/SignIn.aspx?UserCode=U001&HoCode=H01&DoCode=D001&ReturnUrl=" & Uri.EscapeDataString("/EMR_Physiotherapy.aspx?" & query))
        Return Html
    End Function

    ''' <summary>Posts the form back as a browser does after a click on target; a Nothing value unticks a box.</summary>
    Public Function PostBack(ByVal target As String, Optional ByVal changes As Dictionary(Of String, String) = Nothing) As String
        ' The form is rebuilt from the last answer, so state the page carries travels back, and
        ' __EVENTTARGET names the control as __doPostBack would.
        Dim data As Dictionary(Of String, String) = Fields(Html)
        data("__EVENTTARGET") = target
        If changes IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, String) In changes
                If kv.Value Is Nothing Then data.Remove(kv.Key) Else data(kv.Key) = kv.Value
            Next
        End If
        Dim response As HttpResponseMessage = client.PostAsync("/EMR_Physiotherapy.aspx?" & Query, New FormUrlEncodedContent(data)).Result
        response.EnsureSuccessStatusCode()
        Html = response.Content.ReadAsStringAsync().Result
        Return Html
    End Function

    ''' <summary>Calls a page method with its paramData and gives back the "d" of the answer, an array as Object().</summary>
    Public Function PageMethod(ByVal name As String, ByVal paramData As Dictionary(Of String, String)) As Object
        Dim json As New JavaScriptSerializer()
        Dim body As New StringContent(json.Serialize(New Dictionary(Of String, Object) From {{"paramData", paramData}}), Encoding.UTF8, "application/json")
        Dim response As HttpResponseMessage = client.PostAsync("/EMR_Physiotherapy.aspx/" & name, body).Result
        response.EnsureSuccessStatusCode()
        Dim d As Object = json.Deserialize(Of Dictionary(Of String, Object))(response.Content.ReadAsStringAsync().Result)("d")
        ' JavaScriptSerializer gives a JSON array as ArrayList, which is turned into Object()
        ' here.
        Return If(TypeOf d Is ArrayList, DirectCast(d, ArrayList).ToArray(), d)
    End Function

    Public Shared Function Fields(ByVal html As String) As Dictionary(Of String, String)
        Dim data As New Dictionary(Of String, String)
        ' Nameless inputs and buttons are skipped. A checkbox or radio is sent only when checked,
        ' with "on" if it has no value.
        For Each m As Match In Regex.Matches(html, "<input\b[^>]*>")
            Dim name As String = Attr(m.Value, "name")
            Dim type As String = If(Attr(m.Value, "type"), "text").ToLower()
            If name Is Nothing OrElse type = "button" Then Continue For
            If type = "checkbox" OrElse type = "radio" Then
                If m.Value.Contains("checked=""checked""") Then data(name) = If(Attr(m.Value, "value"), "on")
            Else
                data(name) = If(Attr(m.Value, "value"), "")
            End If
        Next
        For Each m As Match In Regex.Matches(html, "<textarea\b[^>]*name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            data(m.Groups(1).Value) = HttpUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(html, "<select\b[^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            ' A selected option is found only when selected comes before value. Otherwise the
            ' first option is posted, and an empty select gives an empty string.
            Dim selected As Match = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not selected.Success Then selected = Regex.Match(m.Groups(2).Value, "<option[^>]*value=""([^""]*)""")
            data(m.Groups(1).Value) = selected.Groups(1).Value
        Next
        Return data
    End Function

    Private Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' Nothing for a missing attribute lets callers tell it from an empty one.
        Dim m As Match = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, HttpUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The value of the element whose id starts with id (repeater items add a suffix).</summary>
    Public Function Value(ByVal id As String) As String
        ' The first element whose id starts with id wins. A textarea gives its decoded content,
        ' and anything else gives its value or an empty string.
        Dim tag As Match = Regex.Match(Html, "<(input|textarea)\b[^>]*\sid=""" & id & "[^""]*""[^>]*>(.*?</textarea>)?", RegexOptions.Singleline)
        If tag.Groups(1).Value = "textarea" Then Return HttpUtility.HtmlDecode(Regex.Match(tag.Value, ">(.*)</textarea>", RegexOptions.Singleline).Groups(1).Value)
        Return If(Attr(tag.Value, "value"), "")
    End Function

    Public Function Tag(ByVal id As String) As String
        ' An empty string means no such element, which tests use to show that something is not
        ' rendered.
        Return Regex.Match(Html, "<[a-z]+\b[^>]*\sid=""" & id & "[^""]*""[^>]*>").Value
    End Function

    ''' <summary>The dates of the generated or saved schedule rows, in order.</summary>
    Public Function ScheduleDates() As String()
        ' Gives an empty array when the page has no rptr_load rows.
        Return Regex.Matches(Html, "<input\b[^>]*\sid=""rptr_load_ctl\d+_hdndate[^>]*>").Cast(Of Match).Select(Function(m) Attr(m.Value, "value")).ToArray()
    End Function
End Class
