Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports Xunit

' Drives the running site (./site.sh start) over HTTP as a browser does: GET, then postbacks with the page's
' own fields. Each test starts from the seed data: returns 101 to 103 wait, 100 was received as store return 7 of ST01.
Public Class StockReturnPageTests

    Private Const PagePath As String = "/PharmacyStore/Stocksysatro.aspx"
    ''' <summary>
    ''' The port must match the one the site was started on. It falls back to 8080 when PORT is
    ''' unset.
    ''' </summary>
    Private ReadOnly Site As String = "http://127.0.0.1:" + If(Environment.GetEnvironmentVariable("PORT"), "8080")
    Private ReadOnly AppData As String
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a client with no session
    ''' cookie. The cookies from SignIn then carry the session into later postbacks.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})

    Public Sub New()
        Dim dir As New DirectoryInfo(AppContext.BaseDirectory)
        ' Walks up from the build output to the folder holding the seed script. If there is none,
        ' dir becomes Nothing and the constructor throws.
        Do Until File.Exists(Path.Combine(dir.FullName, "src", "App_Data", "PharmacyStore.sql"))
            dir = dir.Parent
        Loop
        AppData = Path.Combine(dir.FullName, "src", "App_Data")
        ' Reloads the seed data before every test, so rows deleted or tables dropped by one test
        ' do not reach the next.
        Sqlite(File.ReadAllText(Path.Combine(AppData, "PharmacyStore.sql")))
    End Sub

    <Fact>
    Public Sub WithoutSessionAsksToSignIn()
        Dim html As String = Client.GetStringAsync(Site + PagePath).Result
        ' StartsWith checks that the message is the whole start of the answer, with no page drawn
        ' before it.
        Assert.StartsWith("Session Expired Please Login.", html)
        Assert.Empty(Returns(html))
    End Sub

    <Fact>
    Public Sub ListsWaitingReturnsAndNarrowsThemByItem()
        Dim html As String = SignIn()
        Assert.Equal({"101", "102", "103"}, Returns(html))
        Assert.Contains("01/12/2026", html)

        ' Posting btnShow as the event target with hdnItemcode stands in for the item search.
        ' IT002 keeps 101 and 102, the only returns holding that item.
        html = Postback(html, {"__EVENTTARGET", "btnShow", "hdnItemcode", "IT002"})
        Assert.Equal({"101", "102"}, Returns(html))

        html = Postback(html, {"__EVENTTARGET", "btnShow", "hdnItemcode", "IT999"})
        Assert.Empty(Returns(html))
        Assert.Contains("No Data Found", html)
        ' With no returns listed, the page registers a script that disables Save.
        Assert.Contains("CheckBoxValueCheckedCheck(); $('input[id*=btnSave]').attr('disabled','disabled')", html)
    End Sub

    <Fact>
    Public Sub TickedReturnsShowTheirItems()
        Dim html As String = ShowItems(SignIn(), "101")
        ' Joins the text of every cell that holds no markup with "|", so one row's cells can be
        ' matched as a single run.
        Dim cells As String = String.Join("|", Regex.Matches(html, "<td[^>]*>([^<]*)</td>").Select(Function(m) m.Groups(1).Value))
        Assert.Contains("|Paracetamol 500mg|Tablets|B2301|Medline Distributors|30/06/2028|20|2.45", cells)
        Assert.Contains("|Cough Syrup 100ml|Syrups|S775|Care Pharma Agencies|31/08/2027|2|85.75", cells)
        Assert.DoesNotContain("Cetirizine", cells)

        ' An item line whose purchase line is not found shows blank item cells; Save then stores nothing.
        Sqlite("DELETE FROM PURCHASE_LINE WHERE ITC_CODE = 'IT002'")
        html = ShowItems(SignIn(), "101")
        ' With the purchase line gone, the cells drawn from it come out empty, while the batch,
        ' expiry and quantity from the return line stay.
        Assert.Contains("|2|||S775||31/08/2027|2|", String.Join("|", Regex.Matches(html, "<td[^>]*>([^<]*)</td>").Select(Function(m) m.Groups(1).Value)))
        Assert.Contains("ShowError('Warning','No Item Found');", Save(html, "101"))
        ' The one row left is the seeded master of return 100.
        Assert.Equal("1", Sqlite("SELECT COUNT(*) FROM STORE_RETURN_MST"))
    End Sub

    <Fact>
    Public Sub SaveReceivesTickedReturnsUnderTheCountersNextNumber()
        ' The items must be shown first so that their lines are on the form that Save posts.
        Dim html As String = Save(ShowItems(SignIn(), "101", "103"), "101", "103")
        Assert.Contains("ShowError('info','Data Saved Successfully !');", html)
        Assert.Equal({"102"}, Returns(html))
        ' sqlite3 prints columns joined by "|". Both masters take 8, one past the seeded 7. Their
        ' amounts are line sums: 161.8 = 37 + 124.8 and 49.5 = 18.5 + 31.
        Assert.Equal("101|8|161.8|37,124.8" + vbLf + "103|8|49.5|18.5,31", Sqlite("SELECT m.INVNREF_NO, m.SMN_NO, m.SMN_AMOUNT, GROUP_CONCAT(d.AMOUNT) FROM STORE_RETURN_MST m" +
            " JOIN STORE_RETURN_DET d ON d.ST_CODE = m.ST_CODE AND d.SMN_NO = m.SMN_NO AND d.INVNREF_NO = m.INVNREF_NO GROUP BY m.INVNREF_NO"))
        ' Quantity 10 at rate 3.1 gives amount 31. The dates are stored with a time part.
        Assert.Equal("ST01|8|103|IT003|C118|10|3.1|31|4.6|2028-01-31 00:00:00|PI|5002|2026-10-02 00:00:00|1|S01|5", Sqlite("SELECT ST_CODE, SMN_NO," +
            " INVNREF_NO, ITC_CODE, BATCH_NO, QTY, PRATE, AMOUNT, MRP, EXPIRY_DATE, DOC_TYPE, DOC_NO, DOC_DATE, SIC_SLNO, SU_CODE, TXN_SALPER FROM STORE_RETURN_DET WHERE ITC_CODE = 'IT003'"))
    End Sub

    <Fact>
    Public Sub SaveStoresNothingWithoutCanteenOutletOrWhenAWriteFails()
        Sqlite("UPDATE HOSPITAL_SETTINGS SET HOC_CANTEENISSUEOUTLET = NULL")
        ' With no canteen outlet set, Save stops before writing anything, and every return still
        ' waits.
        Dim html As String = Save(ShowItems(SignIn(), "101"), "101")
        Assert.Contains("ShowError('info','Canteen Issue/Return Outlet not set');", html)
        Assert.Equal({"101", "102", "103"}, Returns(html))
        Assert.Equal("1", Sqlite("SELECT COUNT(*) FROM STORE_RETURN_MST"))

        ' With no table for the item lines, writing them fails after the master row: that row rolls back too.
        Sqlite("UPDATE HOSPITAL_SETTINGS SET HOC_CANTEENISSUEOUTLET = 'CO01'; DROP TABLE STORE_RETURN_DET")
        html = Save(ShowItems(SignIn(), "101"), "101")
        Assert.Contains("ShowError('Error','Error On Save');", html)
        ' A count of 1 and 'N' show that the master row rolled back and the return was not marked
        ' received.
        Assert.Equal("1|N", Sqlite("SELECT COUNT(*), (SELECT INVCRECEIVED FROM CANTEEN_RETURN WHERE INVNREF_NO = 101) FROM STORE_RETURN_MST"))
    End Sub

    ' The page's scripts in headless Chromium: the item search, ticking one return and the header, Save's message.
    <Fact>
    Public Sub InTheBrowserSearchTickAndSaveWork()
        Dim options As New ChromeOptions With {.BinaryLocation = "/usr/bin/chromium"}
        options.AddArguments("--headless", "--no-sandbox", "--disable-gpu", "--disable-quic", "--no-first-run", "--disable-background-networking",
                             "--disable-component-update", "--disable-sync", "--user-data-dir=" + Directory.CreateTempSubdirectory().FullName)
        Using browser As New ChromeDriver(ChromeDriverService.CreateDefaultService("/usr/bin", "chromedriver"), options)
            Dim wait As New WebDriverWait(browser, TimeSpan.FromSeconds(30))
            browser.Navigate().GoToUrl(Site + "/stubs/SignIn.aspx")
            browser.FindElement(By.CssSelector("input[type=submit]")).Click()
            browser.FindElement(By.Id("txtItemSearch")).SendKeys("IT002" + Keys.Enter)
            ' Enter in the search box posts the search back; the wait ends once two returns are
            ' listed.
            wait.Until(Function(d) Returns(d.PageSource).Length = 2)
            browser.FindElement(By.Id("txtItemSearch")).Clear()
            ' An empty search lists all three returns again.
            browser.FindElement(By.Id("txtItemSearch")).SendKeys(Keys.Enter)
            wait.Until(Function(d) Returns(d.PageSource).Length = 3)

            ' The marker survives only if the page is never reloaded, so it shows the ticking
            ' below ran by script.
            browser.ExecuteScript("window.notReloaded = true;")
            browser.FindElement(By.Name("rptReturns$ctl01$chkItems")).Click()
            wait.Until(Function(d) d.FindElements(By.CssSelector("#tblMasterItems tr")).Count = 4)
            ' The header row's check box ticks every return, which grows the items table from 4
            ' rows to 10.
            browser.FindElement(By.Name("rptReturns$ctl00$chkAll")).Click()
            wait.Until(Function(d) d.FindElements(By.CssSelector("#tblMasterItems tr")).Count = 10)
            Assert.Equal(True, browser.ExecuteScript("return window.notReloaded;"))

            browser.FindElement(By.Id("btnSave")).Click()
            Assert.Equal("Data Saved Successfully !", wait.Until(Function(d) d.FindElement(By.CssSelector(".swal-text"))).Text)
            ' All three returns are now received, so none waits and Save is left disabled.
            Assert.Equal("No Data Found", browser.FindElement(By.Id("infodiv")).Text)
            Assert.Equal("true", browser.FindElement(By.Id("btnSave")).GetAttribute("disabled"))
        End Using
    End Sub

    Private Function SignIn() As String
        ' The stub signs in as user STORE1 at counter ST01 of H01. Its answer is used as the store
        ' page's HTML.
        Return Send("/stubs/SignIn.aspx", New Dictionary(Of String, String) From {{"UserCode", "STORE1"}, {"StoreCounter", "ST01"}, {"HoCode", "H01"}})
    End Function

    ' Ticks the returns and posts back through btndummy, as ticking one in the browser does.
    Private Function ShowItems(ByVal html As String, ByVal ParamArray refNos() As String) As String
        ' A submit button's name in the posted form makes ASP.NET raise that button's click; its
        ' value does not matter.
        Return Postback(html, Tick(html, refNos).Concat({"btndummy", "text"}).ToArray())
    End Function

    Private Function Save(ByVal html As String, ByVal ParamArray refNos() As String) As String
        Return Postback(html, Tick(html, refNos).Concat({"__EVENTTARGET", "btnSave"}).ToArray())
    End Function

    ' The names and values that tick the given returns' check boxes.
    Private Function Tick(ByVal html As String, ByVal refNos() As String) As String()
        ' Pairs each row's hidrefno value with the row's name prefix. It needs name to come before
        ' value in the tag. "on" is what a browser posts for a ticked box with no value.
        Return Regex.Matches(html, "name=""(rptReturns\$ctl\d+\$)hidrefno""[^>]*value=""([^""]*)""").
            Where(Function(m) refNos.Contains(m.Groups(2).Value)).
            SelectMany(Function(m) {m.Groups(1).Value + "chkItems", "on"}).ToArray()
    End Function

    ' The ref numbers of the returns listed.
    Private Function Returns(ByVal html As String) As String()
        Return Regex.Matches(html, "name=""rptReturns\$ctl\d+\$hidrefno""[^>]*value=""([^""]*)""").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ' Posts the form back with its hidden and text fields as the page drew them, and the names and values given after them.
    Private Function Postback(ByVal html As String, ByVal nameValues() As String) As String
        Dim fields As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(html, "<input [^>]*>")
            Dim name As Match = Regex.Match(input.Value, "name=""([^""]+)""")
            ' Only hidden and text inputs are copied, so view state goes back but no check box is
            ' ticked and no button is clicked unless the caller adds them.
            If name.Success AndAlso Regex.IsMatch(input.Value, "type=""(hidden|text)""") Then
                ' Decoded so that entities in the attribute go back as the characters the page
                ' meant.
                fields(name.Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
            End If
        Next
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            ' Later pairs override the page's own values, as hdnItemcode does for the search.
            fields(nameValues(i)) = nameValues(i + 1)
        Next
        Return Send(PagePath, fields)
    End Function

    Private Function Send(ByVal path As String, ByVal fields As Dictionary(Of String, String)) As String
        Dim response As HttpResponseMessage = Client.PostAsync(Site + path, New FormUrlEncodedContent(fields)).Result
        Dim html As String = response.Content.ReadAsStringAsync().Result
        ' A failing status fails the test with the response body as its message.
        Assert.True(response.IsSuccessStatusCode, html)
        Return html
    End Function

    Private Function Sqlite(ByVal sql As String) As String
        ' sqlite3 reads the SQL from standard input and prints each row on its own line.
        Dim start As New ProcessStartInfo("sqlite3", Path.Combine(AppData, "PharmacyStore.db")) With {.RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using proc As Process = Process.Start(start)
            proc.StandardInput.Write(sql)
            ' Closing input ends the script so that sqlite3 exits. Output is read before
            ' WaitForExit so a full pipe cannot block it.
            proc.StandardInput.Close()
            ' Trim drops the final newline, so a single value compares as "1".
            Dim output As String = proc.StandardOutput.ReadToEnd().Trim()
            proc.WaitForExit()
            Return output
        End Using
    End Function

End Class
