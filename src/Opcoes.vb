''' <summary>
''' Lista returns DAL.Opcoes.GetInstance.Lista unchanged, without caching or filtering.
''' </summary>
Public Class Opcoes
    Inherits bllBase

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.Opcao)
        Return DAL.Opcoes.GetInstance.Lista
    End Function


End Class
