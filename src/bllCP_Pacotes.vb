' Forwards package operations keyed by Carta_Porte, Serie and Id_Pacote to dalCP_Pacotes; no
' insert method is exposed here.
Imports DAL
Imports Classes
Public Class bllCP_Pacotes
    Inherits bllBase
    Shared adp_aux As dalCP_Pacotes

    Public Shared Sub Eliminar(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Id_Pacote As Short)
        adp_aux = dalCP_Pacotes.GetInstance
        ' The fourth argument is always passed as Nothing, so callers of this wrapper cannot
        ' supply it.
        adp_aux.Eliminar(Carta_Porte, Serie, Id_Pacote, Nothing)
    End Sub

    Public Shared Sub Alterar(ByVal umCP_Pacote As clsCP_Pacotes)
        adp_aux = dalCP_Pacotes.GetInstance
        adp_aux.Alterar(umCP_Pacote)
    End Sub

    Public Shared Function Lista(ByVal Carta_Porte As Integer, ByVal Serie As String) As List(Of clsCP_Pacotes)
        adp_aux = dalCP_Pacotes.GetInstance
        Return adp_aux.Lista(Carta_Porte, Serie)
    End Function

    Public Shared Function Ficha(ByVal Carta_Porte As Integer, ByVal Serie As String, ByVal Id_Pacote As Short) As clsCP_Pacotes
        adp_aux = dalCP_Pacotes.GetInstance
        Return adp_aux.Ficha(Carta_Porte, Serie, Id_Pacote)
    End Function

End Class
