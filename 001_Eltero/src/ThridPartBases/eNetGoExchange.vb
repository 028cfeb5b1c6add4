Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' The eNetGo service's transport: the act and the tagged fields go out in one POST.
''' </summary>
Public Class eNetGoExchange

    ''' <summary>
    ''' Returns the reply body, or the failure's message text when there is no reply. IsDebug 1
    ''' passes the request and the reply to OutPut here, so TradesIO logs nothing of its own.
    ''' </summary>
    Public Shared Function DiaoYong(act As String, cfstr As ConfStr, IsDebug As Integer) As String
        Dim TDIO As New TradesIO
        TDIO.OKHost = Environ("ENETGO_HOST")
        TDIO.Method = "POST"
        TDIO.PostEncoding = System.Text.Encoding.UTF8
        TDIO.IsDebug = 0
        Dim body As String = "<act>" & act & "</act>" & cfstr.OutPut()
        If IsDebug = 1 Then OutPut("发送body=" & body)
        Dim rs As String = ""
        Try
            rs = TDIO.BianPostRet(body)
        Catch ex As Exception
            rs = ex.Message
        End Try
        If IsDebug = 1 Then OutPut("返回=" & rs)
        Return rs
    End Function

End Class
End Namespace
