Public Class dalZonas_Precos
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZonas_Precos

    Public Shared Function GetInstance() As dalZonas_Precos
        Return Instancia
    End Function

End Class
