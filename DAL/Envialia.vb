''' <summary>
''' Shared single instance that lists every ContasEnvialia row as a ContaEnvialia, ordered by Conta.
''' </summary>
Public Class Envialia
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Envialia

    Public Shared Function GetInstance() As Envialia
        Return Instancia
    End Function

    Public Function Lista() As List(Of ContaEnvialia)
        Return ListaDe(Of ContaEnvialia)("SELECT * FROM ContasEnvialia ORDER BY Conta")
    End Function

End Class
