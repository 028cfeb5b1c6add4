' Writes timestamped log lines to an hourly file under the application base directory, saves text
' files, and holds the end of the BeiYongKuoZhan dispatch chain. OutPut formats the message, names
' the file with GetTimeStr and appends through SaveTxt, which creates a missing directory before
' opening the writer. BeiYongKuoZhan1 hands Conf to extend.DoSome, while BeiYongKuoZhan7 to 10
' branch on whether the <ext> content from FindStr is exactly b.
Imports System.IO
Imports System.Text

Module Module3
    Public Function OutPut(ByVal str As String, ByVal ParamArray parameters() As Object) As Boolean
        Dim str2 As String = ""
        ' String.Format runs only with arguments, so a message holding literal braces and no
        ' arguments is written as is.
        If parameters.Length = 0 Then
            str2 = str
        Else
            str2 = String.Format(str, parameters)
        End If
        Dim str3 As String = ""
        str3 = "[" & Now() & "]" & str2
        Dim xpath As String = AppDomain.CurrentDomain.SetupInformation.ApplicationBase
        ' GetTimeStr has hour precision, so each hour gets its own file, such as one ending
        ' -14.log; passing False appends to it.
        SaveTxt(xpath & "\日志\记录\" & GetTimeStr() & ".log", str3, False)

    End Function
    Public Function SaveTxt(ByVal strFilePath As String, ByVal strText As String, Optional ByVal IsFuGai As Boolean = True) As Boolean
        Dim mfi As FileInfo
        Dim msw As StreamWriter


        mfi = New FileInfo(strFilePath)

        If mfi.Exists = False Then
            If mfi.Directory.Exists = False Then
                mfi.Directory.Create()
            End If
        End If
        ' True truncates an existing file, False appends; either way a missing file is created.
        If IsFuGai = True Then
            msw = New StreamWriter(strFilePath, False, Encoding.Default)
        Else
            msw = New StreamWriter(strFilePath, True, Encoding.Default)
        End If


        ' Each CRLF-separated piece gets its own WriteLine, so the file always ends with a line
        ' break and an empty string still writes one blank line; a lone LF stays inside its piece.
        Dim arrTemp() As String = Split(strText, vbCrLf)
        Dim NewA2 As Integer = 0
        For NewA2 = 0 To UBound(arrTemp)
            msw.WriteLine(arrTemp(NewA2))
        Next
        msw.Close()
    End Function

    Public Function BeiYongKuoZhan1(ByVal Conf As String) As String
        Return extend.DoSome(Conf)
    End Function
    Public Function GetDateStr() As String
        Return Format(Now(), "yyyy-MM-dd")
    End Function
    Public Function GetTimeStr() As String
        Return Format(Now(), "yyyy-MM-dd-HH")
    End Function
    Public Function BeiYongKuoZhan7(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        ' Traced from BeiYongKuoZhan, b leads through BeiYongKuoZhan10, 8 and 4 to
        ' BeiYongKuoZhan3, and any other value through BeiYongKuoZhan4 to the same place.
        If mrr = "b" Then Return BeiYongKuoZhan10(Conf)
        Return BeiYongKuoZhan4(Conf)

    End Function
    Public Function BeiYongKuoZhan8(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        If mrr = "b" Then Return BeiYongKuoZhan4(Conf)
        Return BeiYongKuoZhan10(Conf)

    End Function
    Public Function BeiYongKuoZhan9(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        If mrr = "b" Then Return BeiYongKuoZhan2(Conf)
        Return BeiYongKuoZhan2(Conf)

    End Function
    Public Function BeiYongKuoZhan10(ByVal Conf As String) As String
        Dim mrr As String = ""
        mrr = FindStr(Conf, "<ext>", "</ext>", ",")

        If mrr = "b" Then Return BeiYongKuoZhan8(Conf)
        Return BeiYongKuoZhan3(Conf)

    End Function
End Module
