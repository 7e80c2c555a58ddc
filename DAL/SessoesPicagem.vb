Public Class SessoesPicagem
    Inherits dalBase

    Private Shared ReadOnly Instancia As New SessoesPicagem

    Public Shared Function GetInstance() As SessoesPicagem
        Return Instancia
    End Function

End Class
