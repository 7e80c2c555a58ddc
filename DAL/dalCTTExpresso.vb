''' <summary>CTT Expresso accounts and centres.</summary>
Public Class dalCTTExpresso
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCTTExpresso

    Public Shared Function GetInstance() As dalCTTExpresso
        Return Instancia
    End Function

    Public Function Lista() As List(Of ContaCTTExpresso)
        Return ListaDe(Of ContaCTTExpresso)("SELECT * FROM ContasCTTExpresso ORDER BY Conta")
    End Function

    Public Function ListaCentros() As List(Of CentroCTTExpresso)
        Return ListaDe(Of CentroCTTExpresso)("SELECT * FROM CentrosCTTExpresso ORDER BY Centro")
    End Function

End Class
