''' <summary>
''' Same shape as the product interface; Esta_Na_Lista matches it by Ordem_Prod_Serv.
''' </summary>
Public Interface IMecanica_Promocao_Dinamica_Produtos_Condicionantes
    ReadOnly Property Ordem_Prod_Serv As Integer
End Interface
