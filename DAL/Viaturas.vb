Public Class Viaturas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New Viaturas

    Public Shared Function GetInstance() As Viaturas
        Return Instancia
    End Function

End Class
