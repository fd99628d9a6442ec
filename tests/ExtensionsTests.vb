''' <summary>
''' xUnit tests pin down the filtering and lookup functions the example calls: code filters, type
''' filters, line lookup, list matching, additional-property reads and price-table filters. Item,
''' Produto and Condicionante are small implementations of the three interfaces, each carrying a
''' Propriedades_Adicionais dictionary the tests fill, while Base_Sem_Proxy implements the base
''' interface directly. Linhas reduces every result to its line numbers so assertions compare plain
''' integer arrays, and Com_Tabela builds items holding only the two price-table entries. The last
''' test checks that filter results are worked out when enumerated, not when the call is made.
''' </summary>
Public Class Item
    Implements IMecanica_Promocao_Dinamica_Itens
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
    ''' Outside the interface, yet the additional-property and price-table tests read their data
    ''' from here.
    ''' </summary>
    Public Property Propriedades_Adicionais As New Dictionary(Of String, Object)
End Class

Public Class Produto
    Implements IMecanica_Promocao_Dinamica_Produtos
    Public Property Ordem_Prod_Serv As Integer Implements IMecanica_Promocao_Dinamica_Produtos.Ordem_Prod_Serv
    Public Property Propriedades_Adicionais As New Dictionary(Of String, Object)
End Class

Public Class Condicionante
    Implements IMecanica_Promocao_Dinamica_Produtos_Condicionantes
    Public Property Ordem_Prod_Serv As Integer Implements IMecanica_Promocao_Dinamica_Produtos_Condicionantes.Ordem_Prod_Serv
    Public Property Propriedades_Adicionais As New Dictionary(Of String, Object)
End Class

''' <summary>
''' Implements the base interface with no proxy; the tests expect a direct read from it to give the
''' default even when the key is present, while the same object behind the proxy reads normally.
''' </summary>
Public Class Base_Sem_Proxy
    Implements IMecanica_Promocao_Dinamica_Base
    Public Property Propriedades_Adicionais As New Dictionary(Of String, Object)
End Class

