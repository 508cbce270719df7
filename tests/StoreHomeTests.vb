Imports System.Diagnostics
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Xunit

' Drives the running site (start.sh) over HTTP, on the rows of tests/data.sql.
Public Class StoreHomeTests
    ''' <summary>
    ''' All requests go to the site started separately on this address and port.
    ''' </summary>
    Private Const Site As String = "http://127.0.0.1:8080/"

    Private Shared Async Function SignIn(ByVal UserCode As String) As Task(Of (Client As HttpClient, Html As String))
        Dim client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(Site)}
        ' The cookie container keeps the session cookie across calls and the login's redirect is
        ' followed, so Html is the StoreHome page as first served to this user of HO1.
        Return (client, Await client.GetStringAsync("Login.aspx?UserCode=" & UserCode & "&HoCode=HO1"))
    End Function

    ' Posts as the browser's PageMethods proxy does and returns its "d".
    Private Shared Async Function PageMethod(ByVal client As HttpClient, ByVal Name As String, ByVal Args As Object) As Task(Of JsonElement)
        ' The argument object is serialized to JSON, so its property names must match the page
        ' method's parameter names.
        Dim response = Await client.PostAsync("StoreHome.aspx/" & Name, New StringContent(JsonSerializer.Serialize(Args), Encoding.UTF8, "application/json"))
        ' ASP.NET AJAX wraps a page method's return value in a JSON object under d.
        Return JsonDocument.Parse(Await response.Content.ReadAsStringAsync()).RootElement.GetProperty("d")
    End Function

    ' A postback of the page's form raised by the control named target, with the store counter chosen.
    Private Shared Async Function PostBack(ByVal client As HttpClient, ByVal Html As String, ByVal Target As String, Optional ByVal Counter As String = "C1") As Task(Of String)
        Dim fields As New Dictionary(Of String, String)
        ' Copies every hidden field written with its attributes in this order, such as the view
        ' state, decoding the HTML entities its value was written with.
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            fields(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' The control's UniqueID inside the master's content placeholder, as __doPostBack would
        ' post it.
        fields("__EVENTTARGET") = "ctl00$DoctorContentPlaceHolder$" & Target
        ' The master page copies this posted value into Session("StoreCounter").
        fields("ctl00$cmbCounter") = Counter
        Dim response = Await client.PostAsync("StoreHome.aspx", New FormUrlEncodedContent(fields))
        Return Await response.Content.ReadAsStringAsync()
    End Function

    Private Shared Function Tiles(ByVal Html As String) As Integer
        ' A tile is counted by its class attribute in the server's single-quoted markup.
        Return Regex.Matches(Html, "class='LGBorder LGShadow LabDashBoard'").Count
    End Function

    <Fact>
    Public Async Function Dashboard_ShowsTheGroupsTilesOnlyToSignedInUsers() As Task
        Dim page = (Await SignIn("U1")).Html
        For Each tile In {"divPURCHASEORDERS", "divALERTMESSAGES", "divPURCHASEANDISSUE", "divTOP10SUPPLIERS"}
            Assert.Contains("id='" & tile & "'", page)
        Next
        Assert.Contains("LoadPurchaseOrders();LoadalertMessages('E');LoadPurchaseAndIssue();LoadTop10ItemsAndSuppliers();", page)
        Assert.Contains("$('#divLeftMenu').hide();", page)
        ' U3 gets a page without a single tile.
        Assert.Equal(0, Tiles((Await SignIn("U3")).Html))
        Dim anonymous = Await New HttpClient().GetAsync(Site & "StoreHome.aspx")
        ' RequestMessage holds the last request sent, so after the followed redirect its URI is
        ' the login page.
        Assert.EndsWith("/Login.aspx", anonymous.RequestMessage.RequestUri.AbsolutePath)
    End Function

    <Fact>
    Public Async Function NextAndPrev_PageThroughMoreThanSixTiles() As Task
        Dim session = Await SignIn("U2")
        ' U2 has seven tiles; the page shows six at a time, with Prev absent on the first page and
        ' Next absent on the last.
        Assert.Equal(6, Tiles(session.Html))
        Assert.DoesNotContain("value=""Prev""", session.Html)
        Dim nextPage = Await PostBack(session.Client, session.Html, "btnNext")
        Assert.Equal(1, Tiles(nextPage))
        Assert.Contains("Tile 7", nextPage)
        Assert.DoesNotContain("value=""Next""", nextPage)
        ' This postback is built from the second page's own hidden fields, not the first page's.
        Dim prevPage = Await PostBack(session.Client, nextPage, "btnPrev")
        Assert.Equal(6, Tiles(prevPage))
        Assert.Contains("Tile 1", prevPage)
    End Function

    <Fact>
    Public Async Function CounterChange_ReloadsTilesForTheOtherCounter() As Task
        Dim session = Await SignIn("U1")
        Assert.Contains("PO-101", (Await PageMethod(session.Client, "LoadPurchaseOrders", New With {.OrderType = "R", .Days = 10})).GetProperty("Table").GetString())
        ' The btnCounterChange postback sends C2 in cmbCounter and answers with the tile scripts
        ' again.
        Dim redrawn = Await PostBack(session.Client, session.Html, "btnCounterChange", "C2")
        Assert.Contains("LoadPurchaseOrders();", redrawn)
        ' The same call as before now returns C2's orders and none of the earlier ones, so the
        ' counter is read from the session on each call.
        Dim orders = (Await PageMethod(session.Client, "LoadPurchaseOrders", New With {.OrderType = "R", .Days = 10})).GetProperty("Table").GetString()
        Assert.Contains("PO-201", orders)
        Assert.DoesNotContain("PO-101", orders)
    End Function

    <Fact>
    Public Async Function LoadPurchaseOrders_ListsTheOrdersOfTheTypeWithinTheDays() As Task
        Dim client = (Await SignIn("U1")).Client
        Dim recent = Await PageMethod(client, "LoadPurchaseOrders", New With {.OrderType = "R", .Days = 10})
        ' PO-101 must come before PO-102, following the query's newest-date-first order.
        Assert.Matches("PO-101.*PO-102", recent.GetProperty("Table").GetString())
        Assert.DoesNotContain("PO-103", recent.GetProperty("Table").GetString())
        Assert.Equal("2", recent.GetProperty("RowsCount").GetString())
        ' Widening Days from 10 to 20 brings in PO-103, which the 10-day window left out.
        Assert.Contains("PO-103", (Await PageMethod(client, "LoadPurchaseOrders", New With {.OrderType = "R", .Days = 20})).GetProperty("Table").GetString())
        Dim pending = (Await PageMethod(client, "LoadPurchaseOrders", New With {.OrderType = "P", .Days = 10})).GetProperty("Table").GetString()
        Assert.Contains("PO-101", pending)
        Assert.DoesNotContain("PO-102", pending)
        Dim completed = (Await PageMethod(client, "LoadPurchaseOrders", New With {.OrderType = "C", .Days = 10})).GetProperty("Table").GetString()
        Assert.Contains("PO-102", completed)
        Assert.DoesNotContain("PO-101", completed)
        ' With type X the count is 0; RowsCount comes back as a string.
        Assert.Equal("0", (Await PageMethod(client, "LoadPurchaseOrders", New With {.OrderType = "X", .Days = 10})).GetProperty("RowsCount").GetString())
    End Function

    <Theory>
    <InlineData("E", "B-Exp1,B-Exp2", "B-Old,B-Ok,B-Zero,B-C2")>
    <InlineData("M", "Paracetamol", "Amoxicillin,Cetirizine")>
    <InlineData("O", "Amoxicillin", "Paracetamol,Cetirizine")>
    Public Async Function LoadAlertMessages_ListsOnlyTheTabsRows(ByVal TabType As String, ByVal Listed As String, ByVal Left As String) As Task
        ' New With {TabType} takes its property name from the variable, which matches the page
        ' method's parameter.
        Dim result = Await PageMethod((Await SignIn("U1")).Client, "LoadAlertMessages", New With {TabType})
        Dim table = result.GetProperty("Table").GetString()
        For Each entry In Listed.Split(","c)
            Assert.Contains(entry, table)
        Next
        For Each entry In Left.Split(","c)
            Assert.DoesNotContain(entry, table)
        Next
        ' RowsCount must equal the number of listed names, so no row beyond them is returned.
        Assert.Equal(Listed.Split(","c).Length.ToString(), result.GetProperty("RowsCount").GetString())
    End Function

    <Theory>
    <InlineData("M", 670, 200)>
    <InlineData("Y", 700, 240)>
    Public Async Function LoadPurchaseAndIssue_PutsEachAmountInItsSeries(ByVal Type As String, ByVal Purchased As Decimal, ByVal Issued As Decimal) As Task
        Dim xml = (Await PageMethod((Await SignIn("U1")).Client, "LoadPurchaseAndIssue", New With {Type})).GetString()
        ' For one series, takes the text from its seriesname attribute to the first following
        ' </dataset> (Singleline lets the lazy match cross lines) and sums every value attribute
        ' in it.
        Dim total = Function(series As String) Regex.Matches(Regex.Match(xml, "seriesname='" & series & "'.*?</dataset>", RegexOptions.Singleline).Value, "value='([\d.]+)'").Sum(Function(m) Decimal.Parse(m.Groups(1).Value))
        ' Y covers every year while M keeps only the last twelve months, so the yearly totals can
        ' exceed the monthly ones, as 700 does 670.
        Assert.Equal(Purchased, total("Purchase"))
        Assert.Equal(Issued, total("Issue"))
    End Function

    <Theory>
    <InlineData("I", "COUNT", "paracetamol")>
    <InlineData("I", "COST", "amoxicillin")>
    <InlineData("S", "COUNT", "Alpha Pharma")>
    <InlineData("S", "COST", "Beta Meds")>
    Public Async Function LoadTop10ItemsAndSuppliers_OrdersByCountOrCost(ByVal CompType As String, ByVal Type As String, ByVal First As String) As Task
        Dim xml = (Await PageMethod((Await SignIn("U1")).Client, "LoadTop10ItemsAndSuppliers", New With {CompType, Type})).GetString()
        ' The first set element is the top row of the ranking; StartsWith also holds when the name
        ' shown is the 12-character alias.
        Assert.StartsWith(First, Regex.Match(xml, "<set name='([^']*)'").Groups(1).Value)
    End Function

    <Fact>
    Public Async Function Cancelclk_CancelsTheListedPendingRequests() As Task
        Dim client = (Await SignIn("U1")).Client
        Assert.Equal("Success", (Await PageMethod(client, "cancelclk", New With {.slno = "1,2,"})).GetString())
        ' The second call finds those requests no longer pending and gets the other message.
        Assert.NotEqual("Success", (Await PageMethod(client, "cancelclk", New With {.slno = "1,2,"})).GetString())
        Using con As New NpgsqlConnection("Host=localhost;Database=pharmacystore;Username=pharmacystore;Password=pharmacystore")
            con.Open()
            ' Each request becomes its number, status and canceller or a dash, so 1XU1 is request
            ' 1 cancelled by U1 and 3P- is request 3 still pending with no canceller.
            Dim rows = CStr(New NpgsqlCommand("SELECT string_agg(prn_slno || prc_status || coalesce(prc_cancelby, '-'), ' ' ORDER BY prn_slno) FROM pending_requests", con).ExecuteScalar())
            Assert.Equal("1XU1 2XU1 3P-", rows)
        End Using
    End Function

    ' The charts draw on timers of their own, so a busy machine may need another look.
    <Fact>
    Public Sub Browser_FillsTheTilesFromTheData()
        Dim dom As String = ""
        For attempt = 1 To 5
            ' Each attempt starts a headless Chromium with a fresh profile folder; the virtual
            ' time budget lets the page's scripts and timers run before --dump-dom prints the DOM
            ' to standard output.
            Dim chrome = Process.Start(New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking " &
                "--disable-component-update --disable-sync --run-all-compositor-stages-before-draw --user-data-dir=" & IO.Directory.CreateTempSubdirectory().FullName &
                " --virtual-time-budget=15000 --dump-dom " & Site & "Login.aspx?UserCode=U1&HoCode=HO1") With {.RedirectStandardOutput = True, .RedirectStandardError = True})
            dom = chrome.StandardOutput.ReadToEnd()
            chrome.WaitForExit()
            ' Two svg elements mean both charts were drawn; after five tries the last DOM is used
            ' as it is.
            If Regex.Matches(dom, "<svg").Count = 2 Then Exit For
        Next
        ' Takes the DOM from the tile's id to the next LabDashBoard" or the end; the dumped DOM
        ' quotes attributes with double quotes, unlike the server's markup.
        Dim tile = Function(id As String) Regex.Match(dom, "id=""" & id & """.*?(?=LabDashBoard""|$)", RegexOptions.Singleline).Value
        Assert.Contains("PO-101", tile("divPURCHASEORDERS"))
        Assert.Contains("B-Exp1", tile("divALERTMESSAGES"))
        Assert.Contains("<svg", tile("divPURCHASEANDISSUE"))
        Assert.Contains("<svg", tile("divTOP10SUPPLIERS"))
    End Sub
End Class
