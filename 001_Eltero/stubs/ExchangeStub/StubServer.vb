' Stand-in for the exchanges (not a real exchange): serves Binance (/api/v3), Gate (/api/v4), OKX
' (/api/v5) and the eNetGo service (any other path, tagged text posted) on http://127.0.0.1:PORT/
' for one account, checking each request's key and signature the way each exchange does.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web.Script.Serialization

''' <summary>
''' Keeps one Book per API, each started from the same balances, so orders placed through one API
''' never meet orders from another. Requests run one at a time on a single thread. Serve resets
''' Status for each request, and the error helpers change it.
''' </summary>
Public Class StubServer
    Private Listener As New HttpListener
    ''' <summary>
    ''' These are the one account's credentials. Binance, Gate and OKX check Key and a signature
    ''' made with Secret. OKX also checks Phrase, and eNetGo checks Key only.
    ''' </summary>
    Private Key As String
    Private Secret As String
    Private Phrase As String
    Private Binance As Book
    Private Gate As Book
    Private Okx As Book
    Private ENetGo As Book
    ''' <summary>
    ''' Gate futures orders are plain dictionaries that no Book ever fills. An order's id is its
    ''' position in this list plus one.
    ''' </summary>
    Private Futures As New List(Of Dictionary(Of String, Object))
    ''' <summary>
    ''' The JavaScriptSerializer writes dictionaries as JSON objects and arrays or lists as JSON
    ''' arrays.
    ''' </summary>
    Private Json As New JavaScriptSerializer
    ''' <summary>HTTP status of the reply being made.</summary>
    Private Status As Integer

    ''' <param name="balances">Starting balances such as "BTC=2", the same for each exchange.</param>
    Public Sub New(port As Integer, key As String, secret As String, phrase As String, balances As IEnumerable(Of String))
        Me.Key = key
        Me.Secret = secret
        Me.Phrase = phrase
        Dim start As New Dictionary(Of String, Decimal)
        For Each b As String In balances
            ' Each argument is split at "=", and the coin is upper-cased, so "btc=2" becomes BTC
            ' 2. A repeated coin keeps its last amount. An argument without "=" throws.
            start(b.Split("="c)(0).ToUpper()) = Dec(b.Split("="c)(1))
        Next
        ' Book's constructor builds a fresh array per coin, so the four accounts change
        ' independently.
        Binance = New Book(start)
        Gate = New Book(start)
        Okx = New Book(start)
        ENetGo = New Book(start)
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Sub Start()
        Listener.Start()
        ' A background thread does not keep the process alive. Program's endless sleep does.
        Dim th As New Thread(AddressOf Serve)
        th.IsBackground = True
        th.Start()
    End Sub

    Public Sub [Stop]()
        ' Closing the listener makes GetContext throw, which ends Serve's loop.
        Listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = Listener.GetContext()
            Catch ex As Exception
                Exit Do
            End Try
            Dim req As HttpListenerRequest = ctx.Request
            ' The body is read whole before routing, because the signature checks need its exact
            ' text.
            Dim body As String = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd()
            Dim path As String = req.RawUrl
            Dim query As String = ""
            ' For example, "/api/v3/order?symbol=BTCUSDT&signature=ab" gives path "/api/v3/order"
            ' and query "symbol=BTCUSDT&signature=ab".
            If path.Contains("?") Then
                query = path.Substring(path.IndexOf("?") + 1)
                path = path.Substring(0, path.IndexOf("?"))
            End If
            Dim reply As String
            ' This is reset for each request, because the error helpers overwrite it.
            Status = 200
            Try
                If path.StartsWith("/api/v3/") Then
                    reply = DoBinance(req, path, query, body)
                ElseIf path.StartsWith("/api/v4/") Then
                    reply = DoGate(req, path, query, body)
                ElseIf path.StartsWith("/api/v5/") Then
                    reply = DoOkx(req, body)
                Else
                    reply = DoENetGo(body)
                End If
            Catch ex As Exception
                Status = 500
                reply = ex.Message
            End Try
            Dim data As Byte() = Encoding.UTF8.GetBytes(reply)
            ctx.Response.StatusCode = Status
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(data, 0, data.Length)
            ctx.Response.Close()
        Loop
    End Sub

#Region "Binance"
    Private Function DoBinance(req As HttpListenerRequest, path As String, query As String, body As String) As String
        ' Parameters come from the query for a GET and from the body for a POST or DELETE.
        Dim pars As String = If(req.HttpMethod = "GET", query, body)
        If req.Headers("X-MBX-APIKEY") <> Key Then Return BnErr(401, -2015, "Invalid API-key, IP, or permissions for action.")
        Dim i As Integer = pars.LastIndexOf("&signature=")
        ' The signature is the text after the last "&signature=", which is 11 characters long. For
        ' "symbol=BTCUSDT&timestamp=1&signature=…", the signed text is
        ' "symbol=BTCUSDT&timestamp=1".
        If i < 0 OrElse Hex(New HMACSHA256(Utf(Secret)).ComputeHash(Utf(pars.Substring(0, i)))) <> pars.Substring(i + 11) Then
            Return BnErr(400, -1022, "Signature for this request is not valid.")
        End If
        Dim p As Dictionary(Of String, String) = ParseQuery(pars)
        ' A request without a symbol gets an empty base and quote, so only account still answers
        ' usefully.
        Dim sym As String = If(p.ContainsKey("symbol"), p("symbol"), "")
        Dim base As String = SplitSymbol(sym)
        Dim quote As String = sym.Substring(base.Length)
        Dim o As Order = Nothing
        Select Case req.HttpMethod & " " & path
            Case "POST /api/v3/order"
                o = Binance.Place(base, quote, p("side").ToLower(), Dec(p("price")), Dec(p("quantity")))
                If o Is Nothing Then Return BnErr(400, -2010, "Account has insufficient balance for requested action.")
                Return Json.Serialize(BnOrder(o))
            Case "DELETE /api/v3/order"
                o = Binance.Cancel(p("orderId"))
                If o Is Nothing Then Return BnErr(400, -2011, "Unknown order sent.")
                Return Json.Serialize(BnOrder(o))
            Case "GET /api/v3/order"
                o = Binance.Find(p("orderId"))
                If o Is Nothing Then Return BnErr(400, -2013, "Order does not exist.")
                Return Json.Serialize(BnOrder(o))
            Case "GET /api/v3/openOrders"
                ' openOrders lists only open orders. allOrders lists every order of the pair,
                ' whatever its state.
                Return Json.Serialize(Binance.OfPair(base, quote, True).ConvertAll(AddressOf BnOrder))
            Case "GET /api/v3/allOrders"
                Return Json.Serialize(Binance.Orders.FindAll(Function(x) x.Base = base AndAlso x.Quote = quote).ConvertAll(AddressOf BnOrder))
            Case "GET /api/v3/myTrades"
                ' An unknown orderId gives an empty trade list, not an error.
                o = Binance.Find(p("orderId"))
                Dim trades As New List(Of Object)
                If o IsNot Nothing Then
                    For Each fl As Fill In o.Fills
                        trades.Add(New Dictionary(Of String, Object) From {{"symbol", sym}, {"id", fl.Id}, {"orderId", o.Id}, {"price", F(fl.Price)},
                            {"qty", F(fl.Qty)}, {"commission", F(fl.Commission)}, {"commissionAsset", o.FeeCoin}, {"time", fl.Time}, {"isBuyer", o.Side = "buy"}})
                    Next
                End If
                Return Json.Serialize(trades)
            Case "GET /api/v3/account"
                Dim bals As New List(Of Object)
                ' Every coin in the Book is listed, including ones that Bal added at zero.
                For Each kv As KeyValuePair(Of String, Decimal()) In Binance.Balances
                    bals.Add(New Dictionary(Of String, Object) From {{"asset", kv.Key}, {"free", F(kv.Value(0))}, {"locked", F(kv.Value(1))}})
                Next
                Return Json.Serialize(New Dictionary(Of String, Object) From {{"accountType", "SPOT"}, {"balances", bals}})
        End Select
        Return BnErr(404, -1100, "Unknown endpoint " & path)
    End Function

    ''' <summary>
    ''' The HTTP status is set as a side effect, so callers return this text directly.
    ''' </summary>
    Private Function BnErr(http As Integer, code As Integer, msg As String) As String
        Status = http
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"code", code}, {"msg", msg}})
    End Function

    ''' <summary>
    ''' Cancelled takes precedence, so an order cancelled after a partial fill shows CANCELED. A
    ''' fully filled order shows FILLED.
    ''' </summary>
    Private Function BnOrder(o As Order) As Object
        Dim st As String = "NEW"
        If o.Cancelled Then
            st = "CANCELED"
        ElseIf Not o.IsOpen Then
            st = "FILLED"
        ElseIf o.Filled > 0 Then
            st = "PARTIALLY_FILLED"
        End If
        Return New Dictionary(Of String, Object) From {{"symbol", o.Base & o.Quote}, {"orderId", o.Id}, {"price", F(o.Px)}, {"origQty", F(o.Sz)},
            {"executedQty", F(o.Filled)}, {"cummulativeQuoteQty", F(o.FilledValue)}, {"status", st}, {"timeInForce", "GTC"}, {"type", "LIMIT"},
            {"side", o.Side.ToUpper()}, {"time", o.CTime}, {"updateTime", o.UTime}}
    End Function

    ''' <summary>
    ''' The base coin of a symbol such as BTCUSDT: what is left when a held coin, or else USDT,
    ''' ends it.
    ''' </summary>
    Private Function SplitSymbol(sym As String) As String
        ' Coins are tried in the dictionary's order, and the first one that ends the symbol wins.
        ' The length check keeps a symbol equal to a coin from leaving an empty base.
        For Each coin As String In Binance.Balances.Keys
            If sym.Length > coin.Length AndAlso sym.EndsWith(coin) Then Return sym.Substring(0, sym.Length - coin.Length)
        Next
        If sym.EndsWith("USDT") Then Return sym.Substring(0, sym.Length - 4)
        ' If nothing matches, the whole symbol is the base and the quote is empty.
        Return sym
    End Function
