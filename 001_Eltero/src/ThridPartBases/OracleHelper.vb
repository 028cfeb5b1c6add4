Imports System.Data.OracleClient

Namespace Quantization.DorkDll.Eltero.Quantization.Dorks.ThridPartBases
''' <summary>
''' Runs Module1's statements on the Oracle database named by the setting ORACLE_CONNSTR.
''' </summary>
Public Class OracleHelper
    Public Shared ConnectionString As String = Environ("ORACLE_CONNSTR")

    ''' <summary>
    ''' The statement's text is made by PutSQL; the first column of the first row comes back, or
    ''' Nothing when there is no row.
    ''' </summary>
    Public Shared Function ExecuteScalar(sql As String, ParamArray parameters() As Object) As Object
        Using conn As New OracleConnection(ConnectionString)
            conn.Open()
            Using cmd As New OracleCommand(PutSQL(sql, parameters), conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class
End Namespace
