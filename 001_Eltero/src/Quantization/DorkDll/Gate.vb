' Wraps the exchange's v4 REST API for spot orders, spot balances and USDT-margined futures
' orders, signing each request with HMAC-SHA512. Every public method fills the shared TradesIO
' request fields (method, path, query, body, timestamp), then calls QianMing, which signs exactly
' those fields, and only then sends through GatePostRet or GateGetRet. Spot replies are sorted
' into WebSrvRet codes: 1 for text with no JSON object, 2 for an error object carrying "label",
' and 0 for a parsed success. Futures methods hand back the raw reply. Because the request fields
' live on one TradesIO, calls on one Gate instance must not overlap.
Imports System.Text
Imports System.Web
Imports System.Security.Cryptography


Namespace Quantization.DorkDll
Public Class Gate
    ''' <summary>
    ''' Request state shared by every method: each call overwrites Method, RequestPath,
    ''' RequestString, RequestBody and TIMESTAMP, and QianMing reads them back to build the
    ''' signature.
    ''' </summary>
    Private TDIO As New TradesIO
    ''' <summary>
    ''' Kept apart from TDIO so QianMing can use it as the HMAC key.
    ''' </summary>
    Private Secretkey As String
    Public IsDebug As Integer = 0

    ''' <summary>
    ''' Sets the default host and stores the key, secret and passphrase; nothing is sent here.
    ''' </summary>
    Public Sub New(APIKeyx As String, SKeyx As String, phrasex As String)
        TDIO.OKHost = "https://api.gateio.ws"
        ' A non-empty GATE_HOST environment variable replaces the default host for every later
        ' request of this instance.
        If Environ("GATE_HOST") <> "" Then TDIO.OKHost = Environ("GATE_HOST")
        TDIO.HttpProt = HttpProtocol.HttpS
        TDIO.OKACCESSKEY = APIKeyx
        TDIO.OKSecretkey = SKeyx
        TDIO.OKACCESSPASSPHRASE = phrasex
        Secretkey = SKeyx
        ' The proxy address and port are stored, but with UseProxy at 0 they stay switched off.
        TDIO.UseProxy = 0
        TDIO.ProxyIP = "127.0.0.1"
        TDIO.ProxyPort = 8088
    End Sub

#Region "BASE Function"

#Region "SPOT"


    ''' <summary>
    ''' Places a spot order. On success, data is the new order's id; on failure, Msg holds the raw
    ''' reply (Code 1) or the exchange message (Code 2).
    ''' </summary>
    Public Function tradeorder(bia As String, bib As String, side As String, ordType As String, sz As Double, px As Double) As WebSrvRet(Of String)
        ' Builds the pair form the API expects, e.g. " btc ", "usdt" becomes "BTC_USDT".
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        Dim sidex As String = side.Trim.ToLower
        Dim ordTypex As String = ordType.Trim.ToUpper

        ' One timestamp is stored on TDIO and also signed, so the signed value and the sent value
        ' are the same.
        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()
        TDIO.Method = "POST"
        TDIO.RequestPath = "/api/v4/spot/orders"
        ' An empty query still takes its own empty line in the signed string.
        TDIO.RequestString = ""

        TDIO.PostEncoding = Encoding.UTF8
        TDIO.ReaderEncoding = Encoding.UTF8

        Dim json1 As New JsonStr
        json1.add("currency_pair", insId)
        ' Every spot order goes out as a good-till-cancelled limit order on the spot account.
        ' Price and amount are sent as text, plain decimals with a point.
        json1.add("type", "limit")
        json1.add("account", "spot")
        json1.add("side", sidex)
        ' Going through Decimal keeps small values out of exponent form: a Double of 0.00001 would
        ' print as "1E-05", but the Decimal prints as "0.00001".
        json1.add("amount", CDec(sz).ToString(CultureInfo.InvariantCulture))
        json1.add("price", CDec(px).ToString(CultureInfo.InvariantCulture))
        json1.add("time_in_force", "gtc")


        ' The body must be set before QianMing, which hashes it; changing it after signing would
        ' void the signature.
        TDIO.RequestBody = json1.OutPut2()
        TDIO.TIMESTAMP = TIMESTAMP

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""
        ResponseString = TDIO.GatePostRet(TDIO.RequestBody, p_signature)
        Dim cpsRet2x As New WebSrvRet(Of String)
        Dim xi As Integer = 0
        ' A reply with no "{" at all, such as a transport error text, is passed back unparsed as
        ' Code 1.
        xi = InStr(ResponseString, "{")
        If xi <= 0 Then
            cpsRet2x.Code = 1
            cpsRet2x.Code2 = "1"
            cpsRet2x.Msg = ResponseString
            Return cpsRet2x
        End If
        ' Error replies carry a "label" field. Any reply that contains that text is read as
        ' GateErr, and only its message is kept.
        xi = InStr(ResponseString, "label")
        If xi > 0 Then
            Dim errRet As GateErr
            errRet = JsonToObj.Doit(Of GateErr)(ResponseString)
            cpsRet2x.Code = 2
            cpsRet2x.Code2 = "2"
            cpsRet2x.Msg = errRet.message
            Return cpsRet2x
        End If

        Dim tradeRet As GateTradeRet
        tradeRet = JsonToObj.Doit(Of GateTradeRet)(ResponseString)

        cpsRet2x.Code = 0
        cpsRet2x.Code2 = "0"
        cpsRet2x.Msg = ""
        cpsRet2x.data = tradeRet.id     '返回提交后的订单id

        Return cpsRet2x
    End Function

    ''' <summary>
    ''' Cancels one spot order by id. The pair goes in the query, so the query is part of the signed
    ''' string.
    ''' </summary>
    Public Function cancelorder(bia As String, bib As String, ordId As String) As WebSrvRet(Of String)
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()

        TDIO.Method = "DELETE"
        TDIO.RequestPath = "/api/v4/spot/orders/" & ordId
        TDIO.RequestString = "currency_pair=" & insId


        TDIO.RequestBody = ""
        TDIO.TIMESTAMP = TIMESTAMP

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""
        ' There is no body, so the request goes through GateGetRet; the DELETE verb is already set
        ' on TDIO.Method.
        ResponseString = TDIO.GateGetRet(p_signature)
        Dim cpsRet2x As New WebSrvRet(Of String)
        Dim xi As Integer = 0
        xi = InStr(ResponseString, "{")
        If xi <= 0 Then
            cpsRet2x.Code = 1
            cpsRet2x.Code2 = "1"
            cpsRet2x.Msg = ResponseString
            Return cpsRet2x
        End If
        xi = InStr(ResponseString, "label")
        If xi > 0 Then
            Dim errRet As GateErr
            errRet = JsonToObj.Doit(Of GateErr)(ResponseString)
            cpsRet2x.Code = 2
            cpsRet2x.Code2 = "2"
            cpsRet2x.Msg = errRet.message
            Return cpsRet2x
        End If

        Dim tradeRet As GateTradeRet
        ' The cancel reply is read with the same GateTradeRet as a placement, so data is the
        ' cancelled order's id.
        tradeRet = JsonToObj.Doit(Of GateTradeRet)(ResponseString)

        cpsRet2x.Code = 0
        cpsRet2x.Code2 = "0"
        cpsRet2x.Msg = ""
        cpsRet2x.data = tradeRet.id     '返回提交后的订单id
        Return cpsRet2x

    End Function

    ''' <summary>
    ''' Fetches one spot order and maps it to TrdOrder through GateTrdRsToBzTrd, using the trimmed,
    ''' upper-cased pair names.
    ''' </summary>
    Public Function findorder(bia As String, bib As String, ordId As String) As WebSrvRet(Of TrdOrder)
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        TDIO.Method = "GET"
        TDIO.RequestPath = "/api/v4/spot/orders/" & ordId
        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()
        TDIO.TIMESTAMP = TIMESTAMP
        TDIO.RequestString = "currency_pair=" & insId

        TDIO.RequestBody = ""

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""


        ResponseString = TDIO.GateGetRet(p_signature)

        Dim cpsRet2x As New WebSrvRet(Of TrdOrder)
        Dim xi As Integer = 0
        xi = InStr(ResponseString, "{")
        If xi <= 0 Then
            cpsRet2x.Code = 1
            cpsRet2x.Code2 = "1"
            cpsRet2x.Msg = ResponseString
            Return cpsRet2x
        End If
        xi = InStr(ResponseString, "label")
        If xi > 0 Then
            Dim errRet As GateErr
            errRet = JsonToObj.Doit(Of GateErr)(ResponseString)
            cpsRet2x.Code = 2
            cpsRet2x.Code2 = "2"
            cpsRet2x.Msg = errRet.message
            Return cpsRet2x
        End If


        Dim trdRs As GateTrdRs
        trdRs = JsonToObj.Doit(Of GateTrdRs)(ResponseString)
        Dim bzTrd As New TrdOrder
        bzTrd = GateTrdRsToBzTrd(bia.Trim.ToUpper, bib.Trim.ToUpper, trdRs)
        cpsRet2x.Code = 0
        cpsRet2x.Code2 = "0"
        cpsRet2x.Msg = ""
        cpsRet2x.data = bzTrd

        Return cpsRet2x
    End Function

    ''' <summary>
    ''' Lists the open spot orders for one pair, mapped one by one to TrdOrder.
    ''' </summary>
    Public Function getorderspending(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder))
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        TDIO.Method = "GET"
        TDIO.RequestPath = "/api/v4/spot/orders"
        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()
        TDIO.TIMESTAMP = TIMESTAMP
        TDIO.RequestString = "currency_pair=" & insId & "&status=open"

        TDIO.RequestBody = ""

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""

        ResponseString = TDIO.GateGetRet(p_signature)

        Dim cpsRet2x As New WebSrvRet(Of List(Of TrdOrder))
        Dim trds As New List(Of TrdOrder)

        ' An empty array has no "{", so it must be caught before the JSON check. Otherwise "no
        ' open orders" would come back as Code 1 instead of an empty list.
        If ResponseString = "[]" Then
            cpsRet2x.Code = 0
            cpsRet2x.Code2 = "0"
            cpsRet2x.Msg = ""
            cpsRet2x.data = trds
            Return cpsRet2x
        End If

        Dim xi As Integer = 0
        xi = InStr(ResponseString, "{")
        If xi <= 0 Then
            cpsRet2x.Code = 1
            cpsRet2x.Code2 = "1"
            cpsRet2x.Msg = ResponseString
            Return cpsRet2x
        End If

        xi = InStr(ResponseString, "label")
        If xi > 0 Then
            Dim errRet As GateErr
            errRet = JsonToObj.Doit(Of GateErr)(ResponseString)
            cpsRet2x.Code = 2
            cpsRet2x.Code2 = "2"
            cpsRet2x.Msg = errRet.message
            Return cpsRet2x
        End If


        Dim trdList As New List(Of GateTrdRs)

        trdList = JsonToObj.Doit(Of List(Of GateTrdRs))(ResponseString)
        trds = GateListToBzList(bia.Trim.ToUpper, bib.Trim.ToUpper, trdList)
        cpsRet2x.Code = 0
        cpsRet2x.Code2 = "0"
        cpsRet2x.Msg = ""
        cpsRet2x.data = trds

        Return cpsRet2x
    End Function

    ''' <summary>
    ''' Reads the spot balance of one currency and reports its available, locked and total amounts.
    ''' </summary>
    Public Function getbalances(bicode As String) As WebSrvRet(Of Balances)
        Dim ccy As String = bicode.Trim.ToUpper

        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()

        TDIO.Method = "GET"
        TDIO.RequestPath = "/api/v4/spot/accounts"
        TDIO.RequestString = "currency=" & ccy
        TDIO.RequestBody = ""
        TDIO.TIMESTAMP = TIMESTAMP


        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""
        ResponseString = TDIO.GateGetRet(p_signature)
        Dim cpsRet2x As New WebSrvRet(Of Balances)

        Dim xi As Integer = 0
        xi = InStr(ResponseString, "{")
        If xi <= 0 Then
            cpsRet2x.Code = 1
            cpsRet2x.Code2 = "1"
            cpsRet2x.Msg = ResponseString
            Return cpsRet2x
        End If
        xi = InStr(ResponseString, "label")
        If xi > 0 Then
            Dim errRet As GateErr
            errRet = JsonToObj.Doit(Of GateErr)(ResponseString)
            cpsRet2x.Code = 2
            cpsRet2x.Code2 = "2"
            cpsRet2x.Msg = errRet.message
            Return cpsRet2x
        End If

        Dim yueList As New List(Of GateYue)
        yueList = JsonToObj.Doit(Of List(Of GateYue))(ResponseString)
        ' Only the first entry is used. An empty list makes yueList(0) throw
        ' ArgumentOutOfRangeException.
        Dim p As GateYue = yueList(0)
        Dim balRet As New Balances
        balRet.bicode = p.currency
        balRet.availBal = p.available
        balRet.frozenBal = p.locked
        ' The total is derived, not read from the reply: available 500.5 with locked 3000 gives
        ' bal 3500.5.
        balRet.bal = balRet.availBal + balRet.frozenBal

        cpsRet2x.Code = 0
        cpsRet2x.Code2 = "0"
        cpsRet2x.Msg = ""
        cpsRet2x.data = balRet
        Return cpsRet2x
    End Function


    ''' <summary>
    ''' Lists finished spot orders for one pair, parsed the same way as getorderspending.
    ''' </summary>
    Public Function getordershistory(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder))
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        TDIO.Method = "GET"
        TDIO.RequestPath = "/api/v4/spot/orders"
        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()
        TDIO.TIMESTAMP = TIMESTAMP

        '状态：finished - 已完成的，会返回已成交的或已撤销的订单；此时条件不完全！
        TDIO.RequestString = "currency_pair=" & insId & "&status=finished"
        TDIO.RequestBody = ""

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""

        ResponseString = TDIO.GateGetRet(p_signature)

        Dim cpsRet2x As New WebSrvRet(Of List(Of TrdOrder))
        Dim trds As New List(Of TrdOrder)

        ' As in getorderspending, the empty array must be handled before the "{" check.
        If ResponseString = "[]" Then
            cpsRet2x.Code = 0
            cpsRet2x.Code2 = "0"
            cpsRet2x.Msg = ""
            cpsRet2x.data = trds
            Return cpsRet2x
        End If

        Dim xi As Integer = 0
        xi = InStr(ResponseString, "{")
        If xi <= 0 Then
            cpsRet2x.Code = 1
            cpsRet2x.Code2 = "1"
            cpsRet2x.Msg = ResponseString
            Return cpsRet2x
        End If

        xi = InStr(ResponseString, "label")
        If xi > 0 Then
            Dim errRet As GateErr
            errRet = JsonToObj.Doit(Of GateErr)(ResponseString)
            cpsRet2x.Code = 2
            cpsRet2x.Code2 = "2"
            cpsRet2x.Msg = errRet.message
            Return cpsRet2x
        End If


        Dim trdList As New List(Of GateTrdRs)

        trdList = JsonToObj.Doit(Of List(Of GateTrdRs))(ResponseString)
        trds = GateListToBzList(bia.Trim.ToUpper, bib.Trim.ToUpper, trdList)
        cpsRet2x.Code = 0
        cpsRet2x.Code2 = "0"
        cpsRet2x.Msg = ""
        cpsRet2x.data = trds

        Return cpsRet2x
    End Function


