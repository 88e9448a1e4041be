''' <summary>
''' Holds one order line: quantity ordered and delivered, unit price and discount, tax amounts,
''' barcode, delivery date and cancellation reason.
''' </summary>
Public Class PedidoItem
    Public Property identificador_item_pedido As String
    Public Property identificador_do_pedido As String
    Public Property quantidade As Double
    Public Property valor_desconto_unitario As Double
    ''' <summary>
    ''' Kept apart from quantidade, so the shown code computes no remaining amount.
    ''' </summary>
    Public Property quantidade_entregue As Double
    Public Property valor_unitario As Double
    Public Property valor_icms As Double
    Public Property valor_icms_sub_trib As Double
    Public Property valor_ipi As Double
    Public Property valor_iss As Double
    Public Property valor_cofins As Double
    Public Property motivo_cancelamento As String
    Public Property codigo_barras_produto As String
    Public Property data_entrega As Date
End Class
