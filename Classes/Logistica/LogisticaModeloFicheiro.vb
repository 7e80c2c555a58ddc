Namespace Logistica

    Public Class LogisticaModeloFicheiro
        Public Property Modelo As Integer
        Public Property Tipo As TiposModelosLogistica
        Public Property Nome As String
        Public Property Cliente As String
        Public Property Colunas As String
    End Class

End Namespace