#End Region


#End Region

#Region "Debug Function"

    ''' <summary>
    ''' Runs a caller-supplied JSON text through the same classification and mapping as the
    ''' order-list methods, with the pair fixed to BTC/USDT. No request is sent.
    ''' </summary>
    Public Function DeBug(JSONRet As String)
        Dim bia As String = "BTC"
        Dim bib As String = "USDT"

        Dim cpsRet2x As New WebSrvRet(Of List(Of TrdOrder))
        Dim trds As New List(Of TrdOrder)

        If JSONRet = "[]" Then
            cpsRet2x.Code = 0
            cpsRet2x.Code2 = "0"
            cpsRet2x.Msg = ""
            cpsRet2x.data = trds
            Return cpsRet2x
        End If

        Dim xi As Integer = 0
        xi = InStr(JSONRet, "{")
        If xi <= 0 Then
            cpsRet2x.Code = 1
            cpsRet2x.Code2 = "1"
            cpsRet2x.Msg = JSONRet
            Return cpsRet2x
        End If

        xi = InStr(JSONRet, "label")
        If xi > 0 Then
            Dim errRet As GateErr
            errRet = JsonToObj.Doit(Of GateErr)(JSONRet)
            cpsRet2x.Code = 2
            cpsRet2x.Code2 = "2"
            cpsRet2x.Msg = errRet.message
            Return cpsRet2x
        End If

        Dim trdList As New List(Of GateTrdRs)
        trdList = JsonToObj.Doit(Of List(Of GateTrdRs))(JSONRet)
        trds = GateListToBzList(bia.Trim.ToUpper, bib.Trim.ToUpper, trdList)
        cpsRet2x.Code = 0
        cpsRet2x.Code2 = "0"
        cpsRet2x.Msg = ""
        cpsRet2x.data = trds
        Return cpsRet2x
    End Function

