Namespace Logistica

    Public Class clsCaixa
    End Class

End Namespace
