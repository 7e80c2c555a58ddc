Public Class dalZona_Preco_KG
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalZona_Preco_KG

    Public Shared Function GetInstance() As dalZona_Preco_KG
        Return Instancia
    End Function

End Class