#End Region


#Region "合约（USDT本位）"

    ''' <summary>
    ''' Places a USDT-margined futures order and returns the raw reply text without classifying it.
    ''' </summary>
    Public Function HYorder(bia As String, bib As String, side As String, ordType As String, sz As Double, px As Double)
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        Dim sidex As String = side.Trim.ToLower
        Dim ordTypex As String = ordType.Trim.ToUpper

        ' sz is the order's value in USDT and one contract holds 0.0001 of the coin, so the count
        ' is sz / (0.0001 × px): 20 at 21322 gives 20 / 2.1322 ≈ 9.38, rounded to 9. It is sent as
        ' a whole number, negative for a sell.
        Dim valInCCY As Decimal = sz
        ' 1 / 10^4 is worked out as a Double and stored as Decimal 0.0001, the coin amount of one
        ' contract.
        Dim one As Decimal = 1 / (10 ^ 4)
        Dim profx As Decimal = px
        Dim valperSz As Decimal = one * profx

        Dim nsz As Decimal = valInCCY / valperSz
        ' Math.Round on a Decimal rounds halves to the even neighbour: 9.5 gives 10, but 8.5 gives
        ' 8.
        nsz = Math.Round(nsz, 0)
        Dim nszInt As Integer = 0
        nszInt = CInt(nsz)
        ' The contract count's sign carries the direction, so a sell of 20 USDT at 21322 is sent
        ' as size -9.
        If sidex = "sell" Then nszInt = -nszInt

        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()
        TDIO.Method = "POST"
        TDIO.RequestPath = "/api/v4/futures/usdt/orders"
        TDIO.RequestString = ""

        TDIO.PostEncoding = Encoding.UTF8
        TDIO.ReaderEncoding = Encoding.UTF8

        Dim json1 As New JsonStr
        json1.add("contract", insId)
        ' Size goes out as a JSON integer, while price is sent as text like in the spot order.
        json1.add("size", nszInt)
        json1.add("price", CDec(px).ToString(CultureInfo.InvariantCulture))
        json1.add("tif", "gtc")


        TDIO.RequestBody = json1.OutPut2()
        TDIO.TIMESTAMP = TIMESTAMP

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""
        ResponseString = TDIO.GatePostRet(TDIO.RequestBody, p_signature)
        Return ResponseString

    End Function

    ''' <summary>
    ''' Cancels a futures order by id alone. The path carries the id, the query is empty, and the
    ''' raw reply is returned.
    ''' </summary>
    Public Function HYcancelorder(bia As String, bib As String, ordId As String)
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()

        TDIO.Method = "DELETE"
        TDIO.RequestPath = "/api/v4/futures/usdt/orders/" & ordId

        TDIO.RequestString = ""

        TDIO.RequestBody = ""
        TDIO.TIMESTAMP = TIMESTAMP

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""
        ResponseString = TDIO.GateGetRet(p_signature)
        Return ResponseString

    End Function

    ''' <summary>
    ''' Fetches a futures order by id and returns the raw reply without mapping it.
    ''' </summary>
    Public Function HYfindorder(bia As String, bib As String, ordId As String)
        Dim insId As String = bia.Trim.ToUpper & "_" & bib.Trim.ToUpper
        TDIO.Method = "GET"
        TDIO.RequestPath = "/api/v4/futures/usdt/orders/" & ordId
        Dim TIMESTAMP As String = GateExGetUtcTimeStamp()
        TDIO.TIMESTAMP = TIMESTAMP
        TDIO.RequestString = ""
        TDIO.RequestBody = ""

        Dim p_signature As String = QianMing()

        Dim ResponseString As String = ""

        ResponseString = TDIO.GateGetRet(p_signature)
        Return ResponseString
    End Function

