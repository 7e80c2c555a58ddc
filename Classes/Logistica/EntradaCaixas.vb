Namespace Logistica

    ''' <summary>
    ''' One inbound packing list with its operator; Caixas starts as an empty list, so items can be
    ''' added at once.
    ''' </summary>
    Public Class EntradaCaixas
        Public Property PackingList As String
        Public Property Operador As String
        Public Property Caixas As New List(Of EntradaCaixa)
    End Class

End Namespace
