''' <summary>
''' Holds one invoice's header: branch, number, series, model, customer contact, dates, freight,
''' payment terms and notes, with its lines in itens. The tests read identificador_da_nota and itens
''' from each invoice in a posted batch.
''' </summary>
Public Class NotaFiscal
    Public Property identificador_da_nota As String
    Public Property codigo_filial As String
    Public Property numero_nota As String
    Public Property serie_nota As String
    Public Property modelo_nota As String
    Public Property email_cliente As String
    Public Property telefone_cliente As String
    Public Property chave_nfe As String
    ''' <summary>
    ''' Date is a value type, so an unset emission date is Date.MinValue rather than Nothing.
    ''' </summary>
    Public Property data_de_emissao As Date
    Public Property data_de_saida As Date
    Public Property cpf_cnpj_cliente As String
    Public Property cpf_cnpj_transp As String
    Public Property cif_fob As String
    Public Property valor_frete As Double
    Public Property condicoes_pagamento As String
    Public Property informacoes_adicionais As String
    Public Property informacoes_complementares As String
    Public Property motivo_cancelamento As String
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until a list is assigned.
    ''' </summary>
    Public Property itens As List(Of NotaFiscalItem)
End Class
