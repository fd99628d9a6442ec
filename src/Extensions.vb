''' <summary>
''' Filters sequences of promotion items by category code, item type, product-list membership and
''' price table, and reads named extra values from objects by reflection. Most code filters share
''' one rule: an empty code list returns the input unchanged, and otherwise only items whose code is
''' among the given ones are kept. Tabelas_Preco builds on the item overload of
''' Propriedades_Adicionais, reading Ordem_Tabela_Preco or Nome_Tabela_Preco from each item's
''' extra-values dictionary. The filters return deferred LINQ queries, so they can be chained and
''' run only when enumerated.
''' </summary>
Public Module Extensions

    ''' <summary>
    ''' A null class code is read as 0 by GetValueOrDefault, so Classes(I, 0) keeps the items that
    ''' have no class, while Classes(I, 5) drops them.
    ''' </summary>
    Public Function Classes(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Codigos As Integer()) As IEnumerable(Of T)
        ' No codes means no restriction, not an empty result.
        If Not Codigos.Any Then Return Itens
        Return (From I In Itens Where Codigos.Contains(I.Codigo_Classe.GetValueOrDefault))
    End Function

    Public Function Subclasses(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Codigos As Integer()) As IEnumerable(Of T)
        If Not Codigos.Any Then Return Itens
        Return (From I In Itens Where Codigos.Contains(I.Codigo_Subclasse.GetValueOrDefault))
    End Function

    Public Function Grupos(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Codigos As Integer()) As IEnumerable(Of T)
        If Not Codigos.Any Then Return Itens
        Return (From I In Itens Where Codigos.Contains(I.Codigo_Grupo.GetValueOrDefault))
    End Function

    Public Function Familias(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Codigos As Integer()) As IEnumerable(Of T)
        If Not Codigos.Any Then Return Itens
        Return (From I In Itens Where Codigos.Contains(I.Codigo_Familia.GetValueOrDefault))
    End Function

    ''' <summary>
    ''' The three search-code filters follow the same rule as Classes, each on its own code field.
    ''' </summary>
    Public Function Pesquisa1(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Codigos As Integer()) As IEnumerable(Of T)
        If Not Codigos.Any Then Return Itens
        Return (From I In Itens Where Codigos.Contains(I.Codigo_Pesquisa_1.GetValueOrDefault))
    End Function

    Public Function Pesquisa2(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Codigos As Integer()) As IEnumerable(Of T)
        If Not Codigos.Any Then Return Itens
        Return (From I In Itens Where Codigos.Contains(I.Codigo_Pesquisa_2.GetValueOrDefault))
    End Function

    Public Function Pesquisa3(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Codigos As Integer()) As IEnumerable(Of T)
        If Not Codigos.Any Then Return Itens
        Return (From I In Itens Where Codigos.Contains(I.Codigo_Pesquisa_3.GetValueOrDefault))
    End Function

    ''' <summary>
    ''' Unlike the code filters, the type filters have no pass-through case: only items whose Tipo
    ''' equals the given letter are kept.
    ''' </summary>
    Public Function Series(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T)) As IEnumerable(Of T)
        Return Itens.Where(Function(x) x.Tipo = "S")
    End Function

    Public Function Lotes(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T)) As IEnumerable(Of T)
        Return Itens.Where(Function(x) x.Tipo = "L")
    End Function

    Public Function Servicos(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T)) As IEnumerable(Of T)
        Return Itens.Where(Function(x) x.Tipo = "V")
    End Function

    ''' <summary>
    ''' Returns Nothing, the default of T, both for an empty sequence and when no line matches; if
    ''' several items share a line number, the first one wins.
    ''' </summary>
    Public Function Por_Numero_Linha(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), Numero_Linha As Integer) As T
        ' This check enumerates the source once before FirstOrDefault enumerates it again.
        If Not Itens.Any Then Return Nothing
        Return Itens.FirstOrDefault(Function(I) I.Numero_Linha = Numero_Linha)
    End Function

    ''' <summary>
    ''' An empty list leaves Itens unfiltered, whereas the single-item overloads below return False
    ''' for an empty list.
    ''' </summary>
    Public Function Esta_Na_Lista(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), Lista As IEnumerable(Of IMecanica_Promocao_Dinamica_Produtos_Condicionantes)) As IEnumerable(Of T)
        If Not Lista.Any Then Return Itens
        ' The orders are copied into an array once, so Lista is not enumerated again for each item
        ' tested.
        Dim Ordens = Lista.Select(Function(x) x.Ordem_Prod_Serv).ToArray
        Return (From I In Itens Where Ordens.Contains(I.Ordem_Prod_Serv))
    End Function

    Public Function Esta_Na_Lista(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), Lista As IEnumerable(Of IMecanica_Promocao_Dinamica_Produtos)) As IEnumerable(Of T)
        If Not Lista.Any Then Return Itens
        Dim Ordens = Lista.Select(Function(x) x.Ordem_Prod_Serv).ToArray
        Return (From I In Itens Where Ordens.Contains(I.Ordem_Prod_Serv))
    End Function

    ''' <summary>
    ''' Reports whether this item's Ordem_Prod_Serv appears in the list; an empty list gives False.
    ''' </summary>
    Public Function Esta_Na_Lista(Of T As IMecanica_Promocao_Dinamica_Itens)(Item As T, Lista As IEnumerable(Of IMecanica_Promocao_Dinamica_Produtos_Condicionantes)) As Boolean
        Return Lista.Any(Function(x) x.Ordem_Prod_Serv = Item.Ordem_Prod_Serv)
    End Function

    Public Function Esta_Na_Lista(Of T As IMecanica_Promocao_Dinamica_Itens)(Item As T, Lista As IEnumerable(Of IMecanica_Promocao_Dinamica_Produtos)) As Boolean
        Return Lista.Any(Function(x) x.Ordem_Prod_Serv = Item.Ordem_Prod_Serv)
    End Function

    ''' <summary>
    ''' Values are read only when Item is a Mecanica_Promocao_Dinamica_Base_Proxy, and then from its
    ''' Inner object; any other object yields the default of T.
    ''' </summary>
    Public Function Propriedades_Adicionais(Of T)(Item As IMecanica_Promocao_Dinamica_Base, Nome As String) As T
        Dim ProxyObject = TryCast(Item, Mecanica_Promocao_Dinamica_Base_Proxy)
        If ProxyObject IsNot Nothing Then
            Dim CompNode = ProxyObject.Inner
            ' The property is looked up by name at run time, so any inner type with a public
            ' Propriedades_Adicionais property works, and a type without one yields the default of
            ' T.
            Dim Prop = CompNode.[GetType]().GetProperty("Propriedades_Adicionais")
            Dim Ad_Dict As Object = Nothing
            If Prop IsNot Nothing Then Ad_Dict = Prop.GetValue(CompNode)
            ' The value is used only if it is an IDictionary(Of String, Object); any other type is
            ' ignored.
            If Ad_Dict IsNot Nothing AndAlso TypeOf Ad_Dict Is IDictionary(Of String, Object) Then
                Dim DictObj = DirectCast(Ad_Dict, IDictionary(Of String, Object))
                ' DirectCast needs the stored object to match T exactly: a boxed Long read as
                ' Integer throws InvalidCastException, and a stored Nothing gives the default of
                ' T.
                If DictObj.ContainsKey(Nome) Then Return DirectCast(DictObj(Nome), T)
            End If
        End If
        ' A missing key, property or dictionary all end here, giving 0 for Integer and Nothing for
        ' String.
        Return Nothing
    End Function

    Public Function Propriedades_Adicionais(Of T)(Item As IMecanica_Promocao_Dinamica_Produtos_Condicionantes, Nome As String) As T
        Dim Prop = Item.[GetType]().GetProperty("Propriedades_Adicionais")
        Dim Ad_Dict As Object = Nothing
        If Prop IsNot Nothing Then Ad_Dict = Prop.GetValue(Item)
        If Ad_Dict IsNot Nothing AndAlso TypeOf Ad_Dict Is IDictionary(Of String, Object) Then
            Dim DictObj = DirectCast(Ad_Dict, IDictionary(Of String, Object))
            If DictObj.ContainsKey(Nome) Then Return DirectCast(DictObj(Nome), T)
        End If
        Return Nothing
    End Function

    Public Function Propriedades_Adicionais(Of T)(Item As IMecanica_Promocao_Dinamica_Produtos, Nome As String) As T
        Dim Prop = Item.[GetType]().GetProperty("Propriedades_Adicionais")
        Dim Ad_Dict As Object = Nothing
        If Prop IsNot Nothing Then Ad_Dict = Prop.GetValue(Item)
        If Ad_Dict IsNot Nothing AndAlso TypeOf Ad_Dict Is IDictionary(Of String, Object) Then
            Dim DictObj = DirectCast(Ad_Dict, IDictionary(Of String, Object))
            If DictObj.ContainsKey(Nome) Then Return DirectCast(DictObj(Nome), T)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Tabelas_Preco calls this item overload for each item it tests.
    ''' </summary>
    Public Function Propriedades_Adicionais(Of T)(Item As IMecanica_Promocao_Dinamica_Itens, Nome As String) As T
        Dim Prop = Item.[GetType]().GetProperty("Propriedades_Adicionais")
        Dim Ad_Dict As Object = Nothing
        If Prop IsNot Nothing Then Ad_Dict = Prop.GetValue(Item)
        If Ad_Dict IsNot Nothing AndAlso TypeOf Ad_Dict Is IDictionary(Of String, Object) Then
            Dim DictObj = DirectCast(Ad_Dict, IDictionary(Of String, Object))
            If DictObj.ContainsKey(Nome) Then Return DirectCast(DictObj(Nome), T)
        End If
        Return Nothing
    End Function

    Public Function Tabelas_Preco(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Ordens As Integer()) As IEnumerable(Of T)
        If Not Ordens.Any Then Return Itens
        ' An item without Ordem_Tabela_Preco reads as 0, so Tabelas_Preco(I, 0) keeps such items,
        ' and Tabelas_Preco(I, 3) keeps only items whose stored order is 3.
        Return (From I In Itens Where Ordens.Contains(Propriedades_Adicionais(Of Integer)(I, "Ordem_Tabela_Preco")))
    End Function

    Public Function Tabelas_Preco(Of T As IMecanica_Promocao_Dinamica_Itens)(Itens As IEnumerable(Of T), ParamArray Nomes As String()) As IEnumerable(Of T)
        ' With no names, every item is kept.
        If Not Nomes.Any Then Return Itens
        ' Names are compared in upper case with the invariant culture, so "varejo" and
        ' "VAREJO" match. An item without a name matches none.
        Return (From I In Itens Where Nomes.Select(Function(N) N.ToUpperInvariant()).Contains(Propriedades_Adicionais(Of String)(I, "Nome_Tabela_Preco")?.ToUpperInvariant()))
    End Function

End Module
