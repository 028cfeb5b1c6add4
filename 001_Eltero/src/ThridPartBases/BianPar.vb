Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' Binance's parameter text, k1=v1&amp;k2=v2 in the order added: the text that is signed and sent.
''' </summary>
Public Class BianPar
    Private pars As New List(Of String)

    Public Sub add(key As String, value As Object)
        pars.Add(key & "=" & CStr(value))
    End Sub

    Public Function OutPut() As String
        Return String.Join("&", pars)
    End Function
End Class
End Namespace
