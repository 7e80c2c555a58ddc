Public Class dalZonas_Paises
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZonas_Paises

    Public Shared Function GetInstance() As dalZonas_Paises
        Return Instancia
    End Function

End Class
