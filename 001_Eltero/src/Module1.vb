''' <summary>
''' Builds Oracle SQL text by putting literal values into numbered placeholders, runs scalar queries
''' through OracleHelper.ExecuteScalar with fallbacks for empty results, extracts tagged substrings,
''' and starts the BeiYongKuoZhan dispatch chain. FindStr is the shared parser: each BeiYongKuoZhan
''' function reads the &lt;ext&gt; content of Conf with it and picks the next function. Traced from
''' BeiYongKuoZhan, every path reaches BeiYongKuoZhan1, which passes Conf unchanged to
''' extend.DoSome.
''' </summary>
Module Module1
    Public SQL As String = ""
    '--替换参数----
    Public Function PutSQL(ByVal cmdText As String, ByVal ParamArray parameters() As Object) As String
        If parameters.Length = 0 Then
            Return cmdText
        End If
        Dim sql2 As String = String.Format(cmdText, parameters)
        Dim NewA As Integer = 0
        Dim gentype As String = ""
        Dim SQLTXT As String = ""
        Dim SNow As DateTime = Now()
        Dim str2 As String = ""
        ' One SQL literal per argument, in argument order, so placeholder {n} takes vals(n).
        Dim vals(parameters.Length - 1) As String
        For NewA = 0 To parameters.Length - 1
            ' The runtime type name picks the literal form, so each argument must be non-Nothing;
            ' Int32, Double and the like fall to Case Else.
            gentype = parameters(NewA).GetType().Name
            Select Case gentype
                Case "String"
                    ' Quotes are doubled and the value wrapped, e.g. it's becomes 'it''s'.
                    SQLTXT = "'" & Replace(CStr(parameters(NewA)), "'", "''") & "'"
                Case "DateTime"
                    SNow = CDate(parameters(NewA))
                    str2 = SNow.ToString("yyyy-MM-dd HH:mm:ss")
                    ' Fractional seconds are dropped by the format mask.
                    SQLTXT = "to_date('" & str2 & "','yyyy-mm-dd hh24:mi:ss')"

                Case "Byte[]"
                    SQLTXT = "[字节组]"
                Case Else
                    ' Other values go in unquoted through the implicit conversion to String, e.g.
                    ' 42 gives 42.
                    SQLTXT = parameters(NewA)
            End Select
            vals(NewA) = SQLTXT

        Next
        ' One pass over cmdText, so a value that holds a placeholder such as "{2}" stays as it is.
        ' Placeholders with a format part, like {0:N2}, are left as they are.
        cmdText = Regex.Replace(cmdText, "\{(\d+)\}", Function(m) vals(CInt(m.Groups(1).Value)))

        Return cmdText
    End Function

    Public Function GetSqlDob(ByVal sqlstr As String, ByVal ParamArray parameters() As Object) As Double
        Dim rr As Object
        rr = OracleHelper.ExecuteScalar(sqlstr, parameters)
        If IsNothing(rr) = True OrElse rr Is DBNull.Value Then
            Return 0
        Else
            Return rr
        End If
    End Function
    Public Function GetSqlInt(ByVal sqlstr As String, ByVal ParamArray parameters() As Object) As Integer
        Dim rr As Object
        rr = OracleHelper.ExecuteScalar(sqlstr, parameters)
        If IsNothing(rr) = True OrElse rr Is DBNull.Value Then
            Return 0
        Else
            ' The implicit Integer conversion rounds a fractional scalar, halves to even, e.g. 2.5
            ' gives 2.
            Return rr
        End If
    End Function
    ''' <summary>
    ''' Like GetSqlInt, but mrz replaces 0 as the result for Nothing or DBNull.
    ''' </summary>
    Public Function GetSqlInt2(ByVal sqlstr As String, ByVal mrz As Integer, ByVal ParamArray parameters() As Object) As Integer
        Dim rr As Object
        rr = OracleHelper.ExecuteScalar(sqlstr, parameters)
        If IsNothing(rr) = True OrElse rr Is DBNull.Value Then
            Return mrz
        Else
            Return rr
        End If
    End Function
    Public Function GetSqlStr(ByVal sqlstr As String, ByVal ParamArray parameters() As Object) As String
        Dim rr As Object
        rr = OracleHelper.ExecuteScalar(sqlstr, parameters)
        If IsNothing(rr) = True OrElse rr Is DBNull.Value Then
            Return ""
        Else
            Return rr.ToString
        End If
    End Function

    ''' <summary>
    ''' Collects every substring between FirstStr and the next EndStr, joined by SplitStr; e.g.
    ''' &lt;ext&gt;a&lt;/ext&gt;&lt;ext&gt;b&lt;/ext&gt; gives a,b, and no complete pair gives an
    ''' empty string.
    ''' </summary>
    Public Function FindStr(ByVal Strall As String, ByVal FirstStr As String, ByVal EndStr As String, Optional ByVal SplitStr As String = ",") As String
        Dim Sloc As Integer 'First Str的位置
        Dim Eloc As Integer = 1 'end str的位置,也是下次开始查找的位置
        Dim OkStr As String = "" '最终需要返回的字符串
        Do While True
            Sloc = InStr(Eloc, Strall, FirstStr)
            If Sloc = 0 Then Exit Do
            Sloc = Sloc + Len(FirstStr)
            ' The next FirstStr search resumes at this EndStr position; a start marker without an
            ' end stops the scan.
            Eloc = InStr(Sloc, Strall, EndStr)
            If Eloc = 0 Then Exit Do
            If Eloc > 0 Then
                ' An empty first match adds no separator: <ext></ext><ext>b</ext> gives b.
                If Len(OkStr) > 0 Then
                    OkStr = OkStr & SplitStr & Mid(Strall, Sloc, Eloc - Sloc)
                Else
                    OkStr = Mid(Strall, Sloc, Eloc - Sloc)
                End If

            Else

            End If
        Loop
        Return OkStr
    End Function
    Public Function BeiYongKuoZhan(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        ' An exact match on the whole extracted text, so several tags joined as a,b match neither
        ' a nor b; other values pass through BeiYongKuoZhan6, 9, 2, 5 and 7 before reaching
        ' BeiYongKuoZhan3.
        If mrr = "a" Then Return BeiYongKuoZhan3(Conf)
        Return BeiYongKuoZhan6(Conf)

    End Function
    Public Function BeiYongKuoZhan2(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        If mrr = "a" Then Return BeiYongKuoZhan5(Conf)
        Return BeiYongKuoZhan5(Conf)

    End Function
    Public Function BeiYongKuoZhan3(ByVal Conf As String) As String
        Return BeiYongKuoZhan1(Conf)
    End Function

End Module
