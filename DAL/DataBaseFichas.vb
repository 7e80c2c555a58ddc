Public Class DataBaseFichas
    Inherits dalBase

    Private Shared ReadOnly Instancia As New DataBaseFichas

    Public Shared Function GetInstance() As DataBaseFichas
        Return Instancia
    End Function

End Class
