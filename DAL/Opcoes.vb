''' <summary>
''' Lists every row of Opcoes, sorted by Opcao, through one shared instance.
''' </summary>
Public Class Opcoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Opcoes

    Public Shared Function GetInstance() As Opcoes
        Return Instancia
    End Function

    Public Function Lista() As List(Of Opcao)
        Return ListaDe(Of Opcao)("SELECT * FROM Opcoes ORDER BY Opcao")
    End Function

End Class
