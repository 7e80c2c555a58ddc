Namespace Logistica

    Public Class EntradaCaixaErro
    End Class

End Namespace
