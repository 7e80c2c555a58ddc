Namespace Logistica

    Public Class clsLocalizadorNCaixas
    End Class

End Namespace