#End Region

#Region "Gate"
    Private Function DoGate(req As HttpListenerRequest, path As String, query As String, body As String) As String
        If req.Headers("KEY") <> Key Then Return GtErr(401, "INVALID_KEY", "Invalid key provided")
        ' The signed text is the method, path, query, lower-hex SHA-512 of the body and the
        ' Timestamp header, joined by line feeds. An empty body is still hashed.
        Dim signed As String = req.HttpMethod & vbLf & path & vbLf & query & vbLf & Hex(SHA512.Create().ComputeHash(Utf(body))) & vbLf & req.Headers("Timestamp")
        If Hex(New HMACSHA512(Utf(Secret)).ComputeHash(Utf(signed))) <> req.Headers("SIGN") Then
            Return GtErr(401, "INVALID_SIGNATURE", "Signature mismatch")
        End If
        Dim p As Dictionary(Of String, String) = ParseQuery(query)
        Dim b As Dictionary(Of String, Object) = Nothing
        If body <> "" Then b = Json.Deserialize(Of Dictionary(Of String, Object))(body)
        ' The id is the last path segment, so "/api/v4/spot/orders/7" gives "7". On the list
        ' paths, this value is simply unused.
        Dim id As String = path.Substring(path.LastIndexOf("/") + 1)
        Dim o As Order = Nothing
        ' POST to the orders path places an order. Any other method on that path lists orders:
        ' open ones when status is "open", the rest otherwise.
        If path = "/api/v4/spot/orders" AndAlso req.HttpMethod = "POST" Then
            Dim pair As String() = b("currency_pair").ToString().Split("_"c)
            o = Gate.Place(pair(0), pair(1), b("side").ToString(), Dec(b("price")), Dec(b("amount")))
            If o Is Nothing Then Return GtErr(400, "BALANCE_NOT_ENOUGH", "Not enough balance")
            Return Json.Serialize(GtOrder(o))
        ElseIf path = "/api/v4/spot/orders" Then
            Dim pair As String() = p("currency_pair").Split("_"c)
            Return Json.Serialize(Gate.OfPair(pair(0), pair(1), p("status") = "open").ConvertAll(AddressOf GtOrder))
        ElseIf path.StartsWith("/api/v4/spot/orders/") Then
            ' DELETE cancels the order. Any other method only looks it up.
            o = If(req.HttpMethod = "DELETE", Gate.Cancel(id), Gate.Find(id))
            If o Is Nothing Then Return GtErr(404, "ORDER_NOT_FOUND", "Order not found")
            Return Json.Serialize(GtOrder(o))
        ElseIf path = "/api/v4/spot/accounts" Then
            Dim accs As New List(Of Object)
            For Each kv As KeyValuePair(Of String, Decimal()) In Gate.Balances
                ' Without a currency parameter, every coin is listed.
                If Not p.ContainsKey("currency") OrElse p("currency") = kv.Key Then
                    accs.Add(New Dictionary(Of String, Object) From {{"currency", kv.Key}, {"available", F(kv.Value(0))}, {"locked", F(kv.Value(1))}})
                End If
            Next
            Return Json.Serialize(accs)
        ElseIf path = "/api/v4/futures/usdt/orders" AndAlso req.HttpMethod = "POST" Then
            ' A futures order starts with left equal to size and is never filled. create_time is a
            ' Double in seconds, so 12345 ms gives 12.345.
            Dim fo As New Dictionary(Of String, Object) From {{"id", Futures.Count + 1}, {"contract", b("contract")}, {"size", b("size")},
                {"left", b("size")}, {"price", b("price")}, {"tif", b("tif")}, {"status", "open"}, {"finish_as", ""}, {"fill_price", "0"},
                {"create_time", Book.NowMs() / 1000}}
            Futures.Add(fo)
            Return Json.Serialize(fo)
        ElseIf path.StartsWith("/api/v4/futures/usdt/orders/") Then
            Dim fo As Dictionary(Of String, Object) = Futures.Find(Function(x) x("id").ToString() = id)
            ' A GET returns a futures order in any status. A DELETE only accepts an open one.
            If fo Is Nothing OrElse (req.HttpMethod = "DELETE" AndAlso fo("status").ToString() <> "open") Then
                Return GtErr(404, "ORDER_NOT_FOUND", "Order not found")
            End If
            If req.HttpMethod = "DELETE" Then
                fo("status") = "finished"
                fo("finish_as") = "cancelled"
            End If
            Return Json.Serialize(fo)
        End If
        Return GtErr(404, "NOT_FOUND", "Unknown endpoint " & path)
    End Function

    Private Function GtErr(http As Integer, lbl As String, msg As String) As String
        Status = http
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"label", lbl}, {"message", msg}})
    End Function

    ''' <summary>
    ''' There are only three states, so a partly filled order still shows "open".
    ''' </summary>
    Private Function GtOrder(o As Order) As Object
        Dim st As String = "open"
        If o.Cancelled Then
            st = "cancelled"
        ElseIf Not o.IsOpen Then
            st = "closed"
        End If
        Return New Dictionary(Of String, Object) From {{"id", o.Id.ToString()}, {"create_time_ms", o.CTime}, {"update_time_ms", o.UTime},
            {"status", st}, {"currency_pair", o.Base & "_" & o.Quote}, {"type", "limit"}, {"account", "spot"}, {"side", o.Side},
            {"amount", F(o.Sz)}, {"price", F(o.Px)}, {"time_in_force", "gtc"}, {"left", F(o.Left)}, {"filled_total", F(o.FilledValue)},
            {"fee", F(o.Fee)}, {"fee_currency", o.FeeCoin}}
    End Function
#End Region

#Region "OKX"
    Private Function DoOkx(req As HttpListenerRequest, body As String) As String
        If req.Headers("OK-ACCESS-KEY") <> Key Then Return OkErr(401, "50111", "Invalid OK-ACCESS-KEY")
        If req.Headers("OK-ACCESS-PASSPHRASE") <> Phrase Then Return OkErr(401, "50105", "Invalid OK-ACCESS-PASSPHRASE")
        ' RawUrl includes the query, so a GET's signature covers "/api/v5/trade/order?instId=…". A
        ' POST adds its JSON body to the signed text.
        Dim signed As String = req.Headers("OK-ACCESS-TIMESTAMP") & req.HttpMethod & req.RawUrl & body
        If Convert.ToBase64String(New HMACSHA256(Utf(Secret)).ComputeHash(Utf(signed))) <> req.Headers("OK-ACCESS-SIGN") Then
            Return OkErr(401, "50113", "Invalid Sign")
        End If
        Dim path As String = req.Url.AbsolutePath
        Dim p As Dictionary(Of String, String) = ParseQuery(req.Url.Query.TrimStart("?"c))
        ' Body fields are merged over query fields, so a key sent both ways takes its body value.
        If body <> "" Then
            For Each kv As KeyValuePair(Of String, Object) In Json.Deserialize(Of Dictionary(Of String, Object))(body)
                p(kv.Key) = kv.Value.ToString()
            Next
        End If
        ' "BTC-USDT" gives {"BTC","USDT"}. A missing instId becomes "-", which still yields two
        ' empty parts.
        Dim pair As String() = If(p.ContainsKey("instId"), p("instId"), "-").Split("-"c)
        Dim o As Order = Nothing
        Select Case req.HttpMethod & " " & path
            Case "POST /api/v5/trade/order"
                o = Okx.Place(pair(0), pair(1), p("side"), Dec(p("px")), Dec(p("sz")))
                ' OkSErr leaves Status at 200, so an order error arrives as HTTP 200 with code
                ' "1".
                If o Is Nothing Then Return OkSErr("", "51008", "Order failed. Insufficient balance.")
                Return OkData(New Dictionary(Of String, Object) From {{"ordId", o.Id.ToString()}, {"clOrdId", ""}, {"sCode", "0"}, {"sMsg", "Order placed"}})
            Case "POST /api/v5/trade/cancel-order"
                o = Okx.Cancel(p("ordId"))
                If o Is Nothing Then Return OkSErr(p("ordId"), "51400", "Cancellation failed as the order has been filled, canceled or does not exist.")
                Return OkData(New Dictionary(Of String, Object) From {{"ordId", o.Id.ToString()}, {"clOrdId", ""}, {"sCode", "0"}, {"sMsg", ""}})
            Case "GET /api/v5/trade/order"
                o = Okx.Find(p("ordId"))
                ' This is HTTP 200 with an empty data array. The client reads the code "51603"
                ' rather than the status.
                If o Is Nothing Then Return OkErr(200, "51603", "Order does not exist")
                Return OkData(OkOrder(o))
            Case "GET /api/v5/trade/orders-pending"
                ' The array goes in as the ParamArray itself, so each order becomes one element of
                ' data. A single OkOrder becomes a one-element data.
                Return OkData(Okx.OfPair(pair(0), pair(1), True).ConvertAll(AddressOf OkOrder).ToArray())
            Case "GET /api/v5/trade/orders-history"
                Return OkData(Okx.OfPair(pair(0), pair(1), False).ConvertAll(AddressOf OkOrder).ToArray())
            Case "GET /api/v5/account/balance"
                Dim details As New List(Of Object)
                For Each kv As KeyValuePair(Of String, Decimal()) In Okx.Balances
                    If Not p.ContainsKey("ccy") OrElse p("ccy") = kv.Key Then
                        details.Add(New Dictionary(Of String, Object) From {{"ccy", kv.Key}, {"availBal", F(kv.Value(0))}, {"frozenBal", F(kv.Value(1))},
                            {"eq", F(kv.Value(0) + kv.Value(1))}})
                    End If
                Next
                ' Reply data[0] is {uTime, details}, which is the shape the client reads as
                ' data(0).details.
                Return OkData(New Dictionary(Of String, Object) From {{"uTime", Book.NowMs().ToString()}, {"details", details}})
        End Select
        Return OkErr(404, "50014", "Unknown endpoint " & path)
    End Function

    Private Function OkData(ParamArray data() As Object) As String
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"code", "0"}, {"msg", ""}, {"data", data}})
    End Function

    ''' <summary>
    ''' The empty data array lets a reader of data[0] see that there is nothing to read.
    ''' </summary>
    Private Function OkErr(http As Integer, code As String, msg As String) As String
        Status = http
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"code", code}, {"msg", msg}, {"data", New Object() {}}})
    End Function

    ''' <summary>
    ''' An order error: code 1, with sCode and sMsg in data[0].
    ''' </summary>
    Private Function OkSErr(ordId As String, sCode As String, sMsg As String) As String
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"code", "1"}, {"msg", "Operation failed."},
            {"data", New Object() {New Dictionary(Of String, Object) From {{"ordId", ordId}, {"clOrdId", ""}, {"sCode", sCode}, {"sMsg", sMsg}}}}})
    End Function

    ''' <summary>
    ''' avgPx stays "" until something fills. The fee is written negated, so 0.001 becomes "-0.001".
    ''' </summary>
    Private Function OkOrder(o As Order) As Object
        Dim st As String = "live"
        If o.Cancelled Then
            st = "canceled"
        ElseIf Not o.IsOpen Then
            st = "filled"
        ElseIf o.Filled > 0 Then
            st = "partially_filled"
        End If
        Return New Dictionary(Of String, Object) From {{"instType", "SPOT"}, {"instId", o.Base & "-" & o.Quote}, {"ordId", o.Id.ToString()},
            {"clOrdId", ""}, {"px", F(o.Px)}, {"sz", F(o.Sz)}, {"ordType", "limit"}, {"side", o.Side}, {"avgPx", If(o.Filled > 0, F(o.AvgPx), "")},
            {"accFillSz", F(o.Filled)}, {"fee", F(-o.Fee)}, {"feeCcy", o.FeeCoin}, {"state", st}, {"cTime", o.CTime.ToString()},
            {"uTime", o.UTime.ToString()}}
    End Function
