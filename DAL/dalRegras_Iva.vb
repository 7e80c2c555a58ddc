Public Class dalRegras_Iva
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalRegras_Iva

    Public Shared Function GetInstance() As dalRegras_Iva
        Return Instancia
    End Function

End Class
