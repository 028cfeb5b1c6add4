' Wraps calls to the eNetGo exchange service for the credentials given to the constructor, sending
' one request per public call through eNetGoExchange.DiaoYong. Every public method follows the
' same path: build a ConfStr of named fields starting with the stored APIKey, call DiaoYong with
' an action name and 0, then turn the raw reply text into a WebSrvRet. Code 0 means the service
' answered with ret "OK" and data holds the converted value. Code 1 means the reply held no "{"
' and Msg carries the raw text, and Code 2 means the service answered with an error whose err text
' goes to Msg. Order records are mapped into the shared TrdOrder shape by two private helpers, so
' single lookups and lists convert alike.
Imports System
Namespace Quantization.DorkDll
Public Class eNetGo
    Dim APIKey As String
    Dim SKey As String
    Dim phrase As String

    ''' <summary>
    ''' Stores the three strings exactly as given, with no trimming or checks; the requests built
    ''' below read only APIKey from them.
    ''' </summary>
    Sub New(ByVal APIKeyx As String, ByVal SKeyx As String, ByVal phrasex As String)
        APIKey = APIKeyx
        SKey = SKeyx
        phrase = phrasex
    End Sub
    ''' <summary>
    ''' Places an order for the bia/bib pair and returns the service's vl string unchanged as data.
    ''' CDec throws OverflowException for NaN, infinite or too-large values of sz or px before any
    ''' request is sent.
    ''' </summary>
    Public Function tradeorder(ByVal bia As String, ByVal bib As String, ByVal side As String, ByVal ordType As String,
                               ByVal sz As Double, ByVal px As Double) As WebSrvRet(Of String)
        Dim cfstr As New ConfStr()

        cfstr.Add("APIkey", APIKey)
        cfstr.Add("bia", bia)
        cfstr.Add("bib", bib)
        cfstr.Add("side", side)
        cfstr.Add("ordType", ordType)
        ' Sent as plain decimals with a point whatever the machine's culture: 0.5 as "0.5", 0.00005
        ' as "0.00005".
        cfstr.Add("sz", CDec(sz).ToString(CultureInfo.InvariantCulture))
        cfstr.Add("px", CDec(px).ToString(CultureInfo.InvariantCulture))

        Dim rs As String = ""
        rs = eNetGoExchange.DiaoYong("tradeorde", cfstr, 0)
        Dim reseult As New WebSrvRet(Of String)
        Dim ip As Integer = 0
        ' InStr gives the 1-based position of the first "{", or 0 when there is none, including
        ' for an empty or Nothing reply. Any reply without JSON is therefore reported as Code 1
        ' carrying the text itself, rather than being parsed.
        ip = InStr(rs, "{")
        If ip <= 0 Then
            reseult.Code = 1
            reseult.Code2 = "1"
            reseult.Msg = rs
            Return reseult
        End If
        Dim obj As eNetGoRet(Of String)
        obj = JsonToObj.Doit(Of eNetGoRet(Of String))(rs)

        ' Only a ret of "OK" counts as success; any other value is treated as a service error, and
        ' err is copied into Msg with data left unset.
        If obj.ret = "OK" Then
            reseult.Code = 0
            reseult.Code2 = "0"
            reseult.Msg = ""
            reseult.data = obj.vl
        Else
            reseult.Code = 2
            reseult.Code2 = "2"
            reseult.Msg = obj.err
        End If
        Return reseult
    End Function

    ''' <summary>
    ''' Cancels the order given by ordId, with the same three-way result as tradeorder and the vl
    ''' string as data.
    ''' </summary>
    Public Function cancelorder(ByVal bia As String, ByVal bib As String, ByVal ordId As String) As WebSrvRet(Of String)
        Dim cfstr As New ConfStr()

        cfstr.Add("APIkey", APIKey)
        cfstr.Add("bia", bia)
        cfstr.Add("bib", bib)
        cfstr.Add("ordId", ordId)

        Dim rs As String = ""
        rs = eNetGoExchange.DiaoYong("cancelorder", cfstr, 0)

        Dim reseult As New WebSrvRet(Of String)
        Dim ip As Integer = 0
        ip = InStr(rs, "{")
        If ip <= 0 Then
            reseult.Code = 1
            reseult.Code2 = "1"
            reseult.Msg = rs
            Return reseult
        End If
        Dim obj As eNetGoRet(Of String)
        obj = JsonToObj.Doit(Of eNetGoRet(Of String))(rs)

        If obj.ret = "OK" Then
            reseult.Code = 0
            reseult.Code2 = "0"
            reseult.Msg = ""
            reseult.data = obj.vl
        Else
            reseult.Code = 2
            reseult.Code2 = "2"
            reseult.Msg = obj.err
        End If
        Return reseult
    End Function
    ''' <summary>
    ''' 指定市场看未完成成交单
    ''' </summary>
    Public Function findorder(ByVal bia As String, ByVal bib As String, ByVal ordId As String) As WebSrvRet(Of TrdOrder)
        ' Looks up one order by ordId. On success the record is converted with bia and bib trimmed
        ' and upper-cased, which is the form the side check in eNgTrdRsToBzTrd compares against.
        Dim cfstr As New ConfStr()

        cfstr.Add("APIkey", APIKey)
        cfstr.Add("bia", bia)
        cfstr.Add("bib", bib)
        cfstr.Add("ordId", ordId)

        Dim rs As String = ""
        rs = eNetGoExchange.DiaoYong("findorder", cfstr, 0)

        Dim reseult As New WebSrvRet(Of TrdOrder)
        Dim ip As Integer = 0
        ip = InStr(rs, "{")
        If ip <= 0 Then
            reseult.Code = 1
            reseult.Code2 = "1"
            reseult.Msg = rs
            Return reseult
        End If
        Dim obj As eNetGoRet(Of eNetGoTrdRs)
        obj = JsonToObj.Doit(Of eNetGoRet(Of eNetGoTrdRs))(rs)

        If obj.ret = "OK" Then
            reseult.Code = 0
            reseult.Code2 = "0"
            reseult.Msg = ""
            Dim eFrsItem As New TrdOrder
            eFrsItem = eNgTrdRsToBzTrd(bia.Trim.ToUpper, bib.Trim.ToUpper, obj.vl)
            reseult.data = eFrsItem
        Else
            reseult.Code = 2
            reseult.Code2 = "2"
            reseult.Msg = obj.err
        End If
        Return reseult
    End Function
    ''' <summary>
    ''' Returns the open orders of the pair as a TrdOrder list; an empty vl list yields Code 0 with
    ''' an empty list.
    ''' </summary>
    Public Function getorderspending(ByVal bia As String, ByVal bib As String) As WebSrvRet(Of List(Of TrdOrder))
        Dim cfstr As New ConfStr()

        cfstr.Add("APIkey", APIKey)
        cfstr.Add("bia", bia)
        cfstr.Add("bib", bib)

        Dim rs As String = ""
        rs = eNetGoExchange.DiaoYong("getorderspending", cfstr, 0)
        Dim reseult As New WebSrvRet(Of List(Of TrdOrder))


        Dim ip As Integer = 0
        ip = InStr(rs, "{")
        If ip <= 0 Then
            reseult.Code = 1
            reseult.Code2 = "1"
            reseult.Msg = rs
            Return reseult
        End If
        Dim obj As eNetGoRet(Of List(Of eNetGoTrdRs))
        obj = JsonToObj.Doit(Of eNetGoRet(Of List(Of eNetGoTrdRs)))(rs)
        If obj.ret <> "OK" Then
            reseult.Code = 2
            reseult.Code2 = "2"
            reseult.Msg = obj.err
            ' On a service error data is explicitly Nothing, so callers must test Code before
            ' reading data.
            reseult.data = Nothing
            Return reseult
        End If


        Dim liste As List(Of eNetGoTrdRs) = obj.vl
        Dim ffList As New List(Of TrdOrder)
        ffList = eNgTrdRsListToBzList(bia.Trim.ToUpper, bib.Trim.ToUpper, liste)

        reseult.Code = 0
        reseult.Code2 = "0"
        reseult.Msg = ""
        reseult.data = ffList
        Return reseult

    End Function

    ''' <summary>
    ''' Reads one currency's balance and reshapes it into Balances, deriving the total from the two
    ''' parts the service returns.
    ''' </summary>
    Public Function getbalances(ByVal bicode As String) As WebSrvRet(Of Balances)
        Dim cfstr As New ConfStr()

        cfstr.Add("APIkey", APIKey)
        cfstr.Add("bicode", bicode)

        Dim rs As String = ""
        rs = eNetGoExchange.DiaoYong("getbalances", cfstr, 0)
        Dim reseult As New WebSrvRet(Of Balances)
        Dim ip As Integer = 0
        ip = InStr(rs, "{")
        If ip <= 0 Then
            reseult.Code = 1
            reseult.Code2 = "1"
            reseult.Msg = rs
            Return reseult
        End If
        Dim obj As eNetGoRet(Of eNetGoyue)
        obj = JsonToObj.Doit(Of eNetGoRet(Of eNetGoyue))(rs)
        If obj.ret <> "OK" Then
            reseult.Code = 2
            reseult.Code2 = "2"
            reseult.Msg = obj.err
            reseult.data = Nothing
            Return reseult
        End If


        Dim eyue As eNetGoyue = obj.vl
        Dim tEyue As New Balances
        tEyue.bicode = eyue.bicode
        tEyue.availBal = eyue.yue
        tEyue.frozenBal = eyue.lock
        ' Total is available plus locked: yue 10 and lock 2.5 give availBal 10, frozenBal 2.5 and
        ' bal 12.5.
        tEyue.bal = eyue.yue + eyue.lock
        reseult.Code = 0
        reseult.Code2 = "0"
        reseult.Msg = ""
        reseult.data = tEyue
        Return reseult
    End Function
    ''' <summary>
    ''' 历史成交订单
    ''' </summary>
    Public Function getordershistory(ByVal bia As String, ByVal bib As String) As WebSrvRet(Of List(Of TrdOrder))
        ' Lists past orders of the pair through the same conversion as getorderspending, so both
        ' lists have identical TrdOrder fields.
        Dim cfstr As New ConfStr()

        cfstr.Add("APIkey", APIKey)
        cfstr.Add("bia", bia)
        cfstr.Add("bib", bib)

        Dim rs As String = ""
        rs = eNetGoExchange.DiaoYong("getordershistory", cfstr, 0)
        Dim reseult As New WebSrvRet(Of List(Of TrdOrder))


        Dim ip As Integer = 0
        ip = InStr(rs, "{")
        If ip <= 0 Then
            reseult.Code = 1
            reseult.Code2 = "1"
            reseult.Msg = rs
            Return reseult
        End If
        Dim obj As eNetGoRet(Of List(Of eNetGoTrdRs))
        obj = JsonToObj.Doit(Of eNetGoRet(Of List(Of eNetGoTrdRs)))(rs)
        If obj.ret <> "OK" Then
            reseult.Code = 2
            reseult.Code2 = "2"
            reseult.Msg = obj.err
            reseult.data = Nothing
            Return reseult
        End If


        Dim liste As List(Of eNetGoTrdRs) = obj.vl
        Dim ffList As New List(Of TrdOrder)
        ffList = eNgTrdRsListToBzList(bia.Trim.ToUpper, bib.Trim.ToUpper, liste)

        reseult.Code = 0
        reseult.Code2 = "0"
        reseult.Msg = ""
        reseult.data = ffList
        Return reseult
    End Function
    ''' <summary>
    ''' Converts records index by index, so the result keeps the service's order and length, and an
    ''' empty input gives an empty list.
    ''' </summary>
    Private Function eNgTrdRsListToBzList(ByVal bia As String, ByVal bib As String, ByVal eNgList As List(Of eNetGoTrdRs)) As List(Of TrdOrder)
        Dim i As Integer = 0
        Dim bzList As New List(Of TrdOrder)
        Dim ffItem As New TrdOrder

        For i = 0 To eNgList.Count - 1 Step 1
            ffItem = eNgTrdRsToBzTrd(bia, bib, eNgList(i))
            bzList.Add(ffItem)
        Next
        Return bzList
    End Function
    ''' <summary>
    ''' Maps one service record to a TrdOrder. Numeric fields become text through CStr, which
    ''' formats with the current culture, unlike the invariant formatting used when sending sz and
    ''' px.
    ''' </summary>
    Private Function eNgTrdRsToBzTrd(ByVal bia As String, ByVal bib As String, ByVal eNetGoTrdRs As eNetGoTrdRs) As TrdOrder
        Dim side As String = ""
        Dim bitem As New TrdOrder
        ' A record whose bizhonga equals bia is labelled sell, and anything else buy. With bia
        ' "AAA", a record with bizhonga "AAA" becomes sell, and one with bizhonga "BBB" becomes
        ' buy.
        If eNetGoTrdRs.bizhonga = bia Then
            side = "sell"
        Else
            side = "buy"
        End If
        ' Every converted order is marked SPOT whatever the record holds.
        bitem.instType = "SPOT"
        bitem.bia = bia
        bitem.bib = bib
        ' The service's idn becomes the ordId that findorder and cancelorder take back.
        bitem.ordId = CStr(eNetGoTrdRs.idn)
        bitem.px = CStr(eNetGoTrdRs.price)
        bitem.sz = CStr(eNetGoTrdRs.liang)
        bitem.side = side
        bitem.avgPrice = CStr(eNetGoTrdRs.avgPrice)
        bitem.sumliang = CStr(eNetGoTrdRs.sumliang)
        bitem.sumjiazhi = CStr(eNetGoTrdRs.sumjiazhi)
        bitem.fei = CStr(eNetGoTrdRs.fei)
        bitem.state = CStr(eNetGoTrdRs.status)
        bitem.cTime = CStr(eNetGoTrdRs.cretime)
        bitem.uTime = CStr(eNetGoTrdRs.bidtime)
        Return bitem
    End Function

End Class
End Namespace
