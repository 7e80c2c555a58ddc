''' <summary>
''' Reads accounts keyed by Conta through the dalBase helpers: Ficha returns one account, or Nothing
''' when the key is absent, and Lista returns all of them ordered by Conta.
''' </summary>
Public Class TalnoNix
    Inherits dalBase

    Private Shared ReadOnly Instancia As New TalnoNix

    Public Shared Function GetInstance() As TalnoNix
        Return Instancia
    End Function

    Public Function Ficha(Conta As String) As ContaTalnoNix
        Return FichaDe(Of ContaTalnoNix)("SELECT * FROM ContasTalnoNix WHERE Conta = @Conta", "Conta", Conta)
    End Function

    Public Function Lista() As List(Of ContaTalnoNix)
        Return ListaDe(Of ContaTalnoNix)("SELECT * FROM ContasTalnoNix ORDER BY Conta")
    End Function

End Class
