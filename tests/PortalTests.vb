' Calls the page through the host that test.sh starts on the seed data of seed.sql.
Public Class PortalTests
    ''' <summary>
    ''' The LP_URL environment variable overrides the default local address.
    ''' </summary>
    Private Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("LP_URL"), "http://127.0.0.1:8090/")
    ''' <summary>
    ''' The dates are written day first. This range is used for the hospital reports.
    ''' </summary>
    Private Const Hosp1Range As String = "&RefHosp=HOSP1&FrmDate=13/12/2026&Todate=15/12/2026"

    Private Shared Function Fetch(client As HttpClient, query As String) As String
        Return client.GetStringAsync(BaseUrl & query).Result
    End Function

    Private Shared Function SignedIn(userCode As String) As HttpClient
        ' The cookie container keeps the session cookie, so later requests from this client see
        ' what LPLogin stored in Session.
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
        ' The response is discarded because only the cookie matters. An empty user code leaves the
        ' session without a user.
        Fetch(client, "LPLogin.aspx?UserCode=" & userCode)
        Return client
    End Function

    Private Shared Function Report(query As String) As String
        ' Each report call uses a new client that is signed in as LABUSER.
        Return Fetch(SignedIn("LABUSER"), "LPAjaxRequest.aspx?ReqType=" & query)
    End Function

    ''' <summary>
    ''' Wrapping each value in "&gt;" and "&lt;" makes it match only the whole text of an element,
    ''' so P001 does not match inside P0010.
    ''' </summary>
    Private Shared Sub AssertPatients(html As String, held As String(), leftOut As String())
        For Each patient In held
            Assert.Contains(">" & patient & "<", html)
        Next
        For Each patient In leftOut
            Assert.DoesNotContain(">" & patient & "<", html)
        Next
    End Sub

    <Fact>
    Sub WithoutSignInAnswersSessionExpiredOnce()
        ' A client with no cookie container never gets a session, so the whole body must be
        ' exactly the expiry message.
        Assert.Equal("Session Expired.", Fetch(New HttpClient(), "LPAjaxRequest.aspx?ReqType=LP_TestCountReport"))
    End Sub

    <Fact>
    Sub SignInStandInOpensTheReports()
        Dim query = "LPAjaxRequest.aspx?ReqType=LP_TestCountReport" & Hosp1Range & "&type=OP"
        ' Signing in with an empty code stores no user, so the page still answers with the expiry
        ' message.
        Assert.Equal("Session Expired.", Fetch(SignedIn(""), query))
        Assert.Contains("Test Status Report", Fetch(SignedIn("LABUSER"), query))
    End Sub

    <Fact>
    Sub TestStatusReportHoldsTheTestsThatArentCancelled()
        Dim html = Report("LP_TestCountReport" & Hosp1Range & "&type=OP")
        AssertPatients(html, {"P001", "P008"}, {"P002", "P003", "P004", "P005", "P006", "P007"})
        ' Both patients must appear, and P001 must appear before P008 in the markup.
        Assert.True(html.IndexOf(">P001<") < html.IndexOf(">P008<"))
        Assert.Contains("<td>Yes</td>", html)
        Assert.Contains("<td>No</td>", html)
    End Sub

    <Fact>
    Sub CancelledTestsHoldsOnlyTheCancelled()
        Dim html = Report("LP_CancelledTestCountReport" & Hosp1Range & "&type=OP")
        AssertPatients(html, {"P003", "P009"}, {"P001", "P004", "P005", "P006", "P008"})
        ' The ampersand in the procedure name has to arrive HTML-encoded.
        Assert.Contains(">Urea &amp; Electrolytes<", html)
    End Sub

    <Fact>
    Sub PendingResultsHoldsTheUncheckedWithAPatientWithoutName()
        Dim html = Report("LP_PendingTestCountReport" & Hosp1Range & "&type=IP")
        AssertPatients(html, {"P002"}, {"P001", "P007", "P008"})
        ' The cell after P002 is empty, because that patient has no name, and the next cell holds
        ' the procedure.
        Assert.Matches(">P002</td>\s*<td[^>]*></td>\s*<td[^>]*>Blood Glucose<", html)
    End Sub

    <Fact>
    Sub CompletedResultsHoldsTheEnteredAndChecked()
        AssertPatients(Report("LP_CompleatedTestCountReport" & Hosp1Range & "&type=OP"), {"P001"}, {"P002", "P003", "P004", "P005", "P006", "P007", "P008"})
        Assert.Matches(">P007</td>\s*<td[^>]*></td>\s*<td[^>]*>Haemoglobin<", Report("LP_CompleatedTestCountReport" & Hosp1Range & "&type=IP"))
    End Sub

    <Fact>
    Sub ProcedureWiseCountCountsPerGroupAndTest()
        Dim html = Report("LP_ProcedureWiseCountReport" & Hosp1Range & "&type=OP")
        Assert.Contains("Procedure Group : HAEMATOLOGY", html)
        ' Complete Blood Count appears twice for this hospital, range and type.
        Assert.Matches(">Complete Blood Count</td>\s*<td[^>]*>2</td>", html)
        Assert.Matches(">Vitamin D</td>\s*<td[^>]*>1</td>", html)
        Assert.DoesNotContain("BIOCHEMISTRY", html)
        Assert.DoesNotContain("Haemoglobin", html)
    End Sub

    <Fact>
    Sub EmptyTypeBringsBothPatientTypes()
        ' An empty type takes in both the OP and IP patients, but still excludes the patients that
        ' are out of scope.
        AssertPatients(Report("LP_TestCountReport" & Hosp1Range & "&type="), {"P001", "P002", "P007", "P008"}, {"P003", "P006"})
    End Sub

    <Fact>
    Sub LabResultsHoldTheCheckedResultsOfThoseDays()
        ' This request has no RefHosp or type, because lab results are filtered only by date.
        Dim html = Report("LP_LabResult&FrmDate=13/12/2026&Todate=15/12/2026")
        Assert.Contains("Lab Results", html)
        AssertPatients(html, {"P001", "P006", "P007", "Hb 13.5 g/dL"}, {"P002", "P003", "P004", "P005", "P008"})
    End Sub

    <Fact>
    Sub FailedReportAnswersNothingAndIsLogged()
        ' 31/02/2026 is not a real date, so the page returns an empty body and writes an entry to
        ' ErrorLog.txt in the folder named by LP_APP_DATA.
        Assert.Equal("", Report("LP_LabResult&FrmDate=31/02/2026&Todate=15/12/2026"))
        Dim log = File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("LP_APP_DATA"), "ErrorLog.txt"))
        Assert.Contains("Method : Page_Load , Exception: Conversion from string ""31/02/2026""", log)
    End Sub
End Class
