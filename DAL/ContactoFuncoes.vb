Public Class ContactoFuncoes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New ContactoFuncoes

    Public Shared Function GetInstance() As ContactoFuncoes
        Return Instancia
    End Function

End Class
