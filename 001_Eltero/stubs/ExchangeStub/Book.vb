' Stand-in for the exchanges (not a real exchange): the matching engine that each of the four
' served exchanges keeps for itself, with its own orders and balances.

Public Class Fill
    Public Id As Long
    Public Price As Decimal
    Public Qty As Decimal
    Public Commission As Decimal
    Public Time As Long
End Class

Public Class Order
    Public Id As Long
    Public Base As String
    Public Quote As String
    ''' <summary>buy or sell</summary>
    Public Side As String
    Public Px As Decimal
    Public Sz As Decimal
    Public Filled As Decimal
    ''' <summary>Quote amount of all fills.</summary>
    Public FilledValue As Decimal
    ''' <summary>A buyer pays its fee in the base coin, a seller in the quote coin.</summary>
    Public Fee As Decimal
    Public Fills As New List(Of Fill)
    Public Cancelled As Boolean
    Public CTime As Long
    Public UTime As Long

    Public ReadOnly Property Left As Decimal
        Get
            Return Sz - Filled
        End Get
    End Property
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return Not Cancelled AndAlso Filled < Sz
        End Get
    End Property
    Public ReadOnly Property AvgPx As Decimal
        Get
            If Filled = 0 Then Return 0
            Return FilledValue / Filled
        End Get
    End Property
    Public ReadOnly Property FeeCoin As String
        Get
            Return If(Side = "buy", Base, Quote)
        End Get
    End Property
End Class

''' <summary>
''' One exchange's account and order book. A limit order locks its funds, rests open and fills
''' against resting orders of the other side of its pair whose price crosses, at the resting
''' order's price; each fill moves the funds and charges a 0.1% fee.
''' </summary>
Public Class Book
    Public Const FeeRate As Decimal = 0.001D
    ''' <summary>coin → {free, locked}</summary>
    Public Balances As New Dictionary(Of String, Decimal())
    Public Orders As New List(Of Order)
    Private NextId As Long = 1
    Private NextFill As Long = 1

    Public Sub New(start As Dictionary(Of String, Decimal))
        For Each kv As KeyValuePair(Of String, Decimal) In start
            Balances(kv.Key) = New Decimal() {kv.Value, 0}
        Next
    End Sub

    Public Shared Function NowMs() As Long
        Return CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalMilliseconds)
    End Function

    Public Function Bal(coin As String) As Decimal()
        If Not Balances.ContainsKey(coin) Then Balances(coin) = New Decimal() {0, 0}
        Return Balances(coin)
    End Function

    ''' <summary>
    ''' Nothing when the account has not enough free funds to lock.
    ''' </summary>
    Public Function Place(base As String, quote As String, side As String, px As Decimal, sz As Decimal) As Order
        Dim need As Decimal = If(side = "buy", px * sz, sz)
        Dim b As Decimal() = Bal(If(side = "buy", quote, base))
        If sz <= 0 OrElse px <= 0 OrElse b(0) < need Then Return Nothing
        b(0) -= need
        b(1) += need
        Dim o As New Order With {.Id = NextId, .Base = base, .Quote = quote, .Side = side, .Px = px, .Sz = sz, .CTime = NowMs()}
        o.UTime = o.CTime
        NextId += 1
        Orders.Add(o)
        Match(o)
        Return o
    End Function

    Private Sub Match(taker As Order)
        Do While taker.IsOpen
            Dim best As Order = Nothing
            For Each m As Order In Orders
                If m IsNot taker AndAlso m.IsOpen AndAlso m.Base = taker.Base AndAlso m.Quote = taker.Quote AndAlso m.Side <> taker.Side _
                    AndAlso If(taker.Side = "buy", m.Px <= taker.Px, m.Px >= taker.Px) Then
                    If best Is Nothing OrElse If(taker.Side = "buy", m.Px < best.Px, m.Px > best.Px) Then best = m
                End If
            Next
            If best Is Nothing Then Exit Do
            Dim q As Decimal = Math.Min(taker.Left, best.Left)
            Trade(taker, q, best.Px)
            Trade(best, q, best.Px)
        Loop
    End Sub

    Private Sub Trade(o As Order, q As Decimal, p As Decimal)
        Dim fee As Decimal = 0
        If o.Side = "buy" Then
            Bal(o.Quote)(1) -= q * o.Px
            Bal(o.Quote)(0) += q * (o.Px - p)
            fee = q * FeeRate
            Bal(o.Base)(0) += q - fee
        Else
            Bal(o.Base)(1) -= q
            fee = q * p * FeeRate
            Bal(o.Quote)(0) += q * p - fee
        End If
        o.Filled += q
        o.FilledValue += q * p
        o.Fee += fee
        o.UTime = NowMs()
        o.Fills.Add(New Fill With {.Id = NextFill, .Price = p, .Qty = q, .Commission = fee, .Time = o.UTime})
        NextFill += 1
    End Sub

    ''' <summary>
    ''' Nothing when no order has this id.
    ''' </summary>
    Public Function Find(id As String) As Order
        For Each o As Order In Orders
            If o.Id.ToString() = id Then Return o
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Frees what is still locked. Nothing when the order is unknown or no longer open.
    ''' </summary>
    Public Function Cancel(id As String) As Order
        Dim o As Order = Find(id)
        If o Is Nothing OrElse Not o.IsOpen Then Return Nothing
        Dim b As Decimal() = Bal(If(o.Side = "buy", o.Quote, o.Base))
        Dim freed As Decimal = If(o.Side = "buy", o.Left * o.Px, o.Left)
        b(1) -= freed
        b(0) += freed
        o.Cancelled = True
        o.UTime = NowMs()
        Return o
    End Function

    Public Function OfPair(base As String, quote As String, open As Boolean) As List(Of Order)
        Return Orders.FindAll(Function(o) o.Base = base AndAlso o.Quote = quote AndAlso o.IsOpen = open)
    End Function
End Class
