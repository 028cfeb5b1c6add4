' Routes one configuration string to one of several exchange-client operations and returns the
' reply as text. DoSome reads the act value from Conf and dispatches to a private handler. Each
' handler pulls its own fields from the same Conf with FindStr, builds a new client chosen by the
' exchange value, and calls the matching client method late-bound. It then passes the Object
' result through JsonToObj.Redo with a WebSrvRet type argument suited to that call. The only state
' kept between calls is the IsDebug field, which decides whether that conversion runs.
Imports Eltero.Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
Imports System.Runtime.Serialization.Json

Namespace Quantization.DorkDll
Public Class DllMain

    ''' <summary>
    ''' Per-instance switch read by every handler except debug. At 0 the client result goes through
    ''' JsonToObj.Redo; any other value returns it as is. Nothing in this class assigns it after
    ''' initialization.
    ''' </summary>
    Dim IsDebug As Integer = 0
    ''' <summary>
    ''' Entry point. The act value is trimmed and lowercased before matching, so "&lt;act&gt;
    ''' TradeOrder &lt;/act&gt;" reaches tradeorder just as "&lt;act&gt;tradeorder&lt;/act&gt;"
    ''' does. Because of this, the case labels below must stay all lowercase or they can never
    ''' match. Conf is handed unchanged to the chosen handler, which parses its own fields from it.
    ''' </summary>
    Public Function DoSome(Conf As String) As String
        Dim act As String = ""
        act = FindStr(Conf, "<act>", "</act>", ",")

        Dim result As String = ""
        Select Case act.Trim().ToLower()
            Case "tradeorder"
                result = Me.tradeorder(Conf)
            Case "cancelorder"
                result = Me.cancelorder(Conf)
            Case "findorder"
                result = Me.findorder(Conf)
            Case "getorderspending"
                result = Me.getorderspending(Conf)
            Case "getbalances"
                result = Me.getbalances(Conf)
            Case "getordershistory"
                result = Me.getordershistory(Conf)
            Case "hyorder"
                result = Me.HYorder(Conf)
            Case "hycancelorder"
                result = Me.HYcancelorder(Conf)
            Case "hyfindorder"
                result = Me.HYfindorder(Conf)
            Case "debug"
                result = Me.debug(Conf)
            Case Else
                ' Any act not listed above is passed with the full Conf to BeiYongKuoZhan, and its
                ' string becomes the result.
                result = BeiYongKuoZhan(Conf)
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Places an order. It reads the credentials (APIKey, SKey, phrase), the pair parts bia and
    ''' bib, and side, ordType, sz and px, all as strings, and forwards the trade fields in that
    ''' order to the client's tradeorder. No numeric parsing happens here, so sz and px reach the
    ''' client exactly as FindStr returned them.
    ''' </summary>
    Private Function tradeorder(Conf As String) As String


        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")
        Dim side As String = FindStr(Conf, "<side>", "</side>", ",")
        Dim ordtype As String = FindStr(Conf, "<ordType>", "</ordType>", ",")
        Dim sz As String = FindStr(Conf, "<sz>", "</sz>", ",")
        Dim px As String = FindStr(Conf, "<px>", "</px>", ",")

        Dim ret As Object
        ' jpex lives only for this call. A new client is built on every request and nothing is
        ' cached on DllMain, so credentials from one Conf never carry into another.
        Dim jpex As Object
        ' No Trim or ToLower is applied to the exchange value, unlike act, so a value with stray
        ' spaces matches no label and silently falls to Case Else, which uses eNetGo. Every branch
        ' passes the same three credential strings in APIKey, SKey, phrase order.
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ' jpex is typed Object, so this call is resolved at run time, which requires Option Strict
        ' Off. Every client class must expose a tradeorder accepting these six arguments, or the
        ' call throws a MissingMemberException.
        ret = jpex.tradeorder(Bia, Bib, side, ordtype, sz, px)


        Dim JRet As String = ""
        If IsDebug = 0 Then
            ' The WebSrvRet type argument has to match what the client returns for this operation,
            ' which is why each handler picks its own. Place and cancel use String, single lookups
            ' use TrdOrder, pending and history use List(Of TrdOrder), and balances use Balances.
            JRet = JsonToObj.Redo(Of WebSrvRet(Of String))(ret)
        Else
            ' With IsDebug nonzero the raw client result is returned. Assigning an Object to a
            ' String relies on late-bound conversion and throws at run time if ret cannot be
            ' converted.
            JRet = ret
        End If
        Return JRet


    End Function


    ''' <summary>
    ''' Cancels one order, identified by ordId, on the pair given by bia and bib. It follows the
    ''' same client selection and conversion path as tradeorder, converting the reply as
    ''' WebSrvRet(Of String).
    ''' </summary>
    Private Function cancelorder(Conf As String) As String


        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")
        Dim ordId As String = FindStr(Conf, "<ordId>", "</ordId>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.cancelorder(Bia, Bib, ordId)

        Dim JRet As String = ""


        If IsDebug = 0 Then
            JRet = JsonToObj.Redo(Of WebSrvRet(Of String))(ret)
        Else
            JRet = ret
        End If
        Return JRet


    End Function


    ''' <summary>
    ''' Looks up one order by ordId on the bia/bib pair. The reply is converted as a single
    ''' TrdOrder.
    ''' </summary>
    Private Function findorder(Conf As String) As String


        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")
        Dim ordId As String = FindStr(Conf, "<ordId>", "</ordId>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.findorder(Bia, Bib, ordId)


        Dim JRet As String = ""


        If IsDebug = 0 Then
            JRet = JsonToObj.Redo(Of WebSrvRet(Of TrdOrder))(ret)
        Else
            JRet = ret
        End If
        Return JRet


    End Function

    ''' <summary>
    ''' Lists pending orders for the bia/bib pair. It needs no order id, only the credentials and
    ''' the pair.
    ''' </summary>
    Private Function getorderspending(Conf As String) As String


        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ' The capital G does not matter here, because Visual Basic late binding matches member
        ' names without regard to case, so a client member spelled getorderspending is found too.
        ret = jpex.Getorderspending(Bia, Bib)
        Dim JRet As String = ""


        If IsDebug = 0 Then
            JRet = JsonToObj.Redo(Of WebSrvRet(Of List(Of TrdOrder)))(ret)
        Else
            JRet = ret
        End If
        Return JRet


    End Function

    ''' <summary>
    ''' Takes a single bicode instead of the bia/bib pair and hands it to the client's getbalances.
    ''' The reply is converted as WebSrvRet(Of Balances).
    ''' </summary>
    Private Function getbalances(Conf As String) As String

        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bicode As String = FindStr(Conf, "<bicode>", "</bicode>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.getbalances(Bicode)
        Dim JRet As String = ""


        If IsDebug = 0 Then
            JRet = JsonToObj.Redo(Of WebSrvRet(Of Balances))(ret)
        Else
            JRet = ret
        End If
        Return JRet
    End Function

    ''' <summary>
    ''' Same inputs as getorderspending but calls the client's getordershistory. The reply is
    ''' likewise converted as a List(Of TrdOrder).
    ''' </summary>
    Private Function getordershistory(Conf As String) As String

        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.getordershistory(Bia, Bib)
        Dim JRet As String = ""


        If IsDebug = 0 Then
            JRet = JsonToObj.Redo(Of WebSrvRet(Of List(Of TrdOrder)))(ret)
        Else
            JRet = ret
        End If
        Return JRet
    End Function

    ''' <summary>
    ''' Reads a JSONRet string from Conf and hands it to the client's debug method instead of making
    ''' a trading call. The credentials are still needed because the client is constructed the same
    ''' way as for real requests.
    ''' </summary>
    Private Function debug(Conf As String) As String
        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim JSONRet As String = FindStr(Conf, "<JSONRet>", "</JSONRet>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.debug(JSONRet)
        Dim JRet As String = ""


        ' Unlike every other handler, this conversion ignores IsDebug and always runs. The result
        ' is always treated as WebSrvRet(Of Balances), whatever the JSONRet input described.
        JRet = JsonToObj.Redo(Of WebSrvRet(Of Balances))(ret)


        Return JRet
    End Function

    ''' <summary>
    ''' Takes the same fields as tradeorder and follows the same flow, but forwards them to the
    ''' client's hyorder method. The reply is converted as WebSrvRet(Of String).
    ''' </summary>
    Private Function HYorder(Conf As String) As String


        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")
        Dim side As String = FindStr(Conf, "<side>", "</side>", ",")
        Dim ordtype As String = FindStr(Conf, "<ordType>", "</ordType>", ",")
        Dim sz As String = FindStr(Conf, "<sz>", "</sz>", ",")
        Dim px As String = FindStr(Conf, "<px>", "</px>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.hyorder(Bia, Bib, side, ordtype, sz, px)


        Dim JRet As String = ""
        If IsDebug = 0 Then
            JRet = JsonToObj.Redo(Of WebSrvRet(Of String))(ret)
        Else
            JRet = ret
        End If
        Return JRet


    End Function


    ''' <summary>
    ''' Counterpart of cancelorder that calls HYcancelorder on the client with bia, bib and ordId.
    ''' Its reply is converted as WebSrvRet(Of String).
    ''' </summary>
    Private Function HYcancelorder(Conf As String) As String


        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")
        Dim ordId As String = FindStr(Conf, "<ordId>", "</ordId>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.HYcancelorder(Bia, Bib, ordId)

        Dim JRet As String = ""


        If IsDebug = 0 Then
            JRet = JsonToObj.Redo(Of WebSrvRet(Of String))(ret)
        Else
            JRet = ret
        End If
        Return JRet


    End Function


    ''' <summary>
    ''' Counterpart of findorder that calls HYfindorder on the client with bia, bib and ordId. The
    ''' reply is read as a single TrdOrder.
    ''' </summary>
    Private Function HYfindorder(Conf As String) As String


        Dim exc As String = FindStr(Conf, "<exchange>", "</exchange>", ",")
        Dim ApiKey As String = FindStr(Conf, "<APIKey>", "</APIKey>", ",")
        Dim SKey As String = FindStr(Conf, "<SKey>", "</SKey>", ",")
        Dim Phrase As String = FindStr(Conf, "<phrase>", "</phrase>", ",")
        Dim Bia As String = FindStr(Conf, "<bia>", "</bia>", ",")
        Dim Bib As String = FindStr(Conf, "<bib>", "</bib>", ",")
        Dim ordId As String = FindStr(Conf, "<ordId>", "</ordId>", ",")

        Dim ret As Object
        Dim jpex As Object
        Select Case exc
            Case "eNetGo"
                jpex = New eNetGo(ApiKey, SKey, Phrase)
            Case "OKEX"
                jpex = New OKEX(ApiKey, SKey, Phrase)
            Case "BiAn"
                jpex = New BiAn(ApiKey, SKey, Phrase)
            Case "Gate"
                jpex = New Gate(ApiKey, SKey, Phrase)
            Case Else
                jpex = New eNetGo(ApiKey, SKey, Phrase)
        End Select

        ret = jpex.HYfindorder(Bia, Bib, ordId)


        Dim JRet As String = ""


        If IsDebug = 0 Then
            ' As in findorder, this conversion uses TrdOrder rather than String. A client whose
            ' HYfindorder returns a list or a bare id would not fit this type argument.
            JRet = JsonToObj.Redo(Of WebSrvRet(Of TrdOrder))(ret)
        Else
            JRet = ret
        End If
        Return JRet


    End Function
End Class
End Namespace
