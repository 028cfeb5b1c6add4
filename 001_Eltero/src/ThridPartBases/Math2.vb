Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
Public Class Math2
    Public Shared Function Round(value As Decimal, digits As Integer) As Decimal
        Return Math.Round(value, digits)
    End Function
End Class
End Namespace
