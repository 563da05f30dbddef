' Tests of the pages, over HTTP, against the site that ./start.sh serves.
Public Module Site
    ''' <summary>
    ''' One client serves every test. Redirects are not followed, so a test sees the 302 and its
    ''' Location itself. Cookies are not stored, so no token carries over from one request to the
    ''' next.
    ''' </summary>
    Private ReadOnly oClient As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False}) With
        {.BaseAddress = New Uri("http://127.0.0.1:8080/ReportPortalSDK/")}

    Public Function GetPage(ByVal sPath As String) As String
        ' Blocks on the async call through Result. GetStringAsync throws on a non-success status,
        ' so a failing page fails the test here.
        Return oClient.GetStringAsync(sPath).Result
    End Function

    Public Function Post(ByVal sPath As String, ByVal sForm As String) As HttpResponseMessage
        ' The form body is sent as given, so callers must URL-encode values themselves. With ASCII
        ' encoding, non-ASCII characters are replaced rather than sent.
        Return oClient.PostAsync(sPath, New StringContent(sForm, Text.Encoding.ASCII, "application/x-www-form-urlencoded")).Result
    End Function

    ' Runs SQL on the site's database, with the values as parameters @0, @1, ...
    Public Sub Execute(ByVal sSql As String, ByVal ParamArray aValues() As Object)
        ' Connects straight to the site's database, beside the pages, so tests can seed rows the
        ' pages read and remove them afterwards.
        Using oDb As New MySqlConnector.MySqlConnection("Server=127.0.0.1;Port=3306;User ID=reportportal;Password=rp-site-pass;Database=ReportPortal")
            oDb.Open()
            Dim oCommand As New MySqlConnector.MySqlCommand(sSql, oDb)
            For i As Integer = 0 To aValues.Length - 1
                ' Names follow array position, so the first value binds to @0 and the second to
                ' @1.
                oCommand.Parameters.AddWithValue("@" & i, aValues(i))
            Next
            oCommand.ExecuteNonQuery()
        End Using
    End Sub
End Module

Public Class LoginPageTests
    <Fact>
    Public Sub ListsUsersAndHandsAPickedUserToThePortalWithAToken()
        Dim sPage As String = GetPage("login.aspx")
        Assert.Contains("<option value=""admin"">admin</option>", sPage)
        Assert.Contains("<option value=""guest"">guest</option>", sPage)

        ' Picking a listed user must answer 302 to the portal's login page and set a token cookie.
        ' The regex only requires that the cookie's value is non-empty.
        Dim oResponse As HttpResponseMessage = Post("login.aspx", "selUserName=guest&btnLogin=Login")
        Assert.Equal(Net.HttpStatusCode.Found, oResponse.StatusCode)
        Assert.Equal("/ReportPortal/login.aspx", oResponse.Headers.Location.OriginalString)
        Assert.Contains(oResponse.Headers.GetValues("Set-Cookie"), Function(c) Regex.IsMatch(c, "^token=[^;]+"))
    End Sub

    <Fact>
    Public Sub ListsAUserNameWithASpaceAsOneValue()
        ' The row is deleted in Finally, so a failing assert still leaves the user table as the
        ' other tests expect it.
        Execute("INSERT INTO AppUser (UserName) VALUES (@0)", "Jane Doe")
        Try
            Assert.Contains("<option value=""Jane Doe"">Jane Doe</option>", GetPage("login.aspx"))
        Finally
            Execute("DELETE FROM AppUser WHERE UserName = @0", "Jane Doe")
        End Try
    End Sub

    <Fact>
    Public Sub AnUnknownUserGetsNoTokenAndStays()
        Dim oResponse As HttpResponseMessage = Post("login.aspx", "selUserName=nobody&btnLogin=Login")
        Assert.Equal(Net.HttpStatusCode.OK, oResponse.StatusCode)
        ' Passes when there is no Set-Cookie header at all, or when none of its cookies is named
        ' token.
        Assert.False(oResponse.Headers.Contains("Set-Cookie") AndAlso oResponse.Headers.GetValues("Set-Cookie").Any(Function(c) c.StartsWith("token=")))
    End Sub
End Class

Public Class LoginTestPageTests
    <Theory>
    <InlineData("ADMIN", "Admin123", "Success :)")>
    <InlineData("admin", "admin12", "Unable to Login :(")>
    <InlineData("nobody", "admin123", "Unable to Login :(")>
    Public Sub ChecksThePasswordStoredForTheUser(ByVal sUserName As String, ByVal sPassword As String, ByVal sAnswer As String)
        ' Values go into the form unencoded. The first case expects success although its name and
        ' password differ only in letter case from the values in the other cases.
        Dim oResponse As HttpResponseMessage = Post("loginTest.aspx", "txtUserName=" & sUserName & "&txtPassword=" & sPassword & "&btnLogin=Login")
        ' The answer sits between two opening p tags, matching the page's markup exactly.
        Assert.Contains("<p>" & sAnswer & "<p>", oResponse.Content.ReadAsStringAsync().Result)
    End Sub
End Class

Public Class ReportListPageTests
    Private Shared Function Reports(ByVal sQuery As String) As String()
        ' Collects the text of each link whose tag closes with a quote just before it, in page
        ' order, so Assert.Equal also checks the order.
        Return Regex.Matches(GetPage("reportList.aspx" & sQuery), """>([^<]+)</a>").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub ListsEveryReportByNameWithLinksThatOpenIt()
        Dim sPage As String = GetPage("reportList.aspx")
        Assert.Equal({"Customer List", "Monthly Revenue", "Sales by Region"}, Reports(""))
        Assert.Contains("<a href=""javascript:GetReport(2,0)"">Monthly Revenue</a>", sPage)
        Assert.DoesNotContain("GetReport(2,1)", sPage)
        ' The token is a 36-character run of hex digits and hyphens at the end of each link URL.
        Assert.Matches("&token=[0-9a-f-]{36}""", sPage)
    End Sub

    <Fact>
    Public Sub FolderAndReportTypeNarrowTheListAndEditAddsEditLinks()
        ' folderId=1 and reportType=1 each leave two of the three reports. edit=1 changes the
        ' second GetReport argument from 0 to 1.
        Assert.Equal({"Monthly Revenue", "Sales by Region"}, Reports("?folderId=1"))
        Assert.Equal({"Customer List", "Sales by Region"}, Reports("?reportType=1"))
        Assert.Contains("<a href=""javascript:GetReport(3,1)"">", GetPage("reportList.aspx?folderId=2&edit=1"))
    End Sub

    <Fact>
    Public Sub ShowsNoReportsWhenUrlIntegrationIsOff()
        ' The setting is restored to True in Finally, since the other report tests expect reports
        ' to be listed.
        Execute("UPDATE AppSettings SET ParamValue = @0 WHERE Param = 'URLIntegration'", "False")
        Try
            Dim sPage As String = GetPage("reportList.aspx")
            Assert.Contains("URL Integration is not enabled", sPage)
            Assert.DoesNotContain("GetReport(1,0)", sPage)
        Finally
            Execute("UPDATE AppSettings SET ParamValue = @0 WHERE Param = 'URLIntegration'", "True")
        End Try
    End Sub

    <Fact>
    Public Sub ShowsAReportNameAsText()
        Execute("INSERT INTO Report (ReportName, ReportType, FolderId) VALUES (@0, 1, 3)", "Profit & Loss <Draft>")
        Try
            ' The page must encode & as &amp; and the angle brackets as &lt; and &gt;.
            Assert.Contains(""">Profit &amp; Loss &lt;Draft&gt;</a>", GetPage("reportList.aspx?folderId=3"))
        Finally
            ' This removes every report in folder 3, not only the one inserted above.
            Execute("DELETE FROM Report WHERE FolderId = 3")
        End Try
    End Sub
End Class

Public Class WebForm1PageTests
    <Fact>
    Public Sub ListsUsersByIdAndShowsAToken()
        Dim sPage As String = GetPage("webForm1.aspx")
        ' Option values here are unquoted user ids, whereas login.aspx uses quoted names.
        Assert.Contains("<option value=1>admin</option>", sPage)
        Assert.Contains("<option value=2>guest</option>", sPage)
        Assert.Matches("Token: [0-9a-f-]{36}<", sPage)
    End Sub

    <Fact>
    Public Sub ShowsAUserNameAsText()
        Execute("INSERT INTO AppUser (UserName) VALUES (@0)", "Ann <ops@example.com>")
        Try
            Assert.Contains(">Ann &lt;ops@example.com&gt;</option>", GetPage("webForm1.aspx"))
        Finally
            Execute("DELETE FROM AppUser WHERE UserName = @0", "Ann <ops@example.com>")
        End Try
    End Sub
End Class
