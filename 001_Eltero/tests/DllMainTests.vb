Imports System.Web.Script.Serialization
Imports Eltero.Quantization.DorkDll
Imports Xunit

''' <summary>
''' The answers DllMain gives without an exchange: the reserve act and debug parsing.
''' </summary>
Public Class DllMainTests

    Friend Shared Function Ask(conf As String) As Dictionary(Of String, Object)
        Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(New DllMain().DoSome(conf))
    End Function

    <Fact>
    Public Sub UnknownActGetsTheReserveAnswer()
        ' DoSome returns the fixed reserve reply as plain text rather than JSON, so it is compared
        ' directly instead of through Ask; an extra tag such as ext does not change it.
        Assert.Equal("备用命令 以待扩展", New DllMain().DoSome("<act>nosuch</act>"))
        Assert.Equal("备用命令 以待扩展", New DllMain().DoSome("<act>nosuch</act><ext>b</ext>"))
    End Sub

    <Fact>
    Public Sub GateDebugParsesTheOrderList()
        ' JSONRet carries a raw Gate order list, so the debug act parses it without any network
        ' call.
        Dim ret As Dictionary(Of String, Object) = Ask("<act>debug</act><exchange>Gate</exchange><JSONRet>[{""id"":""18486000293"",""currency_pair"":""BTC_USDT""," &
            """price"":""47890.6"",""amount"":""0.0003"",""side"":""buy"",""left"":""0.0001"",""filled_total"":""9.57812"",""fee"":""0.0000002""," &
            """status"":""open"",""create_time_ms"":1640746466069,""update_time_ms"":1640746466069}]</JSONRet>")
        Assert.Equal(0, ret("Code"))
        Dim order As Dictionary(Of String, Object) = ret("data")(0)
        ' Amount 0.0003 with 0.0001 left gives state 3 (partly filled) and sumliang 0.0003 −
        ' 0.0001 = 0.0002; the price 47890.6 and filled_total ÷ sumliang (9.57812 / 0.0002) agree,
        ' so avgPrice is 47890.6 either way.
        Assert.Equal("3", order("state"))
        Assert.Equal(0.0002D, CDec(order("sumliang")))
        Assert.Equal(47890.6D, CDec(order("avgPrice")))
        Assert.Equal("18486000293", order("ordId"))

        ret = Ask("<act>debug</act><exchange>Gate</exchange><JSONRet>[]</JSONRet>")
        Assert.Equal(0, ret("Code"))
        Assert.Empty(ret("data"))

        ' A Gate error object (label plus message) becomes Code 2, with the message text in Msg.
        ret = Ask("<act>debug</act><exchange>Gate</exchange><JSONRet>{""label"":""INVALID_SIGNATURE"",""message"":""Signature mismatch""}</JSONRet>")
        Assert.Equal(2, ret("Code"))
        Assert.Equal("Signature mismatch", ret("Msg"))
    End Sub

    <Fact>
    Public Sub Base64RoundTripsTextAndRefusesInvalidText()
        ' Non-ASCII text has to round-trip unchanged, and text that is not Base64 throws rather
        ' than returning a value.
        Dim b64 As String = ParChuLi.StrToBase64("交易所 BTC/USDT")
        Assert.Equal("交易所 BTC/USDT", ParChuLi.StrFromBase64(b64))
        Assert.Throws(Of FormatException)(Function() ParChuLi.StrFromBase64("not base64!"))
    End Sub

End Class
