' Stand-in for the exchanges (not a real exchange). Start:
'   mono ExchangeStub.exe PORT APIKEY SECRET PASSPHRASE [COIN=AMOUNT ...]
Module Program
    Sub Main(args As String())
        If args.Length < 4 Then
            Console.WriteLine("usage: ExchangeStub PORT APIKEY SECRET PASSPHRASE [COIN=AMOUNT ...]")
            Environment.Exit(2)
        End If
        Dim balances As New List(Of String)(args)
        balances.RemoveRange(0, 4)
        Dim srv As New StubServer(CInt(args(0)), args(1), args(2), args(3), balances)
        srv.Start()
        Console.WriteLine("ExchangeStub on http://127.0.0.1:" & args(0) & "/ — Binance /api/v3, Gate /api/v4, OKX /api/v5, eNetGo any other path")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
