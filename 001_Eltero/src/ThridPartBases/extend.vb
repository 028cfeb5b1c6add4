Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' The reserve dispatcher: Module3.BeiYongKuoZhan1 hands it the acts DllMain does not know.
''' </summary>
Public Class extend

    ''' <summary>
    ''' This is a reserve dispatcher with no cases yet. Any act that reaches it gets the fixed reply
    ''' text below. New actions can go here without changing the main Select.
    ''' </summary>
    Public Shared Function DoSome(Conf As String) As String
        Dim act As String = ""
        act = FindStr(Conf, "<act>", "</act>", ",")

        Dim result As String = ""
        Select Case act.Trim().ToLower()


            Case Else
                result = "备用命令 以待扩展"
        End Select

        Return result
    End Function

End Class
End Namespace
