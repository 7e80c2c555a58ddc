''' <summary>
''' Shared instance, reached through GetInstance, that lists every row of the ContactoFuncoes table
''' as ContactoFuncao objects ordered by Funcao.
''' </summary>
Public Class ContactoFuncoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New ContactoFuncoes

    Public Shared Function GetInstance() As ContactoFuncoes
        Return Instancia
    End Function

    Public Function Lista() As List(Of ContactoFuncao)
        Return ListaDe(Of ContactoFuncao)("SELECT * FROM ContactoFuncoes ORDER BY Funcao")
    End Function

End Class
