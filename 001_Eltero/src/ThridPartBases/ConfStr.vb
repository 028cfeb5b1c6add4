Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' Tagged text &lt;key&gt;value&lt;/key&gt;… in the order added, as FindStr reads it.
''' </summary>
Public Class ConfStr
    Private Txt As New System.Text.StringBuilder()

    Public Sub Add(key As String, value As String)
        Txt.Append("<" & key & ">" & value & "</" & key & ">")
    End Sub

    Public Function OutPut() As String
        Return Txt.ToString()
    End Function
End Class
End Namespace
