''' <summary>
''' Holds one order's header: branch, code, customer and representative, currency, payment terms,
''' notes and timestamps, with its lines in itens.
''' </summary>
Public Class Pedidos
    Public Property identificador_do_pedido As String
    Public Property codigo_filial As String
    Public Property codigo_pedido As String
    Public Property email_cliente As String
    Public Property telefone_cliente As String
    Public Property data_emissao As Date
    Public Property tipo_de_moeda As String
    Public Property cpf_cnpj_cliente As String
    Public Property cpf_cnpj_representante As String
    Public Property condicoes_pagamento As String
    Public Property observacoes As String
    Public Property data_hora_atualizacao As Date
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until a list is assigned.
    ''' </summary>
    Public Property itens As List(Of PedidoItem)
End Class
