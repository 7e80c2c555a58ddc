''' <summary>CTT Expresso accounts and centres.</summary>
Public Class dalCTTExpresso
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCTTExpresso

    ''' <summary>
    ''' Every call returns the same instance, created once in Instancia.
    ''' </summary>
    Public Shared Function GetInstance() As dalCTTExpresso
        Return Instancia
    End Function

    ''' <summary>
    ''' One account, looked up by its Conta code.
    ''' </summary>
    Public Function Ficha(Conta As String) As ContaCTTExpresso
        Return FichaDe(Of ContaCTTExpresso)("SELECT * FROM ContasCTTExpresso WHERE Conta = @Conta", "Conta", Conta)
    End Function

    ''' <summary>
    ''' One centre, looked up by its Centro code.
    ''' </summary>
    Public Function FichaCentro(Centro As String) As CentroCTTExpresso
        Return FichaDe(Of CentroCTTExpresso)("SELECT * FROM CentrosCTTExpresso WHERE Centro = @Centro", "Centro", Centro)
    End Function

End Class
