Imports System.Globalization
Imports System.Web

Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' A JSON object in the order the keys are added: text quoted and escaped, numbers bare.
''' </summary>
Public Class JsonStr
    Private pars As New List(Of String)

    Public Sub add(key As String, value As Object)
        Dim vl As String = ""
        If TypeOf value Is String Then
            vl = """" & HttpUtility.JavaScriptStringEncode(value) & """"
        Else
            vl = Convert.ToString(value, CultureInfo.InvariantCulture)
        End If
        pars.Add("""" & HttpUtility.JavaScriptStringEncode(key) & """:" & vl)
    End Sub

    Public Function OutPut2() As String
        Return "{" & String.Join(",", pars) & "}"
    End Function
End Class
End Namespace
