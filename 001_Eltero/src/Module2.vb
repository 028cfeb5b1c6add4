''' <summary>
''' Produces epoch-based timestamps, converts a millisecond stamp back to a DateTime, and holds
''' three more links of the BeiYongKuoZhan dispatch chain. Each timestamp function measures from an
''' epoch-start DateTime of Kind Unspecified; DateTime.Subtract ignores Kind, so the difference is
''' UTC time since that epoch. The Int64 results are returned as strings through implicit
''' conversion.
''' </summary>
Module Module2
    Public Function OkExGetUtcTimeStamp() As String
        Dim str As String = ""
        ' T and Z are literal here, giving UTC to the millisecond in ISO 8601 shape.
        str = Now().ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        Return str
    End Function
    Public Function GateExGetUtcTimeStamp() As String
        Dim startTime As New DateTime(1970, 1, 1)
        Dim date1 As DateTime = Now().ToUniversalTime()
        Dim span3 As TimeSpan = date1.Subtract(startTime)
        Dim result As Int64 = 0
        ' Assigning the Double to Int64 rounds to the nearest second, halves to even, so 1.6
        ' seconds gives 2.
        result = span3.TotalSeconds
        Return result
    End Function
    Public Function UtcTimeStamp2() As String

        Dim startTime As New DateTime(1970, 1, 1)
        Dim date1 As DateTime = Now().ToUniversalTime()
        Dim span3 As TimeSpan = date1.Subtract(startTime)
        Dim result As Int64 = 0
        result = span3.TotalMilliseconds
        Return result
    End Function
    Public Function UtcTspToTime(ByVal uctsp As String) As DateTime

        Dim startTime As New DateTime(1970, 1, 1)
        Dim result As Int64 = 0
        result = uctsp
        startTime = startTime.AddMilliseconds(result)
        ' A fixed eight-hour shift that ignores the machine time zone; e.g. 3600000 gives the
        ' epoch start plus nine hours. Non-numeric text fails at the implicit Int64 conversion.
        startTime = startTime.AddHours(8)
        Return startTime
    End Function
    Public Function UtcTimeStamp2(ByVal date1 As DateTime) As String

        Dim startTime As New DateTime(1970, 1, 1)
        ' A date of Kind Unspecified or Local is shifted as local time, while Kind Utc is left
        ' unchanged.
        date1 = date1.ToUniversalTime()
        Dim span3 As TimeSpan = date1.Subtract(startTime)
        Dim result As Int64 = 0
        result = span3.TotalMilliseconds
        Return result
    End Function

    Public Function BeiYongKuoZhan4(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        ' The test is inverted here: any value other than a goes to BeiYongKuoZhan3.
        If mrr <> "a" Then Return BeiYongKuoZhan3(Conf)
        Return BeiYongKuoZhan5(Conf)

    End Function
    Public Function BeiYongKuoZhan5(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        If mrr <> "a" Then Return BeiYongKuoZhan7(Conf)
        Return BeiYongKuoZhan7(Conf)

    End Function
    Public Function BeiYongKuoZhan6(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        If mrr <> "a" Then Return BeiYongKuoZhan9(Conf)
        Return BeiYongKuoZhan9(Conf)

    End Function
End Module
