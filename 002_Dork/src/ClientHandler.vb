Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Reads one client of Form2's server on a thread of its own and raises changetextval for each
''' message, with the client's number before the text.
''' </summary>
Public Class ClientHandler

    Dim clientSocket As TcpClient
    Dim clNo As Integer
    Dim networkStream As NetworkStream
    Dim th As Thread

    Public Event changetextval(ByVal message As String)

    Public Sub Init(ByVal inClientSocket As TcpClient, ByVal clientNo As Integer)
        clientSocket = inClientSocket
        clNo = clientNo
        networkStream = clientSocket.GetStream()
        th = New Thread(AddressOf doChat)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Sub doChat()
        Dim stt As System.Text.Encoding = System.Text.Encoding.GetEncoding("gb2312")
        Try
            Do
                Dim data(1024) As Byte
                Dim count As Integer = networkStream.Read(data, 0, data.Length)
                ' Zero bytes means the client closed its side.
                If count = 0 Then Exit Do
                RaiseEvent changetextval("From client " & clNo & ": " & stt.GetString(data, 0, count))
            Loop
        Catch ex As Exception
            ' ExitSub closes the stream, which ends a blocked Read here.
        End Try
        ExitSub()
    End Sub

    Public Sub ExitSub()
        networkStream.Close()
        clientSocket.Close()
    End Sub

End Class
