Public Class PedidosExportacao
    Inherits dalBase

    Private Shared ReadOnly Instancia As New PedidosExportacao

    Public Shared Function GetInstance() As PedidosExportacao
        Return Instancia
    End Function

End Class
