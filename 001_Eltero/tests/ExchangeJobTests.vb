Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Eltero.Quantization.DorkDll
Imports Xunit

''' <summary>
''' Each job through DllMain.DoSome, as a host calls it, against the exchange stand-in on a free
''' loopback port; the host settings point every client at it.
''' </summary>
Public Class ExchangeJobTests
    Implements IDisposable

    ''' <summary>
    ''' These match the keys the StubServer is created with in New, so requests sign correctly;
    ''' ExchangeRefusalsGiveCode2 passes other keys in their place.
    ''' </summary>
    Private Const Keys As String = "<APIKey>k1</APIKey><SKey>s1</SKey><phrase>p1</phrase>"
    ''' <summary>
    ''' xUnit builds a new instance for each test and calls Dispose after it, so every test gets its
    ''' own server and fresh balances.
    ''' </summary>
    Private Stub As ExchangeStub.StubServer

    Public Sub New()
        Dim port As Integer = FreePort()
        ' The starting balances are BTC 2 and USDT 100000; the availBal and frozenBal checks below
        ' count from these.
        Stub = New ExchangeStub.StubServer(port, "k1", "s1", "p1", {"BTC=2", "USDT=100000"})
        Stub.Start()
        PointAt("http://127.0.0.1:" & port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Stub.Stop()
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port; the listener stops at once so the StubServer
        ' can bind it, and the port is only known to be free at that moment.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Shared Sub PointAt(url As String)
        Environment.SetEnvironmentVariable("BIAN_HOST", url)
        Environment.SetEnvironmentVariable("GATE_HOST", url)
        Environment.SetEnvironmentVariable("OKEX_HOST", url)
        ' eNetGo alone gets the /enetgo path, so its requests are told apart by path while the
        ' other three share the bare address.
        Environment.SetEnvironmentVariable("ENETGO_HOST", url & "/enetgo")
    End Sub

    ''' <summary>
    ''' The request is the act, the exchange, the key tags (Keys unless given) and then the extra
    ''' tags, sent through DllMainTests.Ask.
    ''' </summary>
    Private Shared Function Ask(act As String, ex As String, more As String, Optional keyText As String = Keys) As Dictionary(Of String, Object)
        Return DllMainTests.Ask("<act>" & act & "</act><exchange>" & ex & "</exchange>" & keyText & more)
    End Function

    ''' <summary>
    ''' Places a limit order on BTC/USDT, fails the test unless Code is 0, and returns the order id
    ''' from data.
    ''' </summary>
    Private Shared Function Order(ex As String, side As String, sz As String, px As String) As String
        Dim ret As Dictionary(Of String, Object) = Ask("tradeorder", ex, "<bia>btc</bia><bib>usdt</bib><side>" & side & "</side><ordType>limit</ordType><sz>" & sz & "</sz><px>" & px & "</px>")
        Assert.Equal(0, ret("Code"))
        Return ret("data")
    End Function

    Private Shared Function Find(ex As String, id As String) As Dictionary(Of String, Object)
        Dim ret As Dictionary(Of String, Object) = Ask("findorder", ex, "<bia>btc</bia><bib>usdt</bib><ordId>" & id & "</ordId>")
        Assert.Equal(0, ret("Code"))
        Return ret("data")
    End Function

    ''' <summary>
    ''' Code is not checked here; the caller reads availBal and frozenBal from the returned data.
    ''' </summary>
    Private Shared Function Usdt(ex As String) As Dictionary(Of String, Object)
        Return Ask("getbalances", ex, "<bicode>usdt</bicode>")("data")
    End Function

    ''' <summary>
    ''' eNetGo passes its own status through: 1 preparing, 2 done, 9 cancelled.
    ''' </summary>
    <Theory>
    <InlineData("eNetGo", "1", "9")>
    <InlineData("OKEX", "0", "2")>
    <InlineData("BiAn", "0", "2")>
    <InlineData("Gate", "0", "2")>
    Public Sub OrderIsPlacedFoundListedCancelled(ex As String, openState As String, cancelledState As String)
        ' A buy of 0.5 at 30000 freezes 0.5 × 30000 = 15000 USDT.
        Dim id As String = Order(ex, "buy", "0.5", "30000")
        Assert.Equal(openState, Find(ex, id)("state"))
        Assert.Equal(15000D, CDec(Usdt(ex)("frozenBal")))
        ' JavaScriptSerializer hands a JSON array back as an ArrayList, so it is cast to
        ' IEnumerable(Of Object) before Assert.Contains can take a predicate.
        Dim pending As IEnumerable(Of Object) = CType(Ask("getorderspending", ex, "<bia>btc</bia><bib>usdt</bib>")("data"), ArrayList).Cast(Of Object)()
        Assert.Contains(pending, Function(o) o("ordId") = id AndAlso o("side") = "buy")

        Dim cancel As Dictionary(Of String, Object) = Ask("cancelorder", ex, "<bia>btc</bia><bib>usdt</bib><ordId>" & id & "</ordId>")
        Assert.Equal(0, cancel("Code"))
        ' A successful cancel echoes the order id back in data.
        Assert.Equal(id, cancel("data"))
        Dim history As IEnumerable(Of Object) = CType(Ask("getordershistory", ex, "<bia>btc</bia><bib>usdt</bib>")("data"), ArrayList).Cast(Of Object)()
        Assert.Contains(history, Function(o) o("ordId") = id AndAlso o("state") = cancelledState)
        Dim bal As Dictionary(Of String, Object) = Usdt(ex)
        ' Cancelling releases the whole 15000, so nothing stays frozen and availBal is back to
        ' 100000.
        Assert.Equal(0D, CDec(bal("frozenBal")))
        Assert.Equal(100000D, CDec(bal("availBal")))
    End Sub

    <Theory>
    <InlineData("eNetGo", "1", "2")>
    <InlineData("OKEX", "3", "1")>
    <InlineData("BiAn", "3", "1")>
    <InlineData("Gate", "3", "1")>
    Public Sub CrossingOrdersFillAtTheRestingPrice(ex As String, partlyState As String, filledState As String)
        Dim buy As String = Order(ex, "buy", "0.5", "30000")
        ' The sell at 29000 crosses the resting buy at 30000 and fills 0.3 at 30000, not 29000;
        ' the buy keeps 0.2 open and is partly filled, the sell is fully filled, and sumjiazhi is
        ' 0.3 × 30000 = 9000.
        Dim sell As String = Order(ex, "sell", "0.3", "29000")
        Dim b As Dictionary(Of String, Object) = Find(ex, buy)
        Dim s As Dictionary(Of String, Object) = Find(ex, sell)
        Assert.Equal(partlyState, b("state"))
        Assert.Equal(filledState, s("state"))
        Assert.Equal(0.3D, CDec(b("sumliang")))
        Assert.Equal(30000D, CDec(b("avgPrice")))
        Assert.Equal(30000D, CDec(s("avgPrice")))
        Assert.Equal(9000D, CDec(s("sumjiazhi")))
        ' 0.1% of what each side receives: 0.3 BTC for the buy, 9000 USDT for the sell.
        Assert.Equal(0.0003D, Math.Abs(CDec(b("fei"))))
        ' 0.1% of 9000 USDT is 9; Math.Abs makes both fee checks pass whatever sign the exchange
        ' gives the fee.
        Assert.Equal(9D, Math.Abs(CDec(s("fei"))))
    End Sub

    ''' <summary>
    ''' Amounts go out as plain decimals with a point, whatever their size or the machine's culture.
    ''' </summary>
    <Theory>
    <InlineData("eNetGo")>
    <InlineData("OKEX")>
    <InlineData("BiAn")>
    <InlineData("Gate")>
    Public Sub AmountsAreSentAsPlainDecimals(ex As String)
        Order(ex, "buy", "0.00005", "30000")
        ' 0.00005 × 30000 = 1.5 USDT frozen.
        Assert.Equal(1.5D, CDec(Usdt(ex)("frozenBal")))
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under de-DE the comma is the decimal separator, so "0,5" means 0.5 and freezes a further
        ' 15000; the total is 1.5 + 15000 = 15001.5.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Order(ex, "buy", "0,5", "30000")
        Finally
            ' The thread's culture is restored even when the order fails, so later tests on the
            ' same thread keep their culture.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(15001.5D, CDec(Usdt(ex)("frozenBal")))
    End Sub

    <Fact>
    Public Sub BiAnPlacesAnOrderAfterACancelOnTheSameClient()
        ' One BiAn client is used for an order, its cancel and a second order, so whatever the
        ' cancel leaves on the client must not stop the next order.
        Dim bian As New BiAn("k1", "s1", "p1")
        Dim id As String = bian.tradeorder("btc", "usdt", "buy", "limit", 0.5, 30000).data
        Assert.Equal(0, bian.cancelorder("btc", "usdt", id).Code)
        Assert.Equal(0, bian.tradeorder("btc", "usdt", "buy", "limit", 0.5, 30000).Code)
    End Sub

    ''' <summary>
    ''' sz is the value in USDT: 30 at 30000 buys 30 / (0.0001 × 30000) = 10 contracts; a sell is
    ''' a negative size.
    ''' </summary>
    <Fact>
    Public Sub GateContractOrderIsPlacedFoundCancelled()
        Dim pair As String = "<bia>btc</bia><bib>usdt</bib>"
        ' 15 USDT at 30000 is 15 / (0.0001 × 30000) = 5 contracts, sent as −5 for a sell; these
        ' contract acts return Gate's own order object rather than the Code and data wrapper.
        Assert.Equal(-5, Ask("hyorder", "Gate", pair & "<side>sell</side><ordType>limit</ordType><sz>15</sz><px>30000</px>")("size"))
        Dim placed As Dictionary(Of String, Object) = Ask("hyorder", "Gate", pair & "<side>buy</side><ordType>limit</ordType><sz>30</sz><px>30000</px>")
        Assert.Equal("BTC_USDT", placed("contract"))
        Assert.Equal(10, placed("size"))
        Dim id As String = placed("id").ToString()
        ' The order reads open, the cancel reports finish_as cancelled, and a later lookup reads
        ' finished.
        Assert.Equal("open", Ask("hyfindorder", "Gate", pair & "<ordId>" & id & "</ordId>")("status"))
        Assert.Equal("cancelled", Ask("hycancelorder", "Gate", pair & "<ordId>" & id & "</ordId>")("finish_as"))
        Assert.Equal("finished", Ask("hyfindorder", "Gate", pair & "<ordId>" & id & "</ordId>")("status"))
    End Sub

    ''' <summary>
    ''' eNetGo knows the account by its key alone, so there a wrong key stands for a wrong secret.
    ''' </summary>
    <Theory>
    <InlineData("eNetGo", "<APIKey>bad</APIKey>", "APIkey error")>
    <InlineData("OKEX", "<APIKey>k1</APIKey><SKey>bad</SKey><phrase>p1</phrase>", "Invalid Sign")>
    <InlineData("BiAn", "<APIKey>k1</APIKey><SKey>bad</SKey>", "Signature for this request is not valid.")>
    <InlineData("Gate", "<APIKey>k1</APIKey><SKey>bad</SKey>", "Signature mismatch")>
    Public Sub ExchangeRefusalsGiveCode2(ex As String, badKeys As String, message As String)
        ' Only this call uses the bad keys; the calls after it use the default Keys.
        Dim ret As Dictionary(Of String, Object) = Ask("getbalances", ex, "<bicode>btc</bicode>", badKeys)
        Assert.Equal(2, ret("Code"))
        Assert.Equal(message, ret("Msg"))
        ' With good keys, id 999 names no order, so both lookup and cancel are refused with Code
        ' 2.
        Assert.Equal(2, Ask("findorder", ex, "<bia>btc</bia><bib>usdt</bib><ordId>999</ordId>")("Code"))
        Assert.Equal(2, Ask("cancelorder", ex, "<bia>btc</bia><bib>usdt</bib><ordId>999</ordId>")("Code"))
        ' 10 × 30000 = 300000 USDT is more than the 100000 held, so the order is refused; availBal
        ' stays 100000, so a refused order freezes nothing.
        Assert.Equal(2, Ask("tradeorder", ex, "<bia>btc</bia><bib>usdt</bib><side>buy</side><ordType>limit</ordType><sz>10</sz><px>30000</px>")("Code"))
        Assert.Equal(100000D, CDec(Usdt(ex)("availBal")))
    End Sub

    <Theory>
    <InlineData("eNetGo")>
    <InlineData("OKEX")>
    <InlineData("BiAn")>
    <InlineData("Gate")>
    Public Sub NoServerGivesCode1WithTheTransportMessage(ex As String)
        ' Nothing listens on a port that was just freed, so the connection is refused; the next
        ' test's constructor points the clients at its own server again.
        PointAt("http://127.0.0.1:" & FreePort())
        Dim ret As Dictionary(Of String, Object) = Ask("getbalances", ex, "<bicode>btc</bicode>")
        Assert.Equal(1, ret("Code"))
        Assert.Contains("refused", CStr(ret("Msg")).ToLower())
    End Sub

End Class
