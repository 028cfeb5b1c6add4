Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Text

Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' Reads exchange replies into the reply structures, and writes the answers back as JSON text.
''' </summary>
Public Class JsonToObj

    ''' <summary>
    ''' Numbers sent as text and text sent as numbers are both read into the field's own type;
    ''' fields the structure lacks are skipped.
    ''' </summary>
    Public Shared Function Doit(Of T)(json As String) As T
        Dim ser As New DataContractJsonSerializer(GetType(T))
        Using ms As New MemoryStream(Encoding.UTF8.GetBytes(json))
            Return CType(ser.ReadObject(ms), T)
        End Using
    End Function

    ''' <summary>
    ''' T names the shape the caller expects, but the answer is written in its own shape, so a
    ''' debug list or a raw reply comes back whole. Text is returned as it is.
    ''' </summary>
    Public Shared Function Redo(Of T)(obj As Object) As String
        If TypeOf obj Is String Then Return obj
        Dim ser As New DataContractJsonSerializer(obj.GetType())
        Using ms As New MemoryStream()
            ser.WriteObject(ms, obj)
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

End Class
End Namespace
