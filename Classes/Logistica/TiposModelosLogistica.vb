Namespace Logistica

    Public Class TiposModelosLogistica
    End Class

End Namespace
