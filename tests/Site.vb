Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' The site, started as the README's start command does, on a free loopback port with a fresh database and the tests' seed.
Public Class Site
    Implements IDisposable

    Public ReadOnly Address As String
    ''' <summary>
    ''' Each instance gets its own temporary folder, so sites in parallel tests never share a
    ''' database. Dispose deletes the folder.
    ''' </summary>
    Public ReadOnly Data As String = Path.Combine(Path.GetTempPath(), "folder-permissions-tests-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Host As Process

    Public Sub New()
        ' The repository root lies four levels above the test binaries' folder.
        Dim Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
        ' Port 0 lets the system pick a free port. The listener is stopped before the site starts,
        ' so the site can bind the same port.
        Dim Listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Address = "http://127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
        Host = Process.Start("bash", {Path.Combine(Root, "start.sh"), Address.Split(":"c)(2), Data})

        Using Client As New HttpClient
            ' The site is polled up to 240 times, 500 ms apart, which is about two minutes. If it
            ' never answers, the loop ends without an error and seeding still runs.
            For Attempt As Integer = 1 To 240
                Try
                    Client.GetAsync(Address & "/signin.axd").Result.EnsureSuccessStatusCode()
                    Exit For
                Catch ex As Exception
                    Threading.Thread.Sleep(500)
                End Try
            Next
        End Using

        ' The seed SQL goes through sqlite3's standard input. Closing that input ends the input
        ' for sqlite3, so WaitForExit can return.
        Dim Seed As Process = Process.Start(New ProcessStartInfo("sqlite3", {Path.Combine(Data, "security.db")}) With {.RedirectStandardInput = True})
        Seed.StandardInput.Write(File.ReadAllText(Path.Combine(Root, "tests/Seed.sql")))
        Seed.StandardInput.Close()
        Seed.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the whole process tree stops both the bash script and the server it started.
        ' Waiting for the exit comes before deleting the folder.
        Host.Kill(True)
        Host.WaitForExit()
        Directory.Delete(Data, True)
    End Sub
End Class

' A browser on the site: it keeps the session's cookie, follows redirects and posts the page back as its script does.
Public Class Browser
    Private ReadOnly Client As HttpClient
    Public Html As String
    Public Address As String

    Public Sub New(ByVal Site As Site, ByVal PathAndQuery As String)
        ' The cookie container carries the session cookie from sign-in to later requests. The
        ' handler follows redirects on its own.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(Site.Address)}
        Open(PathAndQuery)
    End Sub

    Public Sub Open(ByVal PathAndQuery As String)
        Take(Client.GetAsync(PathAndQuery).Result)
    End Sub

    ' __doPostBack(Target, Argument), with the form's fields and the given name, value pairs
    Public Sub PostBack(ByVal Target As String, ByVal Argument As String, ByVal ParamArray Fields() As String)
        Dim Form As New Dictionary(Of String, String)
        ' The regex takes only inputs written with attributes in this exact order. Select values
        ' are not collected, so callers pass them through Fields.
        For Each Field As Match In Regex.Matches(Html, "<input (?:type=""hidden"" )?name=""([^""]+)""(?: id=""[^""]*"")? value=""([^""]*)""")
            Form(Field.Groups(1).Value) = WebUtility.HtmlDecode(Field.Groups(2).Value)
        Next
        Form("__EVENTTARGET") = Target
        Form("__EVENTARGUMENT") = Argument
        ' Fields holds name and value pairs in turn. A pair given here overrides a field of the
        ' same name read from the page, and an odd count throws.
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(i)) = Fields(i + 1)
        Next
        ' The post always goes to the permissions page, whatever page Address shows.
        Take(Client.PostAsync("/ViewFolderPermissions.aspx", New FormUrlEncodedContent(Form)).Result)
    End Sub

    Private Sub Take(ByVal Response As HttpResponseMessage)
        ' After a redirect, RequestMessage is the last request sent, so Address is the page the
        ' browser ended on. For example, sign-in leads to the folder page.
        Address = Response.RequestMessage.RequestUri.AbsolutePath
        Html = Response.Content.ReadAsStringAsync().Result
    End Sub

    ' The grid's rows, as "member: permission"
    Public Function Rows() As String()
        ' Each match is the text of two plain-text cells that lie between other cells. Matches do
        ' not overlap, so each row yields one pair.
        Return Regex.Matches(Html, "</td><td>([^<]*)</td><td>([^<]*)</td><td>").Select(Function(m) m.Groups(1).Value & ": " & m.Groups(2).Value).ToArray
    End Function

    Public Function Row(ByVal Member As String) As String
        ' The search takes the first chunk that holds the member's cell, and throws when no row
        ' has one.
        Return Html.Split("<tr").First(Function(r) r.Contains("<td>" & Member & "</td>"))
    End Function

    ' A menu item of the member's row: "a" (a link) or "span" (disabled), then its tooltip; Nothing when it is hidden
    Public Function MenuItem(ByVal Member As String, ByVal Item As String) As String
        ' The row is decoded first, so entity-escaped tooltips come back as plain text.
        Dim Found As Match = Regex.Match(WebUtility.HtmlDecode(Row(Member)), "<(a|span)[^>]* title=""([^""]*)"">" & Regex.Escape(Item) & "<")
        Return If(Found.Success, Found.Groups(1).Value & " " & Found.Groups(2).Value, Nothing)
    End Function

    Public Sub Click(ByVal Member As String, ByVal Item As String)
        ' The raw HTML is searched, and the item text carries its apostrophes as &#39;. The two
        ' captures are the menu's UniqueID and the item's index, which RadMenu's
        ' RaisePostBackEvent expects. With no match, both captures are empty strings.
        Dim Link As Match = Regex.Match(Row(Member), "__doPostBack\('([^']+)','(\d+)'\)"" title=""[^""]*"">" & Regex.Escape(Item.Replace("'", "&#39;")) & "<")
        PostBack(Link.Groups(1).Value, Link.Groups(2).Value)
    End Sub

    Public Function GrantButton() As String
        ' The result is the decoded opening tag, or an empty string when the button is absent.
        Return WebUtility.HtmlDecode(Regex.Match(Html, "<a id=""GrantPermissionsButton""[^>]*>").Value)
    End Function
End Class