#End Region

#Region "eNetGo"
    Private Function DoENetGo(body As String) As String
        ' Only the API key is checked, and no signature is checked. Each field is read from its
        ' tag.
        If Tag(body, "APIkey") <> Key Then Return EnErr("APIkey error")
        Dim base As String = Tag(body, "bia").Trim().ToUpper()
        Dim quote As String = Tag(body, "bib").Trim().ToUpper()
        Dim o As Order = Nothing
        Select Case Tag(body, "act")
            ' The act names must match these texts exactly and are not trimmed, as "tradeorde"
            ' shows.
            Case "tradeorde"
                o = ENetGo.Place(base, quote, Tag(body, "side").Trim().ToLower(), Dec(Tag(body, "px")), Dec(Tag(body, "sz")))
                If o Is Nothing Then Return EnErr("余额不足 insufficient balance")
                Return EnOk(o.Id.ToString())
            Case "cancelorder"
                o = ENetGo.Cancel(Tag(body, "ordId"))
                If o Is Nothing Then Return EnErr("订单不存在 order not found")
                Return EnOk(o.Id.ToString())
            Case "findorder"
                o = ENetGo.Find(Tag(body, "ordId"))
                If o Is Nothing Then Return EnErr("订单不存在 order not found")
                Return EnOk(EnOrder(o))
            Case "getorderspending"
                Return EnOk(ENetGo.OfPair(base, quote, True).ConvertAll(AddressOf EnOrder))
            Case "getordershistory"
                Return EnOk(ENetGo.OfPair(base, quote, False).ConvertAll(AddressOf EnOrder))
            Case "getbalances"
                Dim coin As String = Tag(body, "bicode").Trim().ToUpper()
                ' Bal adds an unknown coin at zero, so getbalances never fails. sum is the free
                ' plus the locked amount.
                Dim b As Decimal() = ENetGo.Bal(coin)
                Return EnOk(New Dictionary(Of String, Object) From {{"bicode", coin}, {"yue", b(0)}, {"lock", b(1)}, {"sum", b(0) + b(1)}})
        End Select
        Return EnErr("unknown act " & Tag(body, "act"))
    End Function

    Private Function EnOk(vl As Object) As String
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"ret", "OK"}, {"err", ""}, {"vl", vl}})
    End Function

    ''' <summary>
    ''' An error carries no vl, since the clients read vl into a structure.
    ''' </summary>
    Private Function EnErr(err As String) As String
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"ret", "ERR"}, {"err", err}})
    End Function

    ''' <summary>
    ''' A record names first the coin it gives: the base coin for a sell, the quote coin for a buy.
    ''' Status 1 while open, 2 done, 9 cancelled.
    ''' </summary>
    Private Function EnOrder(o As Order) As Object
        ' Cancelled takes precedence over filled, and a partly filled order still counts as 1.
        Dim st As Integer = 1
        If o.Cancelled Then
            st = 9
        ElseIf Not o.IsOpen Then
            st = 2
        End If
        ' For example, a buy of 0.5 BTC against USDT at 20000 gives bizhonga USDT, bizhongb BTC
        ' and jiazhi 10000. usern carries the API key.
        Return New Dictionary(Of String, Object) From {{"idn", o.Id}, {"usern", Key}, {"bizhonga", If(o.Side = "sell", o.Base, o.Quote)},
            {"bizhongb", If(o.Side = "sell", o.Quote, o.Base)}, {"price", o.Px}, {"liang", o.Sz}, {"jiazhi", o.Px * o.Sz}, {"fei", o.Fee},
            {"status", st}, {"avgPrice", o.AvgPx}, {"sumliang", o.Filled}, {"sumjiazhi", o.FilledValue}, {"cretime", o.CTime}, {"bidtime", o.UTime}}
    End Function

    ''' <summary>
    ''' Finds the first opening tag and the first closing tag after it, and returns "" if either is
    ''' missing. For example, in "&lt;act&gt;findorder&lt;/act&gt;", i becomes 5, j is 14, and the
    ''' result is "findorder".
    ''' </summary>
    Private Shared Function Tag(text As String, name As String) As String
        Dim i As Integer = text.IndexOf("<" & name & ">")
        If i < 0 Then Return ""
        i += name.Length + 2
        Dim j As Integer = text.IndexOf("</" & name & ">", i)
        If j < 0 Then Return ""
        Return text.Substring(i, j - i)
    End Function
