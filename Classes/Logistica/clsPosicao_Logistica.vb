Namespace Logistica

    Public Class clsPosicao_Logistica
    End Class

End Namespace
