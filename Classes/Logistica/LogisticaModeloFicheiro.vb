Namespace Logistica

    ''' <summary>
    ''' A numbered file template for one kind of logistics import.
    ''' </summary>
    Public Class LogisticaModeloFicheiro
        Public Property Modelo As Integer
        Public Property Tipo As TiposModelosLogistica
        Public Property Nome As String
    End Class

End Namespace
