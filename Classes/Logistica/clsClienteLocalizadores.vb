Namespace Logistica

    Public Class clsClienteLocalizadores
    End Class

End Namespace
