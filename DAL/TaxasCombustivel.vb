Public Class TaxasCombustivel
    Inherits dalBase

    Private Shared ReadOnly Instancia As New TaxasCombustivel

    Public Shared Function GetInstance() As TaxasCombustivel
        Return Instancia
    End Function

End Class
