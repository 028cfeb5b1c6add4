Imports System.Data.OracleClient

Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' Runs Module1's statements on the Oracle database named by the setting ORACLE_CONNSTR.
''' </summary>
Public Class OracleHelper
    Public Shared ConnectionString As String = Environ("ORACLE_CONNSTR")

    ''' <summary>
    ''' Each {n} of the statement is sent as the bind variable :pn with parameters(n) as its value;
    ''' the first column of the first row comes back, or Nothing when there is no row.
    ''' </summary>
    Public Shared Function ExecuteScalar(sql As String, ParamArray parameters() As Object) As Object
        Using conn As New OracleConnection(ConnectionString)
            conn.Open()
            Using cmd As New OracleCommand(Regex.Replace(sql, "\{(\d+)\}", ":p$1"), conn)
                Dim NewA As Integer = 0
                For NewA = 0 To parameters.Length - 1
                    cmd.Parameters.Add(New OracleParameter("p" & NewA, parameters(NewA)))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class
End Namespace
