' Wraps the Binance spot REST API on top of one shared TradesIO transport. It places, cancels and
' queries orders, sums trade commissions and reads one asset's balance. Each call builds its
' parameters, signs the query string with HMAC-SHA256 using the secret key, sets path and HTTP
' method on TDIO, and then sends. Every reply is sorted the same way: text with no "{" gives Code
' 1 with the raw text, text containing "code" gives Code 2 with the exchange's code and message,
' and anything else is parsed as success with Code 0. Order replies are mapped to TrdOrder through
' BaTrdRsToBzTrd, which sends another request for filled or partly filled orders, so overlapping
' calls on one instance would overwrite each other's path and method.
Namespace Quantization.DorkDll
''' <summary>
''' 请注意，在币安这并没有组合的概念，即并不区分单组合和多组合
''' </summary>
''' <remarks></remarks>
Public Class BiAn

    ''' <summary>
    ''' Single transport shared by every method. Each request writes RequestPath and Method into it
    ''' just before sending, and those values persist into the next call until they are overwritten.
    ''' </summary>
    Private TDIO As New TradesIO

    ''' <summary>
    ''' Kept apart from TDIO.OKSecretkey because QianMing reads it from here to sign each parameter
    ''' string.
    ''' </summary>
    Private Secretkey As String
    ''' <summary>
    ''' Fills TDIO with the Binance host, HTTPS and the three credentials, and sets proxy mode "0".
    ''' ProxyIP and ProxyPort are set here but left unused under that mode by anything shown.
    ''' </summary>
    Public Sub New(APIKeyx As String, SKeyx As String, phrasex As String)
        TDIO.OKHost = "https://api.binance.com" 'https://www.okex.com/api/v5
        ' Environ returns an empty string for an unset variable, so the default host stays unless
        ' BIAN_HOST is given.
        If Environ("BIAN_HOST") <> "" Then TDIO.OKHost = Environ("BIAN_HOST")
        TDIO.HttpProt = HttpProtocol.HttpS
        TDIO.OKACCESSKEY = APIKeyx
        TDIO.OKSecretkey = SKeyx
        TDIO.OKACCESSPASSPHRASE = phrasex
        Secretkey = SKeyx

        TDIO.UseProxy = "0" '"0为走系统默认.1为不使用代理.2为使用用户定义代理"
        TDIO.ProxyIP = "127.0.0.1"
        TDIO.ProxyPort = 10808

    End Sub


    ''' <summary>
    ''' When this is 1, tradeorder prints the signed body and the raw reply through OutPut. No other
    ''' method reads this flag.
    ''' </summary>
    Public IsDebug As Integer = 1


    '币安统一的返回接口：有时正常返回，有时却是{"code":-1149,"msg":"Order would immediately match and take"}
    '交易返回
    Public Structure BianTradeRet
        ''' <summary>
        ''' Only orderId is read from this reply, by tradeorder and cancelorder.
        ''' </summary>
        Public orderId As String
        Public symbol As String
    End Structure

    '查询订单，订单取消
    Public Structure BianTrdRs
        ''' <summary>产品ID 比如：ETCBTC</summary> 
        Public symbol As String
        ''' <summary>
        ''' All fields stay strings as received. BaTrdRsToBzTrd converts executedQty and
        ''' cummulativeQuoteQty to Decimal to work out the average price.
        ''' </summary>
        Public orderId As String
        Public price As String
        Public origQty As String
        Public origQuoteOrderQty As String
        ''' <summary>累计成交数量 </summary>
        Public executedQty As String
        ''' <summary>累计成交金额(成交总金额,按计价币计算) </summary>
        Public cummulativeQuoteQty As String
        ''' <summary>订单状态</summary>
        Public status As String
        Public type As String
        Public side As String
        Public time As String
        Public updateTime As String
    End Structure
    Public Structure BianTrdRs2
        ''' <summary>
        ''' Holds one element of the myTrades array, one per fill. GetShouXueFei reads only this
        ''' field and sums it across the fills.
        ''' </summary>
        Public commission As String
    End Structure

    Public Structure BianYueRet
        Public balances As List(Of BianYue)
    End Structure
    Public Structure BianYue
        Public asset As String 'Eth
        ''' <summary>
        ''' free and locked are added together into Balances.bal by GetDanTiao.
        ''' </summary>
        Public free As Double '可用
        Public locked As Double '冻结
    End Structure
    ''' <summary>
    ''' Matches the error shape quoted above. Callers read only code and msg.
    ''' </summary>
    Public Structure BianRet(Of T)
        Public code As Integer
        Public msg As String
        Public vl As T
    End Structure
    ''' <summary>
    ''' 有可能返回的并不是BianTradeRet类型
    ''' </summary>
    ''' <param name="bia">基础产品id 比如 ETC</param>
    ''' <param name="bib">成交计价产品 比如USDT</param>
    ''' <param name="side">buy/sell</param>
    ''' <param name="ordType">limit/market 限价单\市价单</param>
    ''' <param name="sz">市价买单，代表买的计价币的数量</param>
    ''' <param name="px">价格</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function tradeorder(bia As String, bib As String, side As String, ordType As String, sz As Double, px As Double) As WebSrvRet(Of String)
        ' The timestamp goes into the signed parameters, so it must be taken before QianMing runs.
        ' With recvWindow 60000 the server accepts the request for up to 60 seconds after this
        ' moment.
        Dim TimeStamp As String = UtcTimeStamp2() '这是时间戳
        '创建BianPar之前必须定义好途经和方法
        '创建BodyParams包括签名
        Dim Api1 As String = "/api/v3/order"
        TDIO.RequestPath = Api1
        TDIO.Method = "POST"
        '需要发送的数据
        '"symbol=LTCBTC&side=BUY&type=LIMIT&timeInForce=GTC&quantity=1&price=0.1&recvWindow=5000&timestamp=1499827319559"
        Dim ccsymbol As String = bia.Trim.ToUpper & bib.Trim.ToUpper
        Dim ccside As String = side.Trim.ToUpper
        Dim ccordType As String = ordType.Trim.ToUpper

        ' The signature covers the exact string that OutPut produces at signing time. Parameters
        ' must therefore all be added before QianMing, and only "signature" is appended after it.
        Dim BPar As New BianPar
        BPar.add("symbol", ccsymbol)
        BPar.add("side", ccside)
        BPar.add("type", ccordType)
        BPar.add("timeInForce", "GTC")
        ' Going through CDec keeps plain notation with a "." separator. For example, 0.00001 as a
        ' Double prints "1E-05", but as a Decimal with InvariantCulture it prints "0.00001".
        BPar.add("quantity", CDec(sz).ToString(CultureInfo.InvariantCulture))
        BPar.add("price", CDec(px).ToString(CultureInfo.InvariantCulture))
        BPar.add("recvWindow", 60000)
        BPar.add("timestamp", TimeStamp)
        ' Signed before "signature" is added, so the signature covers every other parameter in the
        ' order they were added.
        Dim qm As String = QianMing(BPar.OutPut)
        BPar.add("signature", qm)
        If IsDebug = 1 Then OutPut("发送body=" & BPar.OutPut())
        Dim JSONRet As String = ""
        ' For POST, the signed parameters travel in the request body rather than in the path.
        JSONRet = TDIO.BianPostRet(BPar.OutPut)
        If IsDebug = 1 Then OutPut("返回=" & JSONRet)
        Dim tdRet As New WebSrvRet(Of String)
        Dim RetIndex As Integer = 0
        ' InStr is 1-based and returns 0 when "{" is absent. A reply with no "{" cannot be one of
        ' the JSON objects parsed below, so it is handed back whole in Msg with Code 1.
        RetIndex = InStr(JSONRet, "{")
        If RetIndex <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        ' The success shapes parsed below have no "code" field, so finding it anywhere in the text
        ' is taken to mean the exchange reported an error.
        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            Dim pr As New BianRet(Of String)
            pr = JsonToObj.Doit(Of BianRet(Of String))(JSONRet)
            ' Code 2 separates exchange-reported errors from Code 1 non-JSON replies. Code2
            ' carries the exchange's own error number, for example -1149.
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            Return tdRet
        Else
            '程序继续
            Dim pr As New BianTradeRet
            pr = JsonToObj.Doit(Of BianTradeRet)(JSONRet)
            tdRet.Code = 0
            tdRet.Code2 = 0
            tdRet.Msg = ""
            ' Only the new order's id is returned; the other reply fields are dropped.
            tdRet.data = pr.orderId
            Return tdRet
        End If

    End Function

    ''' <summary>
    ''' 撤单。撤单也有可能返回的是代码！所以要这么接收
    ''' </summary>
    ''' <param name="bia"></param>
    ''' <param name="bib"></param>
    ''' <param name="ordId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function cancelorder(bia As String, bib As String, ordId As String) As WebSrvRet(Of String)
        ' Follows the same signing flow as tradeorder. The signed body is sent through BianPostRet
        ' after Method is switched to DELETE.
        Dim TimeStamp As String = UtcTimeStamp2() '这是时间戳
        Dim Api1 As String = "/api/v3/order"
        TDIO.RequestPath = Api1
        Dim ccsymbol As String = bia.Trim.ToUpper & bib.Trim.ToUpper
        Dim BPar As New BianPar
        BPar.add("symbol", ccsymbol)
        BPar.add("orderId", ordId)
        BPar.add("recvWindow", 60000)
        BPar.add("timestamp", TimeStamp)
        Dim qm As String = QianMing(BPar.OutPut)
        BPar.add("signature", qm)
        ' Method stays DELETE on the shared TDIO after this call; every other call sets its own
        ' Method again.
        TDIO.Method = "DELETE"
        Dim JSONRet As String = ""
        JSONRet = TDIO.BianPostRet(BPar.OutPut)

        Dim tdRet As New WebSrvRet(Of String)
        Dim RetIndex As Integer = 0
        RetIndex = InStr(JSONRet, "{")
        If RetIndex <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            Dim pr As New BianRet(Of String)
            pr = JsonToObj.Doit(Of BianRet(Of String))(JSONRet)
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            Return tdRet
        Else
            '程序继续
            Dim pr As New BianTradeRet
            pr = JsonToObj.Doit(Of BianTradeRet)(JSONRet)
            tdRet.Code = 0
            tdRet.Code2 = 0
            tdRet.Msg = ""
            ' The cancel reply is read with the order-reply shape, so data holds the cancelled
            ' order's id.
            tdRet.data = pr.orderId
            Return tdRet
        End If

    End Function

    ''' <summary>
    ''' 查询订单
    ''' </summary>
    ''' <param name="bia"></param>
    ''' <param name="bib"></param>
    ''' <param name="ordId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function findorder(bia As String, bib As String, ordId As String)

        ' For GET, the signed parameters are appended to the path after "?" and BianGetRet sends
        ' no body. QianMing signs the string without the "?".
        TDIO.Method = "GET"
        Dim TimeStamp As String = UtcTimeStamp2() '这是时间戳
        Dim Api1 As String = "/api/v3/order?"
        Dim ccsymbol As String = bia.Trim.ToUpper & bib.Trim.ToUpper
        Dim BPar As New BianPar
        BPar.add("symbol", ccsymbol)
        BPar.add("orderId", ordId)
        BPar.add("recvWindow", 60000)
        BPar.add("timestamp", TimeStamp)
        Dim qm As String = QianMing(BPar.OutPut)
        BPar.add("signature", qm)
        TDIO.RequestPath = Api1 & BPar.OutPut
        Dim JSONRet As String = ""
        JSONRet = TDIO.BianGetRet
        Dim tdRet As New WebSrvRet(Of TrdOrder)
        Dim RetIndex As Integer = 0
        RetIndex = InStr(JSONRet, "{")
        If RetIndex <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            Dim pr As New BianRet(Of String)
            pr = JsonToObj.Doit(Of BianRet(Of String))(JSONRet)
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            Return tdRet
        Else
            '程序继续
            Dim pr As New BianTrdRs
            pr = JsonToObj.Doit(Of BianTrdRs)(JSONRet)
            Dim pr2 As New TrdOrder
            ' Upper-cased bia and bib are passed so the TrdOrder carries the normalized pair. The
            ' mapping can issue a myTrades request of its own.
            pr2 = BaTrdRsToBzTrd(bia.Trim.ToUpper, bib.Trim.ToUpper, pr)
            tdRet.Code = 0
            tdRet.Code2 = 0
            tdRet.Msg = ""
            tdRet.data = pr2
            Return tdRet
        End If
    End Function

    ''' <summary>
    ''' 查询挂单
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getorderspending(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder))
        TDIO.Method = "GET"
        Dim TimeStamp As String = UtcTimeStamp2() '这是时间戳
        Dim Api1 As String = "/api/v3/openOrders?"
        Dim ccsymbol As String = bia.Trim.ToUpper & bib.Trim.ToUpper
        Dim BPar As New BianPar
        BPar.add("symbol", ccsymbol)
        BPar.add("recvWindow", 60000)
        BPar.add("timestamp", TimeStamp)
        Dim qm As String = QianMing(BPar.OutPut)
        BPar.add("signature", qm)
        TDIO.RequestPath = Api1 & BPar.OutPut
        Dim JSONRet As String = ""
        ' The reply is a JSON array. If no orders are open, "[]" contains no "{", so Code 1 is
        ' returned with "[]" in Msg rather than an empty list.
        JSONRet = TDIO.BianGetRet
        Dim tdRet As New WebSrvRet(Of List(Of TrdOrder))
        Dim RetIndex As Integer = 0
        RetIndex = InStr(JSONRet, "{")
        If RetIndex <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            Dim pr As New BianRet(Of String)
            pr = JsonToObj.Doit(Of BianRet(Of String))(JSONRet)
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            Return tdRet
        Else
            '程序继续
            Dim pr As New List(Of BianTrdRs)
            pr = JsonToObj.Doit(Of List(Of BianTrdRs))(JSONRet)
            Dim pr2 As New List(Of TrdOrder)
            pr2 = BianListToBzList(bia.Trim.ToUpper, bib.Trim.ToUpper, pr)
            tdRet.Code = 0
            tdRet.Code2 = 0
            tdRet.Msg = ""
            tdRet.data = pr2
            Return tdRet
        End If

    End Function

    ''' <summary>
    ''' Maps entries one by one in reply order. Each entry in state "1" or "3" costs one more
    ''' myTrades request, so n such orders mean n extra calls.
    ''' </summary>
    Private Function BianListToBzList(bia As String, bib As String, BianList As List(Of BianTrdRs)) As List(Of TrdOrder)
        Dim ifor As Integer = 0
        Dim pr2 As New List(Of TrdOrder)
        Dim BzTrd As New TrdOrder
        For ifor = 0 To BianList.Count - 1
            BzTrd = BaTrdRsToBzTrd(bia, bib, BianList(ifor))
            pr2.Add(BzTrd)
        Next
        Return pr2
    End Function

    '查询单个订单
    Private Function BaTrdRsToBzTrd(bia As String, bib As String, BianTrdRs As BianTrdRs) As TrdOrder
        ' Status codes and side are normalized here for callers: side is lower-cased, and the four
        ' known Binance statuses map to "0" through "3".
        Dim BzTrd As New TrdOrder
        BzTrd.instType = "SPOT"
        BzTrd.bia = bia
        BzTrd.bib = bib
        BzTrd.ordId = BianTrdRs.orderId
        BzTrd.px = BianTrdRs.price
        BzTrd.sz = BianTrdRs.origQty
        BzTrd.side = BianTrdRs.side.ToLower
        BzTrd.sumliang = BianTrdRs.executedQty
        BzTrd.sumjiazhi = BianTrdRs.cummulativeQuoteQty
        '计算均价
        Dim JunPri As Decimal = Nothing
        Dim SumLiang As Decimal = 0
        Dim SumJiaZhi As Decimal = 0
        ' These string-to-Decimal conversions are implicit. For example, executedQty "2" and
        ' cummulativeQuoteQty "30" give an avgPrice of 15.
        SumLiang = BzTrd.sumliang
        SumJiaZhi = BzTrd.sumjiazhi
        ' This guards against dividing by zero. When nothing has executed, avgPrice stays at 0,
        ' the Decimal value of Nothing.
        If SumLiang > 0 Then
            JunPri = SumJiaZhi / SumLiang
        Else
        End If

        BzTrd.avgPrice = JunPri
        Dim Bstate As String = BianTrdRs.status
        ' NEW, FILLED, CANCELED and PARTIALLY_FILLED become "0" to "3". Any other status string is
        ' passed through unchanged, so callers can see raw exchange statuses.
        Select Case Bstate
            Case "NEW"
                BzTrd.state = "0"
            Case "FILLED"
                BzTrd.state = "1"
            Case "CANCELED"
                BzTrd.state = "2"
            Case "PARTIALLY_FILLED"
                BzTrd.state = "3"
            Case Else
                BzTrd.state = BianTrdRs.status
        End Select

        '执行完结的时候才有手续费
        Dim Fei As Decimal = 0
        ' The commission is fetched only for filled ("1") or partly filled ("3") orders. Every
        ' other state reports a fee of 0 without sending a request.
        If BzTrd.state = "1" Or BzTrd.state = "3" Then  '执行完结
            Fei = GetShouXueFei(bia, bib, BianTrdRs.orderId)
            BzTrd.fei = Fei
        Else
            BzTrd.fei = 0
        End If
        BzTrd.cTime = BianTrdRs.time
        BzTrd.uTime = BianTrdRs.updateTime
        Return BzTrd
    End Function

    ''' <summary>
    ''' Queries myTrades for one order and adds up the commission of every fill. Any reply
    ''' containing "code" yields 0, so a failed fee lookup does not turn an order query into an
    ''' error.
    ''' </summary>
    Public Function GetShouXueFei(bia As String, bib As String, ordId As String) As Decimal
        TDIO.Method = "GET"
        Dim TimeStamp As String = UtcTimeStamp2() '这是时间戳
        Dim Api1 As String = "/api/v3/myTrades?"
        Dim ccsymbol As String = bia.Trim.ToUpper & bib.Trim.ToUpper
        Dim BPar As New BianPar
        BPar.add("symbol", ccsymbol)
        BPar.add("orderId", ordId)
        BPar.add("recvWindow", 60000)
        BPar.add("timestamp", TimeStamp)
        Dim qm As String = QianMing(BPar.OutPut)
        BPar.add("signature", qm)
        TDIO.RequestPath = Api1 & BPar.OutPut
        Dim JSONRet As String = ""
        JSONRet = TDIO.BianGetRet
        Dim RetIndex As Integer = 0

        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            '交易没有返回手续费,否则查询范围太大
            Return 0
        Else
            '程序继续
            Dim pr As New List(Of BianTrdRs2)
            ' An empty array parses to an empty list, so the loop is skipped and 0 is returned.
            pr = JsonToObj.Doit(Of List(Of BianTrdRs2))(JSONRet)
            Dim iFor As Integer = 0
            Dim SumFei As Decimal = 0
            Dim NowFei As Decimal = Nothing
            Dim NowFeiStr As String = ""
            For iFor = 0 To pr.Count - 1
                NowFeiStr = pr(iFor).commission.ToString
                If NowFeiStr = "" Then NowFeiStr = 0
                ' The commission string is converted implicitly to Decimal. For example, fills of
                ' "0.001" and "0.0005" sum to 0.0015.
                NowFei = pr(iFor).commission
                SumFei = SumFei + NowFei
            Next
            Return SumFei
        End If
    End Function

    ''' <summary>
    ''' 查询单个币的余额
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getbalances(bicode As String) As WebSrvRet(Of Balances)
        ' Unlike the other calls, this one builds its signed query string by hand: timestamp and
        ' recvWindow are signed, then "&signature=" is appended.
        TDIO.Method = "GET"
        Dim TimeStamp As String = UtcTimeStamp2() '这是时间戳
        Dim Api1 As String = "/api/v3/account?"
        Dim ccbody As String = "timestamp=" & TimeStamp & "&recvWindow=60000"
        Dim qm As String = QianMing(ccbody)
        TDIO.RequestPath = Api1 & ccbody & "&signature=" & qm
        Dim JSONRet As String = ""
        JSONRet = TDIO.BianGetRet
        Dim tdRet As New WebSrvRet(Of Balances)
        Dim RetIndex As Integer = 0
        RetIndex = InStr(JSONRet, "{")
        If RetIndex <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            Dim pr As New BianRet(Of String)
            pr = JsonToObj.Doit(Of BianRet(Of String))(JSONRet)
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            Return tdRet
        Else
            '程序继续
            Dim pr As New BianYueRet
            pr = JsonToObj.Doit(Of BianYueRet)(JSONRet)
            Dim pr2 As Balances
            ' The reply lists every asset on the account, and only the entry matching bicode is
            ' kept.
            pr2 = GetDanTiao(pr.balances, bicode)
            tdRet.Code = 0
            tdRet.Code2 = 0
            tdRet.Msg = ""
            tdRet.data = pr2
            Return tdRet
        End If
    End Function


    ''' <summary>
    ''' Upper-cases bicode and compares it exactly with each asset name, returning the first match.
    ''' For example, "eth" matches "ETH" with free 1.5 and locked 0.5, giving bal 2. If nothing
    ''' matches, all three amounts stay at -1, which marks "not found" as distinct from a real zero
    ''' balance.
    ''' </summary>
    Private Function GetDanTiao(bianlist As List(Of BianYue), bicode As String) As Balances
        Dim ifor As Integer = 0
        Dim tm As String = ""
        bicode = bicode.Trim.ToUpper
        Dim BalRet As New Balances With {.bicode = bicode, .availBal = -1, .frozenBal = -1, .bal = -1}
        For ifor = 0 To bianlist.Count - 1
            tm = bianlist(ifor).asset
            If tm = bicode Then
                BalRet.availBal = bianlist(ifor).free
                BalRet.frozenBal = bianlist(ifor).locked
                BalRet.bal = bianlist(ifor).free + bianlist(ifor).locked
                Return BalRet
            End If
        Next
        Return BalRet
    End Function

    ''' <summary>
    ''' Produces the HMAC-SHA256 of the given parameter string, keyed with Secretkey, in whatever
    ''' string form Crypto.HMACSHA256Ture returns. Every signed request depends on this method.
    ''' </summary>
    Private Function QianMing(body As String) As String
        '签名
        Dim qm As String = ""
        qm = Crypto.HMACSHA256Ture(body, Secretkey)
        Return qm
    End Function

    ''' <summary>
    ''' 查询历史成交
    ''' </summary>
    ''' <param name="bia"></param>
    ''' <param name="bib"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getordershistory(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder))
        ' Fetches all orders for the pair from allOrders, sending only symbol plus the signing
        ' fields. An empty history comes back as "[]" and so takes the Code 1 branch, like
        ' getorderspending.
        TDIO.Method = "GET"
        Dim TimeStamp As String = UtcTimeStamp2() '这是时间戳
        Dim Api1 As String = "/api/v3/allOrders?"
        Dim ccsymbol As String = bia.Trim.ToUpper & bib.Trim.ToUpper
        Dim BPar As New BianPar
        BPar.add("symbol", ccsymbol)
        BPar.add("recvWindow", 60000)
        BPar.add("timestamp", TimeStamp)
        Dim qm As String = QianMing(BPar.OutPut)
        BPar.add("signature", qm)
        TDIO.RequestPath = Api1 & BPar.OutPut
        Dim JSONRet As String = ""
        JSONRet = TDIO.BianGetRet
        Dim tdRet As New WebSrvRet(Of List(Of TrdOrder))
        Dim RetIndex As Integer = 0
        RetIndex = InStr(JSONRet, "{")
        If RetIndex <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            Dim pr As New BianRet(Of String)
            pr = JsonToObj.Doit(Of BianRet(Of String))(JSONRet)
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            Return tdRet
        Else
            '程序继续
            Dim pr As New List(Of BianTrdRs)
            pr = JsonToObj.Doit(Of List(Of BianTrdRs))(JSONRet)
            Dim pr2 As New List(Of TrdOrder)
            pr2 = BianListToBzList(bia.Trim.ToUpper, bib.Trim.ToUpper, pr)
            tdRet.Code = 0
            tdRet.Code2 = 0
            tdRet.Msg = ""
            tdRet.data = pr2
            Return tdRet
        End If
    End Function

    ''' <summary>
    ''' Runs findorder's reply handling on a given JSON string with the pair fixed to BTC/USDT, so
    ''' parsing and mapping can be checked without querying the order. A reply in state FILLED or
    ''' PARTIALLY_FILLED still triggers a real myTrades request through the mapping.
    ''' </summary>
    Public Function DeBug(JSONRet As String)
        Dim bia As String = "BTC"
        Dim bib As String = "USDT"
        Dim RetIndex As Integer = 0
        Dim tdRet As New WebSrvRet(Of TrdOrder)
        RetIndex = InStr(JSONRet, "{")
        If RetIndex <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        RetIndex = InStr(JSONRet, """code""")
        If RetIndex >= 1 Then
            '可能是有错误
            Dim pr As New BianRet(Of String)
            pr = JsonToObj.Doit(Of BianRet(Of String))(JSONRet)
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            Return tdRet
        Else
            '程序继续
            Dim pr As New BianTrdRs
            pr = JsonToObj.Doit(Of BianTrdRs)(JSONRet)
            Dim pr2 As New TrdOrder
            pr2 = BaTrdRsToBzTrd(bia.Trim.ToUpper, bib.Trim.ToUpper, pr)
            tdRet.Code = 0
            tdRet.Code2 = 0
            tdRet.Msg = ""
            tdRet.data = pr2
            Return tdRet
        End If
    End Function

End Class
End Namespace
