' Handles order events from an NSTOrders ActiveX control and sends market orders to a local web
' page. NewOrder maps each order's action to a buy or sell sign. PlaceOrder then sends the symbol,
' share count and sign as an HTTP GET and blocks until the reply comes back. NewOrder reads that
' reply and reports the order to the control as filled or cancelled. ShowPopupMsg and HideMsg
' share the tray icon: PlaceOrder shows it before the request and hides it after, and most
' outcomes show it again with a balloon.
Imports System.Net
Namespace MT4BridgebyTaltaLorOMS
Public Class Form1
    Public Enum NSOrderAction
        LONGENTRY_ACTION = 1
        SHORTENTRY_ACTION = 2
        LONGEXIT_ACTION = 3
        SHORTEXIT_ACTION = 4
    End Enum

    Public Enum NSOrderOptions
        MARKET_ORDER = 1
        STOP_ORDER = 2
        LIMIT_ORDER = 3
        STOPLIMIT_ORDER = 4
        MARKETCLOSE_ORDER = 5
    End Enum

    ''' <summary>
    ''' Two names share each value, so LongBuy equals ShortSell and LongSell equals ShortBuy;
    ''' NewOrder uses only LongBuy and LongSell, sending 1 to buy and -1 to sell.
    ''' </summary>
    Public Enum Order
        LongSell = -1
        LongBuy = 1
        ShortSell = 1
        ShortBuy = -1
    End Enum

    ''' <summary>
    ''' Confirms every cancel request at once by reporting the order as cancelled back to the
    ''' control.
    ''' </summary>
    Private Sub AxNSTOrders1_CancelOrder(ByVal sender As Object, ByVal e As AxNSTOrdersAPI.__NSTOrders_CancelOrderEvent) Handles AxNSTOrders1.CancelOrder
        AxNSTOrders1.OrderCanceled(e.orderId)
    End Sub


    Private Sub AxNSTOrders1_Logoff(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AxNSTOrders1.Logoff

    End Sub

    Private Sub AxNSTOrders1_Logon(ByVal sender As Object, ByVal e As AxNSTOrdersAPI.__NSTOrders_LogonEvent) Handles AxNSTOrders1.Logon

    End Sub

    Private Sub AxNSTOrders1_ModifyOrder(ByVal sender As Object, ByVal e As AxNSTOrdersAPI.__NSTOrders_ModifyOrderEvent) Handles AxNSTOrders1.ModifyOrder

    End Sub

    Private Sub AxNSTOrders1_NewOrder(ByVal sender As Object, ByVal e As AxNSTOrdersAPI.__NSTOrders_NewOrderEvent) Handles AxNSTOrders1.NewOrder
        Dim buysell As Order
        Dim result() As String
        Dim Msg As String
        Dim FillCode As Integer
        Dim CancelCode As Integer
        Dim ErrMsg As String
        Dim reply As String
        ' Any exception, including a failed web request, cancels the order.
        Try
            ' A short entry sells (-1) and a short exit buys (1). An action outside these four
            ' leaves buysell at its default 0, which PlaceOrder then sends as Action=0.
            Select Case e.action
                Case NSOrderAction.LONGENTRY_ACTION
                    buysell = Order.LongBuy
                Case NSOrderAction.LONGEXIT_ACTION
                    buysell = Order.LongSell
                Case NSOrderAction.SHORTENTRY_ACTION
                    buysell = Order.LongSell
                Case NSOrderAction.SHORTEXIT_ACTION
                    buysell = Order.LongBuy
            End Select
            ' Only market orders, or types not listed, reach the web page. The listed types are
            ' cancelled.
            Select Case e.orderType
                Case NSOrderOptions.STOP_ORDER, NSOrderOptions.LIMIT_ORDER, NSOrderOptions.STOPLIMIT_ORDER, NSOrderOptions.MARKETCLOSE_ORDER
                    Msg = "Order type not supported"
                    CancelCode = AxNSTOrders1.OrderCanceled(e.orderId)
                    ShowPopupMsg(Msg, ToolTipIcon.Error)
                Case Else
                    ' The share count goes out as text, and buysell widens to its integer value;
                    ' for example, a long exit sends Action=-1.
                    reply = PlaceOrder(e.ticker, CStr(e.shares), buysell)

                    ' The reply is read as "code|price". A numeric code above zero is a fill at
                    ' result(1). A first field that is not numeric, or a reply without "|",
                    ' cancels.
                    result = reply.Split("|"c)
                    If result.Length > 1 Then
                        If IsNumeric(result(0)) Then
                            ' Val reads the leading number, so a reply "3|1.25" fills at 1.25 and
                            ' shows "Filled 3 price is 1.25", while "0|x" or "-1|x" cancels.
                            Select Case Val(result(0))
                                Case Is > 0
                                    'process successful trade
                                    FillCode = AxNSTOrders1.OrderFilled(e.orderId, e.shares, CDbl(result(1)))
                                    Msg = "Filled   " & result(0) & " price is " & result(1)
                                    ShowPopupMsg(Msg, ToolTipIcon.Info)
                                Case Else
                                    'process error trade and cancel the order
                                    CancelCode = AxNSTOrders1.OrderCanceled(e.orderId)
                                    ErrMsg = "Market is closed, please try later."
                                    ShowPopupMsg(ErrMsg, ToolTipIcon.Error)
                            End Select
                        Else
                            ' This cancel shows no popup, unlike the other cancel paths.
                            CancelCode = AxNSTOrders1.OrderCanceled(e.orderId)
                        End If
                    Else
                        'process error trade and cancel the order
                        CancelCode = AxNSTOrders1.OrderCanceled(e.orderId)
                        ErrMsg = "Market is closed, please try later."
                        ShowPopupMsg(ErrMsg, ToolTipIcon.Error)
                    End If
            End Select
        Catch ex As Exception
            ' The exception is neither shown nor kept; the control only learns that the order was
            ' cancelled.
            CancelCode = AxNSTOrders1.OrderCanceled(e.orderId)
        End Try
    End Sub
    ''' <summary>
    ''' Symbol and Qty go into the query string as given. DownloadString blocks until the page
    ''' answers. If it throws, HideMsg is skipped and the tray icon stays visible.
    ''' </summary>
    Public Function PlaceOrder(ByVal Symbol As String, ByVal Qty As String, ByVal Action As Integer) As String

        Dim Msg1 As String
        Msg1 = vbNewLine + " Place order for: " + Symbol + " Amount: " + Qty
        ShowPopupMsg(Msg1, ToolTipIcon.Info)
        Dim returnvalue As String
        Dim Url As String
        Url = "http://localhost/SendOrder.aspx?symbol=" + Symbol + "&Qty=" + Qty + "&Action=" + Action.ToString()
        Dim Myret As New WebClient
        returnvalue = Myret.DownloadString(Url)
        HideMsg()
        Return returnvalue
    End Function

    Private Sub AxNSTOrders1_OrderStatus(ByVal sender As Object, ByVal e As AxNSTOrdersAPI.__NSTOrders_OrderStatusEvent) Handles AxNSTOrders1.OrderStatus
    End Sub

    ''' <summary>
    ''' End stops the whole process as soon as the control unloads.
    ''' </summary>
    Private Sub AxNSTOrders1_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles AxNSTOrders1.Unload
        End
    End Sub

    Private Sub AxNSTOrders1_VerifyTicker(ByVal sender As System.Object, ByVal e As AxNSTOrdersAPI.__NSTOrders_VerifyTickerEvent) Handles AxNSTOrders1.VerifyTicker
        Dim ticker As String
        ticker = e.ticker
    End Sub

    Public Sub ShowPopupMsg(ByVal Msg As String, ByVal icon As ToolTipIcon)
        ' The icon is made visible first because a balloon only appears from a visible tray icon;
        ' the balloon asks for 5000 ms under the title TradeMsg.
        TrayIcon.Visible = True
        With TrayIcon
            .ShowBalloonTip(5000, "TradeMsg", Msg, icon)
        End With

    End Sub
    ''' <summary>
    ''' Hiding the icon also removes any balloon still showing, so the "Place order" balloon goes
    ''' away once the reply arrives.
    ''' </summary>
    Public Sub HideMsg()
        TrayIcon.Visible = False

    End Sub
End Class
End Namespace
