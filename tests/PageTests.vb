Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Xunit

' The page as users reach it: start.sh's nginx, fastcgi-mono-server4 and API stand-in, started for the run and ended by PID.
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Runs the page as users reach it and checks both its HTML and the SQLite database behind it.
    ''' Site is an xUnit class fixture, so one instance is built and shared by every PageTests test.
    ''' It finds the directory holding start.sh, runs that script, reads the HTTPS and plain HTTP
    ''' base URLs from its output, and polls until the page answers. Tests seed rows with
    ''' AddMessage, view them through Read and inspect tables with Sql. Each test undoes its changes
    ''' in Finally, because the site and its database outlive a single test.
    ''' </summary>
    Public ReadOnly Page As String
    Public ReadOnly PlainPage As String
    Public ReadOnly Database As String
    Private ReadOnly Start As Process

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs one parent directory per pass from the test binary's folder until start.sh is
        ' found there.
        Do Until File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Database = Path.Combine(root, "src", "App_Data", "selfdestruct.db")
        Start = Process.Start(New ProcessStartInfo("bash", "start.sh") With {.WorkingDirectory = root, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim urls As Match
        Do
            ' Skips output lines until one starts "Page: " with an https URL ending in
            ' default.aspx and, later on the line, an http URL; group 1 is the HTTPS base and
            ' group 2 the plain one.
            urls = Regex.Match(Start.StandardOutput.ReadLine(), "^Page: (https://\S+/)default\.aspx.*(http://\S+/)")
        Loop Until urls.Success
        Page = urls.Groups(1).Value & "default.aspx?id="
        PlainPage = urls.Groups(2).Value & "default.aspx?id="
        ' Accepts any server certificate for the rest of the process, so HTTPS requests reach the
        ' local site whatever certificate it presents.
        ServicePointManager.ServerCertificateValidationCallback = Function() True
        ' Tries up to 60 times, one second apart. A WebException counts as not ready yet; after
        ' the last attempt the constructor returns anyway.
        For attempt As Integer = 1 To 60
            Try
                Fetch(Page & "0").Close()
                Exit For
            Catch ex As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Sub

    Public Function Fetch(ByVal url As String) As HttpWebResponse
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        ' Redirects are not followed, so the redirect tests can read the 302 status and the
        ' Location header themselves.
        request.AllowAutoRedirect = False
        Return CType(request.GetResponse(), HttpWebResponse)
    End Function

    Public Function Read(ByVal id As Long) As String
        ' Fails the test unless the status is 200. Each call is a real view, so it lowers the view
        ' count and adds an audit row.
        Using response As HttpWebResponse = Fetch(Page & id), reader As New StreamReader(response.GetResponseStream())
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
            Return reader.ReadToEnd()
        End Using
    End Function

    ' Runs SQL on the page's database, with the values as @p0, @p1, ...; returns the first column of the first row.
    Public Function Sql(ByVal text As String, ByVal ParamArray values As Object()) As Object
        Using connection As New SqliteConnection("Data Source=" & Database)
            connection.Open()
            Dim command As New SqliteCommand(text, connection)
            ' Binds by position: values(0) becomes @p0, values(1) becomes @p1, and so on.
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Sub AddMessage(ByVal id As Long, ByVal message As String, ByVal toEmailAddress As String, ByVal passwordID As Object, ByVal passwordListID As Object, ByVal noViews As Integer)
        ' With no column list, the values follow the table's column order. Sender ID, first name
        ' and surname are fixed, and the audit test checks them.
        Sql("INSERT INTO SelfDestruct VALUES (@p0, @p1, '7', 'Ann', 'Lee', @p2, @p3, @p4, @p5)", id, message, toEmailAddress, passwordID, passwordListID, noViews)
    End Sub

    Public Sub RemoveMessage(ByVal id As Long)
        Sql("DELETE FROM SelfDestruct WHERE SelfDestructID = @p0", id)
        ' Also deletes the audit rows whose description names this id, so later count assertions
        ' start from zero.
        Sql("DELETE FROM Auditing WHERE Description LIKE @p0", "%Message of ID (" & id & ")%")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends TERM to the script's own process, waits for kill to finish, then waits for the
        ' script to exit.
        Process.Start("kill", "-TERM " & Start.Id).WaitForExit()
        Start.WaitForExit()
    End Sub
End Class

Public Class PageTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' Shown both after the last allowed view and for an id that never existed.
    ''' </summary>
    Private Const Gone As String = "Sorry, this Self Destruct Message no longer appears to exist."
    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub MessageIsSanitizedAndCountsDownItsViews()
        ' The <b> and <a> markup must survive. The expected text runs straight from </a> to
        ' </span>, so the script element must leave nothing behind.
        Site.AddMessage(9001, "Hi <b>bold</b> <a href=""https://example.com/"">link</a><script>alert(1)</script>", "bob@example.com", 11, 22, 3)
        Try
            Dim first As String = Site.Read(9001)
            Assert.Contains("Hi <b>bold</b> <a href=""https://example.com/"">link</a></span>", first)
            Assert.DoesNotContain("<script", first)
            ' Three views allowed: the first read says two more, the second one more and the third
            ' none. The fourth finds the row deleted and shows neither the view label nor its
            ' image.
            Assert.Contains(">This Message can only be viewed two more times.<", first)
            Assert.Contains(">This Message can only be viewed one more time.<", Site.Read(9001))
            Assert.Contains(">This Message cannot be viewed again.<", Site.Read(9001))
            Dim last As String = Site.Read(9001)
            Assert.Contains(Gone, last)
            Assert.DoesNotContain("NoViewsLabel", last)
            Assert.DoesNotContain("NoViewImage", last)
        Finally
            Site.RemoveMessage(9001)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownMessageNoLongerExists()
        Assert.Contains(Gone, Site.Read(987654321))
    End Sub

    <Fact>
    Public Sub PlainHttpRedirectsToSslError()
        Using response As HttpWebResponse = Site.Fetch(Site.PlainPage & "1")
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.EndsWith("/sslerror.aspx", response.Headers("Location"))
        End Using
    End Sub

    <Fact>
    Public Sub ThemeTakesTheSystemSettingsColoursOrTheDefaults()
        ' Saves both colours so Finally can restore them even after a failed assertion.
        Dim baseColor As Object = Site.Sql("SELECT BaseColor FROM SystemSettings")
        Dim backgroundColor As Object = Site.Sql("SELECT BackgroundColor FROM SystemSettings")
        Try
            Site.Sql("UPDATE SystemSettings SET BaseColor = '#123456', BackgroundColor = '#abcdef'")
            Dim themed As String = Site.Read(0)
            Assert.Contains("body { background-color: #abcdef !important; }.BaseColor { background-color: #123456 !important; }", themed)
            ' An empty BaseColor switches both colours to #FFFFFF and #0080af, although
            ' BackgroundColor still holds #abcdef.
            Site.Sql("UPDATE SystemSettings SET BaseColor = '', BackgroundColor = '#abcdef'")
            Assert.Contains("body { background-color: #FFFFFF !important; }.BaseColor { background-color: #0080af !important; }", Site.Read(0))
        Finally
            Site.Sql("UPDATE SystemSettings SET BaseColor = @p0, BackgroundColor = @p1", baseColor, backgroundColor)
        End Try
    End Sub

    <Fact>
    Public Sub EachViewIsAuditedWithTheRecipientAndPasswordOrUnknown()
        Site.AddMessage(9101, "audited", "bob@example.com", 11, 22, 2)
        Site.AddMessage(9102, "unaddressed", "", DBNull.Value, DBNull.Value, 1)
        Try
            Site.Read(9101)
            Site.Read(9101)
            ' Two reads give exactly two matching rows. The description's double space before
            ' "(7)" must match exactly.
            Assert.Equal(2L, Site.Sql("SELECT COUNT(*) FROM Auditing WHERE Activity = 'Self Destruct Message Read' AND UserID = '7' AND FirstName = 'Ann' AND Surname = 'Lee' " &
                                      "AND Description = @p0 AND IPAddress = '127.0.0.1' AND PasswordID = 11 AND PasswordListID = 22",
                                      "Ann Lee's  (7) Self Destruct Message of ID (9101) was read by the email address of bob@example.com."))
            Assert.Contains(">unaddressed<", Site.Read(9102))
            ' An empty recipient is audited as 'Unknown Email Address', and null password IDs stay
            ' NULL.
            Assert.Equal(1L, Site.Sql("SELECT COUNT(*) FROM Auditing WHERE Description = @p0 AND PasswordID IS NULL AND PasswordListID IS NULL",
                                      "Ann Lee's  (7) Self Destruct Message of ID (9102) was read by the email address of 'Unknown Email Address'."))
        Finally
            Site.RemoveMessage(9101)
            Site.RemoveMessage(9102)
        End Try
    End Sub

    <Fact>
    Public Sub UnreachableApiRedirectsToCustomError()
        Dim siteURL As Object = Site.Sql("SELECT SiteURL FROM SystemSettings")
        Try
            ' Points SiteURL at port 1, where nothing answers. The page then replies with a 302 to
            ' customerror.aspx instead of the message.
            Site.Sql("UPDATE SystemSettings SET SiteURL = 'https://127.0.0.1:1/'")
            Using response As HttpWebResponse = Site.Fetch(Site.Page & "1")
                Assert.Equal(HttpStatusCode.Found, response.StatusCode)
                Assert.EndsWith("/customerror.aspx", response.Headers("Location"))
            End Using
        Finally
            Site.Sql("UPDATE SystemSettings SET SiteURL = @p0", siteURL)
        End Try
    End Sub
End Class
