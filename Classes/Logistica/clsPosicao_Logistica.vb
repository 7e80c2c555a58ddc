Namespace Logistica

    ''' <summary>
    ''' A warehouse position code with its description.
    ''' </summary>
    Public Class clsPosicao_Logistica
        Public Property Posicao_Logistica As String
        Public Property Descricao As String
    End Class

End Namespace
