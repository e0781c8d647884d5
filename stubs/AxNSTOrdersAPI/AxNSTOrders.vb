' Stand-in for the wrapper assembly of the trading platform's orders ActiveX control. It has the
' members that the order bridge uses: the control's eight events and the two order reports, which
' print the report on standard output.
Imports System.ComponentModel

Public Class __NSTOrders_CancelOrderEvent
    Public orderId As Integer
End Class

Public Class __NSTOrders_LogonEvent
End Class

Public Class __NSTOrders_ModifyOrderEvent
End Class

Public Class __NSTOrders_NewOrderEvent
    Public orderId As Integer
    Public ticker As String
    Public shares As Integer
    Public action As Integer
    Public orderType As Integer
End Class

Public Class __NSTOrders_OrderStatusEvent
End Class

Public Class __NSTOrders_VerifyTickerEvent
    Public ticker As String
End Class

Public Class AxNSTOrders
    Inherits Control
    Implements ISupportInitialize

    Public Event CancelOrder(ByVal sender As Object, ByVal e As __NSTOrders_CancelOrderEvent)
    Public Event Logoff As EventHandler
    Public Event Logon(ByVal sender As Object, ByVal e As __NSTOrders_LogonEvent)
    Public Event ModifyOrder(ByVal sender As Object, ByVal e As __NSTOrders_ModifyOrderEvent)
    Public Event NewOrder(ByVal sender As Object, ByVal e As __NSTOrders_NewOrderEvent)
    Public Event OrderStatus(ByVal sender As Object, ByVal e As __NSTOrders_OrderStatusEvent)
    Public Event Unload As EventHandler
    Public Event VerifyTicker(ByVal sender As Object, ByVal e As __NSTOrders_VerifyTickerEvent)

    Public Property OcxState As AxHost.State

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

    ''' <summary>
    ''' Writes the report to standard output and returns a fixed 0 for both reports, whereas the
    ''' generated wrapper hands each call to the platform's ActiveX control and returns that
    ''' control's result.
    ''' </summary>
    Public Function OrderFilled(ByVal orderId As Integer, ByVal shares As Integer, ByVal price As Double) As Integer
        Console.WriteLine("FILLED|" & orderId & "|" & shares & "|" & price.ToString(Globalization.CultureInfo.InvariantCulture))
        Return 0
    End Function

    Public Function OrderCanceled(ByVal orderId As Integer) As Integer
        Console.WriteLine("CANCELED|" & orderId)
        Return 0
    End Function
End Class
