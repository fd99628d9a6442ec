''' <summary>
''' Holds only Ordem_Prod_Serv, the key Esta_Na_Lista compares with each sale item's.
''' </summary>
Public Interface IMecanica_Promocao_Dinamica_Produtos
    ReadOnly Property Ordem_Prod_Serv As Integer
End Interface
