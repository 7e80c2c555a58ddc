Namespace Logistica

    ''' <summary>
    ''' Reports an error for one inbound line, by line number and locator.
    ''' </summary>
    Public Class EntradaCaixaErro
        Public Property Linha As Integer
        Public Property Localizador As String
        Public Property Erro As String
    End Class

End Namespace
