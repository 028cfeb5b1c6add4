Namespace Quantization.DorkDll
''' <summary>
''' OKX v5 spot client. Every reply is {"code":"0","msg":"","data":[…]}; any other code is an
''' error, and order errors carry sCode and sMsg in data[0].
''' </summary>
Public Class OKEX
    Implements Iexchange

    ''' <summary>
    ''' Each call sets Method, RequestPath and the timestamp on this one object before signing, so
    ''' calls on one instance must not run at the same time.
    ''' </summary>
    Private TDIO As New TradesIO

    ''' <summary>
    ''' Sets TDIO up once for every later call on this instance: HTTPS, the host, and the key,
    ''' secret and passphrase. The per-request fields are left to OrdPost and OkGet.
    ''' </summary>
    Public Sub New(APIKeyx As String, SKeyx As String, phrasex As String)
        TDIO.OKHost = "https://www.okex.com"
        ' Environ returns an empty string for an unset name, so the default host stays unless
        ' OKEX_HOST holds text.
        If Environ("OKEX_HOST") <> "" Then TDIO.OKHost = Environ("OKEX_HOST")
        TDIO.HttpProt = HttpProtocol.HttpS
        TDIO.OKACCESSKEY = APIKeyx
        TDIO.OKSecretkey = SKeyx
        TDIO.OKACCESSPASSPHRASE = phrasex
    End Sub

    ''' <summary>
    ''' The same reply text is read twice. OkErr reads it as OkRet(Of OkOrdRet) to check code, and
    ''' the caller then reads it again with T set to the shape its data elements have.
    ''' </summary>
    Public Structure OkRet(Of T)
        Public code As String
        Public msg As String
        Public data As List(Of T)
    End Structure

    ''' <summary>
    ''' data[0] of the place and cancel replies, and of an order error.
    ''' </summary>
    Public Structure OkOrdRet
        Public ordId As String
        Public sCode As String
        Public sMsg As String
    End Structure

    ''' <summary>
    ''' Every field is text so that an empty value can stand for an absent one. OkTrdRsToBzTrd turns
    ''' the filled amount and average price into numbers only when they are not empty.
    ''' </summary>
    Public Structure OkTrdRs
        Public instType As String
        Public instId As String
        Public ordId As String
        Public px As String
        Public sz As String
        Public side As String
        ''' <summary>Empty while nothing is filled.</summary>
        Public avgPx As String
        Public accFillSz As String
        Public fee As String
        Public state As String
        Public cTime As String
        Public uTime As String
    End Structure

    ''' <summary>
    ''' This is data[0] of the balance reply. details holds one entry per coin, and getbalances
    ''' scans it for the asked coin.
    ''' </summary>
    Public Structure OkYueRet
        Public details As List(Of OkYue)
    End Structure
    Public Structure OkYue
        Public ccy As String
        Public availBal As Decimal
        Public frozenBal As Decimal
    End Structure

    ''' <summary>
    ''' The body keys go out in the order added. For example, bia " btc" and bib "usdt" give instId
    ''' "BTC-USDT", and side "Buy" becomes "buy". tdMode is always "cash".
    ''' </summary>
    Public Function tradeorder(bia As String, bib As String, side As String, ordType As String, sz As Double, px As Double) As WebSrvRet(Of String) Implements Iexchange.tradeorder
        Dim json1 As New JsonStr
        json1.add("instId", bia.Trim.ToUpper & "-" & bib.Trim.ToUpper)
        json1.add("tdMode", "cash")
        json1.add("side", side.Trim.ToLower)
        json1.add("ordType", ordType.Trim.ToLower)
        ' Going through Decimal writes a small Double such as 1E-05 as "0.00001", and the
        ' invariant culture keeps a point rather than a comma. Because the value is a String,
        ' JsonStr quotes it.
        json1.add("sz", CDec(sz).ToString(CultureInfo.InvariantCulture))
        json1.add("px", CDec(px).ToString(CultureInfo.InvariantCulture))
        Return OrdPost("/api/v5/trade/order", json1)
    End Function

    ''' <summary>
    ''' The pair text is built exactly as in tradeorder. On success, data is the ordId the exchange
    ''' echoes back.
    ''' </summary>
    Public Function cancelorder(bia As String, bib As String, ordId As String) As WebSrvRet(Of String) Implements Iexchange.cancelorder
        Dim json1 As New JsonStr
        json1.add("instId", bia.Trim.ToUpper & "-" & bib.Trim.ToUpper)
        json1.add("ordId", ordId)
        Return OrdPost("/api/v5/trade/cancel-order", json1)
    End Function

    Public Function findorder(bia As String, bib As String, ordId As String) As WebSrvRet(Of TrdOrder) Implements Iexchange.findorder
        Dim JSONRet As String = ""
        JSONRet = OkGet("/api/v5/trade/order?instId=" & bia.Trim.ToUpper & "-" & bib.Trim.ToUpper & "&ordId=" & ordId)
        Dim tdRet As New WebSrvRet(Of TrdOrder)
        tdRet = OkErr(Of TrdOrder)(JSONRet)
        ' Errors return before data is parsed, so data(0) is read only on a code-0 reply.
        If tdRet.Code <> 0 Then Return tdRet
        Dim pr As New OkRet(Of OkTrdRs)
        pr = JsonToObj.Doit(Of OkRet(Of OkTrdRs))(JSONRet)
        ' The pair is passed upper-cased so that the TrdOrder's bia and bib match the instId that
        ' was queried.
        tdRet.data = OkTrdRsToBzTrd(bia.Trim.ToUpper, bib.Trim.ToUpper, pr.data(0))
        Return tdRet
    End Function

    Public Function getorderspending(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder)) Implements Iexchange.getorderspending
        ' The path ends in "instId=", because OkList appends the pair. This call and
        ' getordershistory differ only in the endpoint.
        Return OkList("/api/v5/trade/orders-pending?instType=SPOT&instId=", bia, bib)
    End Function

    Public Function getordershistory(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder)) Implements Iexchange.getordershistory
        Return OkList("/api/v5/trade/orders-history?instType=SPOT&instId=", bia, bib)
    End Function

    ''' <summary>
    ''' One coin's balance; -1 in every amount when the account has no such coin.
    ''' </summary>
    Public Function getbalances(bicode As String) As WebSrvRet(Of Balances) Implements Iexchange.getbalances
        ' The upper-cased code is both sent and compared against each details entry below, so
        ' "btc" finds the entry "BTC".
        Dim ccy As String = bicode.Trim.ToUpper
        Dim JSONRet As String = ""
        JSONRet = OkGet("/api/v5/account/balance?ccy=" & ccy)
        Dim tdRet As New WebSrvRet(Of Balances)
        tdRet = OkErr(Of Balances)(JSONRet)
        If tdRet.Code <> 0 Then Return tdRet
        Dim pr As New OkRet(Of OkYueRet)
        pr = JsonToObj.Doit(Of OkRet(Of OkYueRet))(JSONRet)
        ' Starting at -1 means a reply without this coin still gives a Balances record, marked by
        ' -1 rather than a real zero.
        Dim BalRet As New Balances With {.bicode = ccy, .availBal = -1, .frozenBal = -1, .bal = -1}
        ' An empty data list skips the scan, and all amounts stay at -1.
        If pr.data.Count > 0 Then
            For Each p As OkYue In pr.data(0).details
                If p.ccy = ccy Then
                    BalRet.availBal = p.availBal
                    BalRet.frozenBal = p.frozenBal
                    ' The total is the free plus the frozen amount. For example, availBal 1.5 and
                    ' frozenBal 0.5 give bal 2.
                    BalRet.bal = p.availBal + p.frozenBal
                End If
            Next
        End If
        tdRet.data = BalRet
        Return tdRet
    End Function

    ''' <summary>
    ''' Places or cancels: the body is signed as it is sent, and data[0].ordId comes back.
    ''' </summary>
    Private Function OrdPost(path As String, json1 As JsonStr) As WebSrvRet(Of String)
        TDIO.Method = "POST"
        TDIO.RequestPath = path
        ' A new timestamp is taken for every request, right before it is sent.
        TDIO.OKACCESSTIMESTAMP = OkExGetUtcTimeStamp()
        Dim JSONRet As String = ""
        JSONRet = TDIO.OkPostRet(json1.OutPut2())
        Dim tdRet As New WebSrvRet(Of String)
        tdRet = OkErr(Of String)(JSONRet)
        If tdRet.Code <> 0 Then Return tdRet
        Dim pr As New OkRet(Of OkOrdRet)
        pr = JsonToObj.Doit(Of OkRet(Of OkOrdRet))(JSONRet)
        ' Only the first element is read. For a cancel, it carries the id of the order that was
        ' cancelled.
        tdRet.data = pr.data(0).ordId
        Return tdRet
    End Function

    ''' <summary>
    ''' A GET signs the path with its query and an empty body.
    ''' </summary>
    Private Function OkGet(path As String) As String
        TDIO.Method = "GET"
        TDIO.RequestPath = path
        ' This is cleared on each GET because the same TDIO also carries POST requests.
        TDIO.RequestBody = ""
        TDIO.OKACCESSTIMESTAMP = OkExGetUtcTimeStamp()
        Return TDIO.OkGetRet()
    End Function

    Private Function OkList(path As String, bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder))
        Dim JSONRet As String = ""
        ' For example, orders-pending with "btc" and "usdt" requests
        ' "/api/v5/trade/orders-pending?instType=SPOT&instId=BTC-USDT".
        JSONRet = OkGet(path & bia.Trim.ToUpper & "-" & bib.Trim.ToUpper)
        Dim tdRet As New WebSrvRet(Of List(Of TrdOrder))
        tdRet = OkErr(Of List(Of TrdOrder))(JSONRet)
        If tdRet.Code <> 0 Then Return tdRet
        Dim pr As New OkRet(Of OkTrdRs)
        pr = JsonToObj.Doit(Of OkRet(Of OkTrdRs))(JSONRet)
        ' An empty data list yields an empty List rather than Nothing, so callers can loop over it
        ' at once.
        Dim pr2 As New List(Of TrdOrder)
        For Each rs As OkTrdRs In pr.data
            pr2.Add(OkTrdRsToBzTrd(bia.Trim.ToUpper, bib.Trim.ToUpper, rs))
        Next
        tdRet.data = pr2
        Return tdRet
    End Function

    ''' <summary>
    ''' Code 1 with the raw text when the reply is not JSON, Code 2 with the exchange's message
    ''' (sMsg where there is one) when its code is not "0", else Code 0 with no data yet.
    ''' </summary>
    Private Function OkErr(Of R)(JSONRet As String) As WebSrvRet(Of R)
        Dim tdRet As New WebSrvRet(Of R)
        ' InStr is 1-based and returns 0 when "{" is absent, so any reply text without a brace
        ' counts as not JSON.
        If InStr(JSONRet, "{") <= 0 Then
            tdRet.Code = 1
            tdRet.Code2 = 1
            tdRet.Msg = JSONRet
            Return tdRet
        End If
        Dim pr As New OkRet(Of OkOrdRet)
        ' OkOrdRet is used whatever R is, since only code, msg and data[0].sMsg are needed here.
        ' Doit skips the fields of other reply shapes.
        pr = JsonToObj.Doit(Of OkRet(Of OkOrdRet))(JSONRet)
        If pr.code <> "0" Then
            tdRet.Code = 2
            tdRet.Code2 = pr.code
            tdRet.Msg = pr.msg
            ' For example, a rejected order with code "1", msg "Operation failed." and sMsg "Order
            ' failed. Insufficient balance." gives Code 2 with that sMsg as Msg.
            If pr.data IsNot Nothing AndAlso pr.data.Count > 0 AndAlso pr.data(0).sMsg <> "" Then tdRet.Msg = pr.data(0).sMsg
            Return tdRet
        End If
        ' Code 0 leaves data unset, and each caller fills it in after its own parse.
        tdRet.Code = 0
        tdRet.Code2 = 0
        tdRet.Msg = ""
        Return tdRet
    End Function

    ''' <summary>
    ''' This maps one exchange record onto TrdOrder. The filled value is derived, and the state text
    ''' becomes a number code.
    ''' </summary>
    Private Function OkTrdRsToBzTrd(bia As String, bib As String, rs As OkTrdRs) As TrdOrder
        Dim BzTrd As New TrdOrder
        BzTrd.instType = "SPOT"
        BzTrd.bia = bia
        BzTrd.bib = bib
        BzTrd.ordId = rs.ordId
        BzTrd.px = rs.px
        BzTrd.sz = rs.sz
        BzTrd.side = rs.side.ToLower
        BzTrd.sumliang = rs.accFillSz
        BzTrd.avgPrice = rs.avgPx
        Dim SumLiang As Decimal = 0
        Dim JunPri As Decimal = 0
        ' Empty text counts as zero, so an unfilled order gets sumjiazhi 0. Otherwise, 0.5 filled
        ' at an average of 20000 gives 10000.
        If rs.accFillSz <> "" Then SumLiang = CDec(rs.accFillSz)
        If rs.avgPx <> "" Then JunPri = CDec(rs.avgPx)
        BzTrd.sumjiazhi = CStr(SumLiang * JunPri)
        BzTrd.fei = rs.fee
        ' The mapping is live→0, filled→1, canceled→2 and partially_filled→3. Any other state text
        ' passes through unchanged.
        Select Case rs.state
            Case "live"
                BzTrd.state = "0"
            Case "filled"
                BzTrd.state = "1"
            Case "canceled"
                BzTrd.state = "2"
            Case "partially_filled"
                BzTrd.state = "3"
            Case Else
                BzTrd.state = rs.state
        End Select
        BzTrd.cTime = rs.cTime
        BzTrd.uTime = rs.uTime
        Return BzTrd
    End Function

End Class
End Namespace
