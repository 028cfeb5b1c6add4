' Sends HTTP requests to exchange REST endpoints and returns the raw reply text, and also provides
' a UTF-8 Base64 helper. TradesIO is configured through public fields before each call: OKHost
' plus RequestPath forms the URL, and Method, credentials, timestamp and proxy settings shape the
' request. For the signed Ok* calls, OkExAccessSign hashes the timestamp, method, path and body
' with OKSecretkey. Each *Ret method builds a fresh HttpWebRequest and reads the whole reply. On a
' WebException it returns the error body or message instead, so callers get text either way and
' must inspect it. All methods read the same fields, so values set for one call remain for the
' next.
Imports System.Net
Imports System.IO
Imports System.Text
''' <summary>
''' Converts text to and from Base64 through UTF-8 bytes, so the pair round-trips any string; for
''' example "A" becomes byte 0x41 and then "QQ==", and StrFromBase64("QQ==") gives "A" back.
''' </summary>
Public Class ParChuLi
    Public Shared Function StrToBase64(str As String) As String
        Dim barray As Byte()
        barray = System.Text.Encoding.UTF8.GetBytes(str)
        Return Convert.ToBase64String(barray)
    End Function
    Public Shared Function StrFromBase64(Base64 As String) As String
        ' Convert.FromBase64String throws FormatException when the input is not valid Base64, and
        ' this function does not catch it.
        Dim bKey() As Byte = Convert.FromBase64String(Base64)
        Dim ret As String
        ret = ""
        ret = System.Text.Encoding.UTF8.GetString(bKey)
        Return ret
    End Function
