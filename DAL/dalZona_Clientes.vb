Public Class dalZona_Clientes
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZona_Clientes

    Public Shared Function GetInstance() As dalZona_Clientes
        Return Instancia
    End Function

End Class
