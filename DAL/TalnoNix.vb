Public Class TalnoNix
    Inherits dalBase

    Private Shared ReadOnly Instancia As New TalnoNix

    Public Shared Function GetInstance() As TalnoNix
        Return Instancia
    End Function

End Class
