' Logistic positions go from callers through Valida into DAL.Logistica.dalPosicoes_Logisticas for
' insert and update, while delete, list and single-record lookup delegate directly. Every method
' reassigns the shared adp_aux from GetInstance, so the order of calls does not matter.
Imports System.Data.SqlClient

Namespace Logistica
Public Class bllPosicoes_Logisticas
    Inherits bllBase

    Private Shared adp_aux As DAL.Logistica.dalPosicoes_Logisticas

    'Validações dos dados dos Posições_Logisticas
    '********************************************
    Public Shared Function Valida(ByVal umPosicao_Logistica As Classes.Logistica.clsPosicao_Logistica) As Boolean
        ' No check appends to erro, so the throw below is never reached and any argument, Nothing
        ' included, is accepted.
        Dim erro As String = ""

        If erro <> "" Then
            Throw New Exception(erro)
        End If

        Return True
    End Function

    'Rotinas de manipulação dos dados dos Posições_Logisticas
    '*******************************************************
    Public Shared Sub Inserir(ByVal umPosicao_Logistica As Classes.Logistica.clsPosicao_Logistica)
        ' Valida either returns True or throws, so this If never meets a False result and only the
        ' exception path stops the insert.
        If Valida(umPosicao_Logistica) Then
            adp_aux = DAL.Logistica.dalPosicoes_Logisticas.GetInstance
            adp_aux.Inserir(umPosicao_Logistica)
        End If
    End Sub

    ''' <summary>
    ''' Deletion takes only the key string and skips Valida.
    ''' </summary>
    Public Shared Sub Eliminar(ByVal Posicao_Logistica As String)
        adp_aux = DAL.Logistica.dalPosicoes_Logisticas.GetInstance
        adp_aux.Eliminar(Posicao_Logistica)
    End Sub

    Public Shared Sub Alterar(ByVal umPosicao_Logistica As Classes.Logistica.clsPosicao_Logistica)
        If Valida(umPosicao_Logistica) Then
            adp_aux = DAL.Logistica.dalPosicoes_Logisticas.GetInstance
            adp_aux.Alterar(umPosicao_Logistica)
        End If
    End Sub

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.Logistica.clsPosicao_Logistica)
        adp_aux = DAL.Logistica.dalPosicoes_Logisticas.GetInstance
        Return adp_aux.Lista()
    End Function

    ''' <summary>
    ''' Ficha returns whatever the data layer yields for the key, and this method adds no not-found
    ''' handling.
    ''' </summary>
    Public Shared Function Ficha(ByVal Posicao_Logistica As String) As Classes.Logistica.clsPosicao_Logistica
        adp_aux = DAL.Logistica.dalPosicoes_Logisticas.GetInstance
        Return adp_aux.Ficha(Posicao_Logistica)
    End Function

End Class
End Namespace