#End Region


#Region "Private Function"

    ''' <summary>
    ''' Converts each parsed order in turn, keeping the exchange's order. An empty input gives an
    ''' empty list.
    ''' </summary>
    Private Function GateListToBzList(bia As String, bib As String, TrdList As List(Of GateTrdRs)) As List(Of TrdOrder)
        Dim i As Integer = 0
        Dim BzList As New List(Of TrdOrder)
        Dim onez As New TrdOrder
        For i = 0 To TrdList.Count - 1
            onez = GateTrdRsToBzTrd(bia, bib, TrdList(i))
            BzList.Add(onez)
        Next
        Return BzList
    End Function

    ''' <summary>
    ''' Maps one parsed spot order onto TrdOrder, working out the filled amount, the average fill
    ''' price and a numeric state.
    ''' </summary>
    Private Function GateTrdRsToBzTrd(bia As String, bib As String, TrdRs As GateTrdRs) As TrdOrder
        Dim BzOrder As New TrdOrder
        Dim amtL As Decimal = CDec(TrdRs.amount)
        Dim leftL As Decimal = CDec(TrdRs.left)
        ' The filled amount is the ordered amount minus what is left: amount 0.0003 with left 0
        ' gives 0.0003.
        Dim sumL As Decimal = amtL - leftL
        BzOrder.instType = "SPOT"
        BzOrder.bia = bia
        BzOrder.bib = bib
        BzOrder.ordId = TrdRs.id
        BzOrder.px = TrdRs.price
        BzOrder.sz = TrdRs.amount

        BzOrder.side = TrdRs.side.ToLower
        BzOrder.sumliang = CStr(sumL)
        BzOrder.sumjiazhi = TrdRs.filled_total

        Dim slL As Decimal = 0
        Dim sumVol As Decimal = CDec(BzOrder.sumliang)
        Dim sumVal As Decimal = CDec(BzOrder.sumjiazhi)


        ' The guard keeps an unfilled order from dividing by zero, so its average price stays 0.
        ' For example, filled_total 14.36718 over 0.0003 filled gives an average of 47890.6.
        If sumVol > 0 Then
            slL = sumVal / sumVol
        End If

        BzOrder.avgPrice = CStr(slL) '平均成交价

        BzOrder.fei = CStr(TrdRs.fee) '手续费

        ' State codes: 0 for open and unfilled, 3 for open and partly filled, 1 for closed, 2 for
        ' cancelled. Any other status text is assigned to state as it came.
        Select Case TrdRs.status
            Case "open" '开放的，意思就是未受理、新建订单，等待交易所撮合。包括：部分成交
                If sumVol > 0 Then
                    BzOrder.state = 3
                Else
                    BzOrder.state = 0
                End If


            Case "closed" '状态：closed - 订单完结（过期/取消/已成交）
                BzOrder.state = 1
            Case "cancelled"
                BzOrder.state = 2
            Case Else
                BzOrder.state = TrdRs.status
        End Select


        BzOrder.cTime = TrdRs.create_time_ms

        BzOrder.uTime = TrdRs.update_time_ms
        Return BzOrder

    End Function


    ''' <summary>
    ''' Builds the string to sign: method, path, query and the SHA-512 hex of the body, each
    ''' followed by a newline, then the timestamp with no trailing newline. The result is signed
    ''' with HMAC-SHA512 under Secretkey. All five parts must match the request as sent, or the
    ''' exchange rejects it.
    ''' </summary>
    Private Function QianMing() As String
        Dim sig As String = ""
        Dim sb As New StringBuilder()
        Dim bd As String = ""
        ' The body is hashed even when empty, so GET and DELETE requests sign the hash of an empty
        ' string.
        bd = Crypto.SHA512(TDIO.RequestBody)

        sb.Append(TDIO.Method + "" & vbLf & "")
        sb.Append(TDIO.RequestPath + "" & vbLf & "")
        sb.Append(TDIO.RequestString + "" & vbLf & "")
        sb.Append(bd + "" & vbLf & "")
        sb.Append(TDIO.TIMESTAMP)
        Dim sigin As String = sb.ToString
        sig = Crypto.HMACSHA512(sigin, Secretkey)

        Return sig
    End Function

