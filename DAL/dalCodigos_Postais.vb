Public Class dalCodigos_Postais
    Inherits dalBase

    Private Shared ReadOnly Instancia As New dalCodigos_Postais

    Public Shared Function GetInstance() As dalCodigos_Postais
        Return Instancia
    End Function

End Class
