Public Class NotificacaoEstado
End Class