Public Class Extensions_Testes

    ''' <summary>
    ''' An array lets Assert.Equal compare the line numbers element by element and in order.
    ''' </summary>
    Private Shared Function Linhas(Itens As IEnumerable(Of Item)) As Integer()
        Return Itens.Select(Function(I) I.Numero_Linha).ToArray
    End Function

    ''' <summary>
    ''' Ordem_Prod_Serv, Tipo and every code stay at their defaults, so only the table entries vary
    ''' between items.
    ''' </summary>
    Private Shared Function Com_Tabela(Linha As Integer, Ordem As Integer, Nome As String) As Item
        Return New Item With {.Numero_Linha = Linha, .Propriedades_Adicionais = New Dictionary(Of String, Object) From {{"Ordem_Tabela_Preco", Ordem}, {"Nome_Tabela_Preco", Nome}}}
    End Function

    <Fact>
    Public Sub Filtros_De_Codigo_Leem_Cada_Um_O_Seu_Campo()
        ' Each field gets a distinct value 1 to 7, so a filter reading the wrong field would miss
        ' item 1.
        Dim Com_Codigos = New Item With {.Numero_Linha = 1, .Codigo_Classe = 1, .Codigo_Subclasse = 2, .Codigo_Grupo = 3, .Codigo_Familia = 4, .Codigo_Pesquisa_1 = 5, .Codigo_Pesquisa_2 = 6, .Codigo_Pesquisa_3 = 7}
        Dim Itens = {Com_Codigos, New Item With {.Numero_Linha = 2}}
        ' The delegate order follows the field order above, so Filtros(Codigo - 1) reads the field
        ' holding Codigo; e.g. Codigo 3 picks Grupos, which reads Codigo_Grupo 3.
        Dim Filtros As Func(Of IEnumerable(Of Item), Integer(), IEnumerable(Of Item))() =
            {AddressOf Classes, AddressOf Subclasses, AddressOf Grupos, AddressOf Familias, AddressOf Pesquisa1, AddressOf Pesquisa2, AddressOf Pesquisa3}
        For Codigo = 1 To 7
            Dim Filtro = Filtros(Codigo - 1)
            ' The extra 99 matches nothing, showing several codes act as "any of".
            Assert.Equal({1}, Linhas(Filtro(Itens, {Codigo, 99})))
            ' An item without a code matches 0; no code given means every item.
            Assert.Equal({2}, Linhas(Filtro(Itens, {0})))
            Assert.Equal({1, 2}, Linhas(Filtro(Itens, {})))
        Next
    End Sub

    <Fact>
    Public Sub Filtros_De_Tipo()
        Dim Itens = {New Item With {.Numero_Linha = 1, .Tipo = "S"}, New Item With {.Numero_Linha = 2, .Tipo = "L"}, New Item With {.Numero_Linha = 3, .Tipo = "V"}}
        Assert.Equal({1}, Linhas(Series(Itens)))
        Assert.Equal({2}, Linhas(Lotes(Itens)))
        Assert.Equal({3}, Linhas(Servicos(Itens)))
    End Sub

    <Fact>
    Public Sub Por_Numero_Linha_Devolve_O_Primeiro_Ou_Nothing()
        Dim Primeiro = New Item With {.Numero_Linha = 2}
        Dim Itens = {New Item With {.Numero_Linha = 1}, Primeiro, New Item With {.Numero_Linha = 2}}
        ' Assert.Same compares references, so returning the later duplicate with equal values
        ' would still fail.
        Assert.Same(Primeiro, Por_Numero_Linha(Itens, 2))
        Assert.Null(Por_Numero_Linha(Itens, 3))
        ' An empty input gives Nothing rather than throwing.
        Assert.Null(Por_Numero_Linha(New Item() {}, 1))
    End Sub

    <Fact>
    Public Sub Esta_Na_Lista_Casa_Ordem_Prod_Serv()
        Dim Itens = {New Item With {.Numero_Linha = 1, .Ordem_Prod_Serv = 10}, New Item With {.Numero_Linha = 2, .Ordem_Prod_Serv = 20}}
        Dim Produtos = {New Produto With {.Ordem_Prod_Serv = 20}}
        Dim Condicionantes = {New Condicionante With {.Ordem_Prod_Serv = 10}}
        Assert.Equal({2}, Linhas(Esta_Na_Lista(Itens, Produtos)))
        ' Products and conditioning entries are matched the same way, by Ordem_Prod_Serv alone.
        Assert.Equal({1}, Linhas(Esta_Na_Lista(Itens, Condicionantes)))
        ' The single-item overload answers with a Boolean instead of filtering.
        Assert.True(Esta_Na_Lista(Itens(1), Produtos))
        Assert.False(Esta_Na_Lista(Itens(1), Condicionantes))
        ' An empty list lets every item through, but gives False for one item.
        Assert.Equal({1, 2}, Linhas(Esta_Na_Lista(Itens, New Produto() {})))
        Assert.Equal({1, 2}, Linhas(Esta_Na_Lista(Itens, New Condicionante() {})))
        Assert.False(Esta_Na_Lista(Itens(0), New Produto() {}))
        Assert.False(Esta_Na_Lista(Itens(0), New Condicionante() {}))
    End Sub

    <Fact>
    Public Sub Propriedades_Adicionais_Le_Pelo_Nome()
        Dim Dados = New Dictionary(Of String, Object) From {{"Peso", 2.5D}}
        Assert.Equal(2.5D, Propriedades_Adicionais(Of Decimal)(New Item With {.Propriedades_Adicionais = Dados}, "Peso"))
        Assert.Equal(2.5D, Propriedades_Adicionais(Of Decimal)(New Produto With {.Propriedades_Adicionais = Dados}, "Peso"))
        Assert.Equal(2.5D, Propriedades_Adicionais(Of Decimal)(New Condicionante With {.Propriedades_Adicionais = Dados}, "Peso"))
        ' The proxy wraps a Base_Sem_Proxy holding the same data, and through it the value is
        ' found.
        Dim Proxy = New Mecanica_Promocao_Dinamica_Base_Proxy(New Base_Sem_Proxy With {.Propriedades_Adicionais = Dados})
        Assert.Equal(2.5D, Propriedades_Adicionais(Of Decimal)(Proxy, "Peso"))
    End Sub

    <Fact>
    Public Sub Propriedades_Adicionais_Padrao_E_Tipo_Exato()
        Dim Dados = New Dictionary(Of String, Object) From {{"Quantidade", 3L}}
        ' The key is present, yet a direct read from Base_Sem_Proxy yields the type's default, 0.
        Assert.Equal(0L, Propriedades_Adicionais(Of Long)(New Base_Sem_Proxy With {.Propriedades_Adicionais = Dados}, "Quantidade"))
        ' A missing key gives Nothing for a reference type rather than throwing.
        Assert.Null(Propriedades_Adicionais(Of String)(New Mecanica_Promocao_Dinamica_Base_Proxy(New Item With {.Propriedades_Adicionais = Dados}), "Nome"))
        ' The stored Long is not converted to Integer; asking for another type throws.
        Assert.Throws(Of InvalidCastException)(Function() Propriedades_Adicionais(Of Integer)(New Item With {.Propriedades_Adicionais = Dados}, "Quantidade"))
    End Sub

    <Fact>
    Public Sub Tabelas_Preco_Por_Ordem_E_Por_Nome()
        Dim Itens = {Com_Tabela(1, 1, "Varejo"), Com_Tabela(2, 2, "ATACADO")}
        Assert.Equal({2}, Linhas(Tabelas_Preco(Itens, 2)))
        ' Several names act as "any of", and the comparison ignores case.
        Assert.Equal({1, 2}, Linhas(Tabelas_Preco(Itens, "VAREJO", "atacado")))
        ' An item without Ordem_Tabela_Preco reads 0.
        Assert.Equal({3}, Linhas(Tabelas_Preco(Itens.Append(New Item With {.Numero_Linha = 3}), 0)))
        ' An item without Nome_Tabela_Preco matches no name.
        Assert.Equal({1}, Linhas(Tabelas_Preco(Itens.Append(New Item With {.Numero_Linha = 3}), "varejo")))
    End Sub

    <Fact>
    Public Sub Resultados_Sao_Preguicosos()
        Dim Itens = New List(Of Item)
        ' Every result is created while Itens is still empty.
        Dim Resultados = {Classes(Itens, 0), Series(Itens), Esta_Na_Lista(Itens, {New Produto}), Tabelas_Preco(Itens, 0), Tabelas_Preco(Itens, "")}
        ' Built to pass all five filters: its Nothing class matches code 0, its default
        ' Ordem_Prod_Serv 0 matches the default Produto, and its table order is 0.
        Dim Novo = Com_Tabela(1, 0, "")
        Novo.Tipo = "S"
        Itens.Add(Novo)
        For Each Resultado In Resultados
            ' Each result now yields exactly the item added after the calls; results fixed at call
            ' time would stay empty and fail.
            Assert.Single(Resultado)
        Next
    End Sub

End Class
