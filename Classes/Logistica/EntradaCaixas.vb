Namespace Logistica

    Public Class EntradaCaixas
    End Class

End Namespace
