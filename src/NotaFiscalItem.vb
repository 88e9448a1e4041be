''' <summary>
''' Holds one invoice line: quantity, unit price and unit discount, each tax amount as Double, plus
''' CFOP, barcode, returned-invoice and order-line codes as strings. Its identificador_da_nota is
''' the same field the parent NotaFiscal carries, and the tests read identificador_item_nota from
''' each item.
''' </summary>
Public Class NotaFiscalItem
    Public Property identificador_item_nota As String
    Public Property identificador_da_nota As String
    Public Property quantidade As Double
    Public Property valor_unitario As Double
    Public Property valor_desconto_unitario As Double
    Public Property valor_icms As Double
    Public Property valor_icms_sub_trib As Double
    Public Property valor_pis As Double
    Public Property valor_ipi As Double
    Public Property valor_iss As Double
    Public Property valor_cofins As Double
    Public Property valor_suframa As Double
    Public Property codigo_cfop As String
    Public Property codigo_barras_produto As String
    ''' <summary>
    ''' The three returned-invoice fields are strings, so on a line that returns nothing they are
    ''' left as Nothing.
    ''' </summary>
    Public Property serie_da_nota_devolvida As String
    Public Property modelo_da_nota_devolvida As String
    Public Property numero_da_nota_devolvida As String
    Public Property identificador_item_pedido As String
End Class
