''' <summary>
''' Wraps the caller's own object as an IMecanica_Promocao_Dinamica_Base, so that
''' Propriedades_Adicionais reads the additional properties from it.
''' </summary>
Public Class Mecanica_Promocao_Dinamica_Base_Proxy
    Implements IMecanica_Promocao_Dinamica_Base

    Public ReadOnly Property Inner As Object

    Public Sub New(Inner As Object)
        Me.Inner = Inner
    End Sub

End Class