#End Region

#Region "Structure"

#Region "SPOT"

    ''' <summary>
    ''' Holds the id and status of a placed or cancelled order; only id is read.
    ''' </summary>
    Public Structure GateTradeRet
        Dim id As String
        Dim status As String
    End Structure

    ''' <summary>
    ''' The presence of the label text in a reply is what routes it to this structure.
    ''' </summary>
    Public Structure GateErr
        Dim label As String
        Dim message As String
    End Structure

    ''' <summary>
    ''' Field layout of one spot order as read by findorder and the list methods. Amounts stay as
    ''' text until GateTrdRsToBzTrd converts them.
    ''' </summary>
    Public Structure GateTrdRs '参照官方示例但未通过，自己整理
        Dim account As String  ' "account": "spot",
        Dim currency_pair As String  ' "currency_pair": "BTC_USDT",
        Dim id As String  ' "id": "18486000293",
        Dim price As String   ' "price": "47890.6",
        Dim amount As String ' "amount": "0.0003",
        Dim side As String  ' "side": "buy",
        Dim left As String ' "left": "0",
        Dim filled_total As String ' "filled_total": "14.36718",
        Dim fee As Decimal  ' "fee": "0.01436718",
        Dim status As String  ' "status": "closed",
        Dim create_time_ms As String ' "create_time_ms": "1640746466069.0",
        Dim update_time_ms As String ' "update_time_ms": "1640746466069.0"

    End Structure


#End Region

#Region "共有"
    ''' <summary>
    ''' One currency entry of the spot account reply. Only the first entry is used, by getbalances.
    ''' </summary>
    Public Structure GateYue ' 官方版本
        Dim currency As String  ' "currency": "BTC",
        Dim available As Decimal ' "available": "500.61633622168",
        Dim locked As Decimal  ' "locked": "3000"
    End Structure


#End Region

#End Region


End Class

End Namespace
