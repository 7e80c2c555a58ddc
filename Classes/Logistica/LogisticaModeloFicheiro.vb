Namespace Logistica

    Public Class LogisticaModeloFicheiro
    End Class

End Namespace