#End Region

    ''' <summary>
    ''' Pieces without "=" are dropped, values are unescaped but keys are not, and a repeated key
    ''' keeps its last value. An empty query gives an empty dictionary.
    ''' </summary>
    Private Shared Function ParseQuery(q As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each kv As String In q.Split("&"c)
            If kv.Contains("=") Then d(kv.Substring(0, kv.IndexOf("="))) = Uri.UnescapeDataString(kv.Substring(kv.IndexOf("=") + 1))
        Next
        Return d
    End Function

    Private Shared Function Utf(s As String) As Byte()
        ' Nothing is read as "", so a missing header hashes like an empty one.
        Return Encoding.UTF8.GetBytes(If(s, ""))
    End Function

    Private Shared Function Hex(bytes As Byte()) As String
        ' The hex is lower-case with no separators, which is the form the client compares against.
        Return BitConverter.ToString(bytes).Replace("-", "").ToLower()
    End Function

    ''' <summary>
    ''' Amounts as the exchanges take them: digits and a point, no exponent, no comma.
    ''' </summary>
    Private Shared Function Dec(v As Object) As Decimal
        ' "0.5" and "-1" parse. "1e-5", "1,000" or text with spaces around it throw, and the
        ' request then fails with HTTP 500.
        Return Decimal.Parse(v.ToString(), NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function F(d As Decimal) As String
        ' Up to ten decimals are written, with trailing zeros dropped and rounding at the tenth
        ' place. For example, 2.5000 gives "2.5" and 0.00000000001 gives "0".
        Return d.ToString("0.##########", CultureInfo.InvariantCulture)
    End Function
End Class
