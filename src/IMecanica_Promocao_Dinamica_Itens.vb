''' <summary>
''' Read-only view of a sale line that the filters work on: its line number, product order, type
''' code, and seven optional codes, which the code filters treat as 0 when Nothing.
''' </summary>
Public Interface IMecanica_Promocao_Dinamica_Itens
    ReadOnly Property Numero_Linha As Integer
    ReadOnly Property Ordem_Prod_Serv As Integer
    ''' <summary>"S" series, "L" lot, "V" service.</summary>
    ReadOnly Property Tipo As String
    ReadOnly Property Codigo_Classe As Integer?
    ReadOnly Property Codigo_Subclasse As Integer?
    ReadOnly Property Codigo_Grupo As Integer?
    ReadOnly Property Codigo_Familia As Integer?
    ReadOnly Property Codigo_Pesquisa_1 As Integer?
    ReadOnly Property Codigo_Pesquisa_2 As Integer?
    ReadOnly Property Codigo_Pesquisa_3 As Integer?
End Interface