End Class
''' <summary>
''' 交易所IO类。
''' </summary>
Public Class TradesIO
    ''' <summary>
    ''' Only selects HTTP/1.1 with TLS 1.2 versus HTTP/1.0; the URL scheme comes from OKHost, so
    ''' choosing Http does not turn an https host into plain HTTP.
    ''' </summary>
    Public HttpProt As HttpProtocol = HttpProtocol.HttpS '访问
    ''' <summary>
    ''' Milliseconds given to HttpWebRequest.Timeout, so 6000 allows six seconds for
    ''' GetRequestStream and GetResponse; a timeout arrives as a WebException with no response, and
    ''' the methods then return its message.
    ''' </summary>
    Public TimeOut As Integer = 6000
    Public Method As String = "POST"
    ''' <summary>
    ''' Used only to turn a body into bytes. ASCII replaces each non-ASCII character with '?', so
    ''' ContentLength equals the body's character count.
    ''' </summary>
    Public PostEncoding As System.Text.Encoding = System.Text.Encoding.ASCII
    ''' <summary>
    ''' Read only by the success path of GatePostRet; the other readers use StreamReader's default
    ''' decoding, and every error path decodes UTF-8.
    ''' </summary>
    Public ReaderEncoding As System.Text.Encoding = System.Text.Encoding.ASCII
    ''' <summary>
    ''' Compared with the text "1"; any other value leaves the request's default proxy in place.
    ''' When it is "1", ProxyPort goes through CInt, so a non-numeric port throws
    ''' InvalidCastException, which is not a WebException and escapes each method's Catch.
    ''' </summary>
    Public UseProxy As String = "0"
    Public ProxyIP As String = "0"
    Public ProxyPort As String = "0"
    ''' <summary>
    ''' Concatenated straight onto OKHost with nothing between them, and part of the Ok* signature,
    ''' so any query string must already be in it for every method except GateGetRet.
    ''' </summary>
    Public RequestPath As String = ""
    Public RequestString As String = ""
    ''' <summary>
    ''' Signed by the parameterless OkExAccessSign used in OkGetRet, although that request writes no
    ''' body.
    ''' </summary>
    Public RequestBody As String = ""
    ''' <summary>
    ''' Sent as the Timestamp header by GateGetRet and GatePostRet; the sign argument those methods
    ''' send is computed outside this class.
    ''' </summary>
    Public TIMESTAMP As String   'GATE

    ''' <summary>
    ''' When 1, which is the default, OkPostRet and BianPostRet pass each error reply to OutPut with
    ''' "TradesIO=" in front; no other method logs.
    ''' </summary>
    Public IsDebug As Integer = 1

    ''' <summary>
    ''' Base of the URL for every request method in the class, not only the Ok* ones.
    ''' </summary>
    Public OKHost As String
    Public OKACCESSKEY As String
    Public OKACCESSSIGN As String
    Public OKACCESSPASSPHRASE As String
    ''' <summary>
    ''' Read both for the OK-ACCESS-TIMESTAMP header and as the first part of the signed text, so it
    ''' must be set before OkGetRet or OkPostRet is called.
    ''' </summary>
    Public OKACCESSTIMESTAMP As String
    ''' <summary>
    ''' HMAC key for both OkExAccessSign overloads; no method sends it as a header.
    ''' </summary>
    Public OKSecretkey As String

    ''' <summary>
    ''' Sends the key, timestamp and passphrase headers but no OK-ACCESS-SIGN, and writes no body,
    ''' using whatever verb Method holds. Returns the reply text on success, the error body for an
    ''' HTTP error status, or the exception message when no response arrived.
    ''' </summary>
    Public Function OkGetJDRet() As String
        OkGetJDRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                ' SecurityProtocol is a process-wide setting, so this assignment also applies to
                ' every later connection in the process, not just this request.
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Headers.Add("OK-ACCESS-KEY", OKACCESSKEY)
            request.Headers.Add("OK-ACCESS-TIMESTAMP", OKACCESSTIMESTAMP)
            request.Headers.Add("OK-ACCESS-PASSPHRASE", OKACCESSPASSPHRASE)
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            ' GetResponse throws WebException for non-success status codes, which sends control to
            ' the Catch below instead of returning here.
            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            ' StreamReader without an explicit encoding honours a byte-order mark and otherwise
            ' decodes UTF-8; ReaderEncoding is not consulted.
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            OkGetJDRet = retString
        Catch ex As WebException
            ' ex.Response is Nothing for timeouts and connection or name failures, so the message
            ' text is returned in its place; callers receive a String in every WebException case
            ' and cannot tell a failure from a reply by type alone.
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()

            Else
                Responsestring = ex.Message
            End If
            OkGetJDRet = Responsestring
        End Try
        Return OkGetJDRet
    End Function
    ''' <summary>
    ''' Like OkGetJDRet but adds OK-ACCESS-SIGN from the parameterless OkExAccessSign. That overload
    ''' signs the RequestBody field even though nothing is written to this request.
    ''' </summary>
    Public Function OkGetRet() As String
        OkGetRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Headers.Add("OK-ACCESS-KEY", OKACCESSKEY)
            request.Headers.Add("OK-ACCESS-TIMESTAMP", OKACCESSTIMESTAMP)
            request.Headers.Add("OK-ACCESS-PASSPHRASE", OKACCESSPASSPHRASE)
            ' The signature is taken from the current fields, so OKACCESSTIMESTAMP, Method and
            ' RequestPath must already hold the values that this request sends in its headers,
            ' verb and URL.
            request.Headers.Add("OK-ACCESS-SIGN", OkExAccessSign)
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            OkGetRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()

            Else
                Responsestring = ex.Message
            End If
            OkGetRet = Responsestring
        End Try
        Return OkGetRet
    End Function
    ''' <summary>
    ''' Sends body with signed headers. The signature covers the body string as given, while the
    ''' bytes written come from PostEncoding.
    ''' </summary>
    Public Function OkPostRet(body As String) As String
        OkPostRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            Dim toPost As Byte()
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            ' Bytes are prepared before the headers because ContentLength below needs their count;
            ' a 7-character JSON body such as {"x":1} gives toPost.Length 7.
            toPost = PostEncoding.GetBytes(body)

            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Headers.Add("OK-ACCESS-KEY", OKACCESSKEY)
            request.Headers.Add("OK-ACCESS-TIMESTAMP", OKACCESSTIMESTAMP)
            request.Headers.Add("OK-ACCESS-PASSPHRASE", OKACCESSPASSPHRASE)
            ' Signs the same body that was encoded above. With timestamp T, Method "POST", path
            ' "/a" and body "{}", the signed text is "TPOST/a{}".
            request.Headers.Add("OK-ACCESS-SIGN", OkExAccessSign(body))
            request.ContentLength = toPost.Length
            request.KeepAlive = True
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            ' ToUpper makes the check case-insensitive, so "post" also writes the body; any other
            ' verb sends the headers without it.
            If Method.ToUpper() = "POST" Then
                Using postStream As Stream = request.GetRequestStream()
                    postStream.Write(toPost, 0, toPost.Length)
                End Using
            End If
            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            OkPostRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()
            Else
                Responsestring = ex.Message
            End If
            ' Only the error path is logged; successful replies are returned without going to
            ' OutPut.
            If IsDebug = 1 Then OutPut("TradesIO=" + Responsestring)
            OkPostRet = Responsestring
        End Try
        Return OkPostRet
    End Function

    ''' <summary>
    ''' Sends no key or signature headers at all; send, read and error handling match OkGetJDRet.
    ''' </summary>
    Public Function BianGetJDRet() As String
        BianGetJDRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            BianGetJDRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()

            Else
                Responsestring = ex.Message
            End If
            BianGetJDRet = Responsestring
        End Try
        Return BianGetJDRet
    End Function
    ''' <summary>
    ''' Adds only the X-MBX-APIKEY header from OKACCESSKEY and computes no signature, so any query
    ''' parameters and signature the endpoint expects must already be inside RequestPath.
    ''' </summary>
    Public Function BianGetRet() As String
        BianGetRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Headers.Add("X-MBX-APIKEY", OKACCESSKEY)
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            BianGetRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()

            Else
                Responsestring = ex.Message
            End If
            BianGetRet = Responsestring
        End Try
        Return BianGetRet
    End Function

    ''' <summary>
    ''' Unlike OkPostRet, it writes the body for DELETE as well as POST and sends a fixed
    ''' browser-style User-Agent. It adds no signature header, so any signature must already be in
    ''' the body or RequestPath.
    ''' </summary>
    Public Function BianPostRet(body As String) As String
        BianPostRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            Dim toPost As Byte()
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            toPost = PostEncoding.GetBytes(body)

            request.Method = Method
            request.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 2.0.50727;)"
            request.ContentType = "application/json"
            request.Headers.Add("X-MBX-APIKEY", OKACCESSKEY)
            request.ContentLength = toPost.Length
            request.KeepAlive = True
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            ' Both comparisons use upper case, so "delete" or "Post" also writes toPost; VB's Or
            ' evaluates both sides before deciding.
            If Method.ToUpper() = "POST" Or Method.ToUpper() = "DELETE" Then
                Using postStream As Stream = request.GetRequestStream()
                    postStream.Write(toPost, 0, toPost.Length)
                End Using
            End If
            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            BianPostRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()
            Else
                Responsestring = ex.Message
            End If
            ' Same error-only logging as OkPostRet, with the same "TradesIO=" prefix.
            If IsDebug = 1 Then OutPut("TradesIO=" + Responsestring)
            BianPostRet = Responsestring
        End Try
        Return BianPostRet
    End Function

    ''' <summary>
    ''' Same behaviour as BianGetJDRet: no credential headers, Method as the verb, and reply or
    ''' error text returned.
    ''' </summary>
    Public Function HuoBiGetJDRet() As String
        HuoBiGetJDRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            HuoBiGetJDRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()

            Else
                Responsestring = ex.Message
            End If
            HuoBiGetJDRet = Responsestring
        End Try
        Return HuoBiGetJDRet
    End Function

    ''' <summary>
    ''' The only method that puts RequestString in the URL. KEY, Timestamp and SIGN come from
    ''' OKACCESSKEY, TIMESTAMP and the caller-supplied sign, which this class does not compute.
    ''' </summary>
    Public Function GateGetRet(sign As String) As String
        GateGetRet = ""
        Dim URL As String = ""
        ' The question mark is always inserted; with OKHost "h", RequestPath "/p" and
        ' RequestString "a=1" the URL is "h/p?a=1".
        URL = OKHost + RequestPath + "?" + RequestString

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Headers.Add("KEY", OKACCESSKEY)
            request.Headers.Add("Timestamp", TIMESTAMP)
            request.Headers.Add("SIGN", sign)
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            myReader = New StreamReader(myStream)
            retString = myReader.ReadToEnd()
            myReader.Close()
            GateGetRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()

            Else
                Responsestring = ex.Message
            End If
            GateGetRet = Responsestring
        End Try
        Return GateGetRet
    End Function
    ''' <summary>
    ''' Posts body with the same three headers as GateGetRet but leaves RequestString out of the
    ''' URL. The body is written only when Method is POST.
    ''' </summary>
    Public Function GatePostRet(body As String, sign As String) As String
        GatePostRet = ""
        Dim URL As String = ""
        URL = OKHost + RequestPath

        Try
            Dim request As HttpWebRequest
            Dim retString As String
            Dim myResponse As HttpWebResponse
            Dim myStream As Stream
            Dim myReader As StreamReader
            Dim toPost As Byte()
            request = DirectCast(HttpWebRequest.Create(URL), HttpWebRequest)
            If HttpProt = HttpProtocol.HttpS Then
                request.ProtocolVersion = HttpVersion.Version11
                System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Else
                request.ProtocolVersion = HttpVersion.Version10
            End If
            toPost = PostEncoding.GetBytes(body)

            request.Method = Method
            request.UserAgent = ""
            request.ContentType = "application/json"
            request.Headers.Add("KEY", OKACCESSKEY)
            request.Headers.Add("Timestamp", TIMESTAMP)
            request.Headers.Add("SIGN", sign)
            request.ContentLength = toPost.Length
            ' KeepAlive is False here, unlike the Ok and Bian posts, so the connection is closed
            ' after each reply.
            request.KeepAlive = False
            request.Timeout = TimeOut
            If UseProxy = "1" Then
                Dim ProxyPT As Integer
                ProxyPT = CInt(ProxyPort)
                Dim myProxy As New WebProxy(ProxyIP, ProxyPT)
                request.Proxy = myProxy
            End If

            If Method.ToUpper() = "POST" Then
                Using postStream As Stream = request.GetRequestStream()
                    postStream.Write(toPost, 0, toPost.Length)
                End Using
            End If
            myResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            myStream = myResponse.GetResponseStream()
            ' With ReaderEncoding left at ASCII, every byte above 127 in a successful reply
            ' decodes to '?', whereas the error path below decodes UTF-8.
            myReader = New StreamReader(myStream, ReaderEncoding)
            retString = myReader.ReadToEnd()
            myReader.Close()
            GatePostRet = retString
        Catch ex As WebException
            Dim response As HttpWebResponse = ex.Response
            Dim Responsestring As String = ""
            If Not response Is Nothing Then
                Dim postStream As Stream
                postStream = response.GetResponseStream()
                Dim reader As New StreamReader(postStream, System.Text.Encoding.UTF8)
                Responsestring = reader.ReadToEnd()
                reader.Close()
            Else
                Responsestring = ex.Message
            End If
            GatePostRet = Responsestring
        End Try
        Return GatePostRet
    End Function

    ''' <summary>
    ''' Returns Crypto.HMACSHA256 of OKACCESSTIMESTAMP + Method + RequestPath + RequestBody keyed
    ''' with OKSecretkey. The parts are joined with no separators, and Method is used as stored, so
    ''' its letter case becomes part of the signed text.
    ''' </summary>
    Public Function OkExAccessSign() As String
        Dim ts1 As String = ""

        ts1 = OKACCESSTIMESTAMP + Method + RequestPath + RequestBody
        OkExAccessSign = ""
        OkExAccessSign = Crypto.HMACSHA256(ts1, OKSecretkey)
    End Function
    ''' <summary>
    ''' Overload used by OkPostRet that signs the body argument instead of the RequestBody field;
    ''' the two give the same result when body equals RequestBody.
    ''' </summary>
    Public Function OkExAccessSign(body As String) As String
        Dim ts1 As String = ""

        ts1 = OKACCESSTIMESTAMP + Method + RequestPath + body
        OkExAccessSign = ""
        OkExAccessSign = Crypto.HMACSHA256(ts1, OKSecretkey)
    End Function

End Class
''' <summary>
''' Members start at 1, so a default HttpProtocol value of 0 matches neither; TradesIO treats
''' anything other than HttpS like Http and sends HTTP/1.0.
''' </summary>
Public Enum HttpProtocol
    Http = 1
    HttpS = 2
End Enum
Public Structure CodeJS
    Public ti As String
    Public hs As Integer
End Structure
''' <summary>
''' Groups a loaded Assembly with text forms of its code and hash, a DateTime and a run counter; the
''' structure only holds these values and updates none of them itself.
''' </summary>
Public Structure CodeInMem2
    Public ASM As System.Reflection.Assembly '类工厂
    Public CodeHex As String
    Public CodeMd5 As String
    Public ctime As DateTime
    Public ExecCount As Integer
End Structure
