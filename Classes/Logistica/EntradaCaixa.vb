Namespace Logistica

    Public Class EntradaCaixa
    End Class

End Namespace
