''' <summary>
''' The caller's part: its own item and product classes, a few sale items, and one call of each
''' job of Extensions, printing what it returns (line numbers for lists of items).
''' </summary>
Public Class Item_Venda
    Implements IMecanica_Promocao_Dinamica_Itens
    ''' <summary>
    ''' Linhas prints this number to identify each item in a result.
    ''' </summary>
    Public Property Numero_Linha As Integer Implements IMecanica_Promocao_Dinamica_Itens.Numero_Linha
    Public Property Ordem_Prod_Serv As Integer Implements IMecanica_Promocao_Dinamica_Itens.Ordem_Prod_Serv
    Public Property Tipo As String Implements IMecanica_Promocao_Dinamica_Itens.Tipo
    Public Property Codigo_Classe As Integer? Implements IMecanica_Promocao_Dinamica_Itens.Codigo_Classe
    Public Property Codigo_Subclasse As Integer? Implements IMecanica_Promocao_Dinamica_Itens.Codigo_Subclasse
    Public Property Codigo_Grupo As Integer? Implements IMecanica_Promocao_Dinamica_Itens.Codigo_Grupo
    Public Property Codigo_Familia As Integer? Implements IMecanica_Promocao_Dinamica_Itens.Codigo_Familia
    Public Property Codigo_Pesquisa_1 As Integer? Implements IMecanica_Promocao_Dinamica_Itens.Codigo_Pesquisa_1
    Public Property Codigo_Pesquisa_2 As Integer? Implements IMecanica_Promocao_Dinamica_Itens.Codigo_Pesquisa_2
    Public Property Codigo_Pesquisa_3 As Integer? Implements IMecanica_Promocao_Dinamica_Itens.Codigo_Pesquisa_3
    ''' <summary>
    ''' Outside the interface; Novo_Item fills it with the Ordem_Tabela_Preco and Nome_Tabela_Preco
    ''' entries that the Tabelas_Preco calls filter on.
    ''' </summary>
    Public Property Propriedades_Adicionais As New Dictionary(Of String, Object)
End Class

Public Class Produto_Promocao
    Implements IMecanica_Promocao_Dinamica_Produtos
    Public Property Ordem_Prod_Serv As Integer Implements IMecanica_Promocao_Dinamica_Produtos.Ordem_Prod_Serv
    Public Property Propriedades_Adicionais As New Dictionary(Of String, Object)
End Class

Module Program

    ''' <summary>
    ''' Keeps the price-table order and name in the dictionary rather than in typed properties, and
    ''' leaves every code but Codigo_Classe as Nothing.
    ''' </summary>
    Function Novo_Item(Linha As Integer, Ordem As Integer, Tipo As String, Classe As Integer?, Tabela As Integer, Nome_Tabela As String) As Item_Venda
        Return New Item_Venda With {.Numero_Linha = Linha, .Ordem_Prod_Serv = Ordem, .Tipo = Tipo, .Codigo_Classe = Classe,
            .Propriedades_Adicionais = New Dictionary(Of String, Object) From {{"Ordem_Tabela_Preco", Tabela}, {"Nome_Tabela_Preco", Nome_Tabela}}}
    End Function

    ''' <summary>
    ''' Formats line numbers in result order, e.g. items 1 and 3 give "[1, 3]" and no items give
    ''' "[]".
    ''' </summary>
    Function Linhas(Itens As IEnumerable(Of Item_Venda)) As String
        Return "[" & String.Join(", ", Itens.Select(Function(I) I.Numero_Linha)) & "]"
    End Function

    Sub Main()
        ' One item per Tipo; item 3 has no class, and its table name differs from item 1's only in
        ' case.
        Dim Itens = {Novo_Item(1, 100, "S", 10, 1, "Varejo"), Novo_Item(2, 200, "L", 20, 2, "Atacado"), Novo_Item(3, 300, "V", Nothing, 1, "VAREJO")}
        Dim Produtos = {New Produto_Promocao With {.Ordem_Prod_Serv = 200, .Propriedades_Adicionais = New Dictionary(Of String, Object) From {{"Desconto", 5D}}}}

        ' Only item 1 has class 10; item 3's Nothing class does not match it, so this prints [1].
        Console.WriteLine("Classes(10): " & Linhas(Classes(Itens, 10)))
        Console.WriteLine("Series: " & Linhas(Series(Itens)) & ", Lotes: " & Linhas(Lotes(Itens)) & ", Servicos: " & Linhas(Servicos(Itens)))
        Console.WriteLine("Por_Numero_Linha(2): Ordem_Prod_Serv " & Por_Numero_Linha(Itens, 2).Ordem_Prod_Serv)
        Console.WriteLine("Esta_Na_Lista(Produtos): " & Linhas(Esta_Na_Lista(Itens, Produtos)))
        ' 5D is a Decimal, so reading it as Decimal matches the stored type exactly.
        Console.WriteLine("Propriedades_Adicionais(Desconto) of the product: " & Propriedades_Adicionais(Of Decimal)(Produtos(0), "Desconto"))
        ' Wraps item 2; the read below prints its Nome_Tabela_Preco, Atacado.
        Dim Base = New Mecanica_Promocao_Dinamica_Base_Proxy(Itens(1))
        Console.WriteLine("Propriedades_Adicionais(Nome_Tabela_Preco) through the proxy: " & Propriedades_Adicionais(Of String)(Base, "Nome_Tabela_Preco"))
        ' Order 1 keeps items 1 and 3; the name comparison ignores case, so "varejo" also keeps
        ' both, giving [1, 3] twice.
        Console.WriteLine("Tabelas_Preco(1): " & Linhas(Tabelas_Preco(Itens, 1)) & ", Tabelas_Preco(""varejo""): " & Linhas(Tabelas_Preco(Itens, "varejo")))
    End Sub

End Module
