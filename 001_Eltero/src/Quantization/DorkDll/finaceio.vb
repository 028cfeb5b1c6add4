' Declares the value types shared between the trading code and exchange adapters: local order and
' balance records, a generic result holder, and the Iexchange contract. Every Iexchange call
' returns a WebSrvRet that pairs a numeric outcome code and message with a typed payload. Orders
' come back as TrdOrder values and balances as a Balances value inside that wrapper.
Namespace Quantization.DorkDll
Public Structure eNetGoTrdRs
    Public idn As Integer                            '累加编号

    Public usern As String                         '用户编号
    '交易冻结金额和冻结数量
    Public bizhonga As String                     '币种A
    Public bizhongb As String                     '币种B
    Public price As Double                           '交易单价
    Public liang As Double                           '限价单数量
    Public jiazhi As Double                          '限价单价值

    ''' <summary>
    ''' fei is Decimal while the price, quantity and value fields are Double, so storing a Double
    ''' result here is a narrowing conversion.
    ''' </summary>
    Public fei As Decimal                            '费用
    Public status As Integer                         '撮合状态  1 准备中  2 已完成 9 取消

    Public avgPrice As Double                        '平均单价
    Public sumliang As Double                        '申报总量
    Public sumjiazhi As Double                       '申报总价值

    Public cretime As Long  '订单创建时间
    Public bidtime As Long   '订单完成时间
End Structure

Public Structure eNetGoyue
    Public bicode As String
    Public yue As Decimal
    Public lock As Decimal
    ''' <summary>
    ''' The structure only holds yue, lock and sum side by side and enforces no relation between
    ''' them.
    ''' </summary>
    Public sum As Decimal
End Structure
''' <summary>
''' Pairs a payload vl with result and error text; unlike WebSrvRet it carries no numeric code.
''' </summary>
Public Structure eNetGoRet(Of T)
    Public ret As String
    Public err As String
    Public vl As T
End Structure
Public Structure Balances
    Public bicode As String
    Public availBal As Decimal
    Public frozenBal As Decimal
    Public bal As Decimal
End Structure
''' <summary>
''' Each call returns a WebSrvRet whose Code follows the rule there: 0 is success, 1 a reply that
''' is not JSON, 2 a refusal by the exchange.
''' </summary>
Public Interface Iexchange
    Function tradeorder(bia As String, bib As String, side As String, ordType As String, sz As Double, px As Double) As WebSrvRet(Of String)
    Function cancelorder(bia As String, bib As String, ordId As String) As WebSrvRet(Of String)
    Function findorder(bia As String, bib As String, ordId As String) As WebSrvRet(Of TrdOrder)
    Function getorderspending(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder))
    ''' <summary>
    ''' Takes a single currency code, whereas the order calls take the pair bia and bib.
    ''' </summary>
    Function getbalances(bicode As String) As WebSrvRet(Of Balances)
    Function getordershistory(bia As String, bib As String) As WebSrvRet(Of List(Of TrdOrder))
End Interface
Public Structure WebSrvRet(Of T)
    '无论任何接口,Code=0表示成功,1表示返回的不是JSON,2表示交易所拒绝
    Public Code As Integer
    Public Code2 As String
    Public Msg As String
    Public data As T
End Structure
''' <summary>
''' Every field is a String, so px, sz, the averages, fee and times must be parsed before any
''' arithmetic; eNetGoTrdRs holds the numeric form.
''' </summary>
Public Structure TrdOrder
    '币币交易所的订单info
    Public instType As String '币币交易所
    Public bia As String
    Public bib As String
    Public ordId As String
    Public px As String
    Public sz As String
    Public side As String
    Public avgPrice As String
    Public sumliang As String
    Public sumjiazhi As String
    Public fei As String
    Public state As String
    Public cTime As String
    Public uTime As String
End Structure
End Namespace
