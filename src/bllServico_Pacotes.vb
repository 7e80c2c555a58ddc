' Passes each service-to-package link operation straight to the object returned by
' DAL.dalServico_Pacotes.GetInstance, with no checks or transformation of its own. Each method
' first stores that object in the shared adp_aux field, then calls the data-layer method of the
' same name, so results and exceptions reach the caller unchanged.
Imports DAL
Imports System.Data.SqlClient

Public Class bllServico_Pacotes
    Inherits bllBase

    ''' <summary>
    ''' Shared by every method and reassigned at the start of each one, so it only holds the latest
    ''' GetInstance result; no method reads it before assigning it.
    ''' </summary>
    Private Shared adp_aux As DAL.dalServico_Pacotes

    Public Overloads Shared Sub Inserir(ByVal umServico_Pacote As Classes.clsServico_Pacotes)
        adp_aux = DAL.dalServico_Pacotes.GetInstance()
        adp_aux.Inserir(umServico_Pacote)
    End Sub

    ''' <summary>
    ''' A link is identified by the pair of service and package codes, the same pair Ficha takes.
    ''' </summary>
    Public Overloads Shared Sub Eliminar(ByVal Servico As String, ByVal Pacotes As String)
        adp_aux = DAL.dalServico_Pacotes.GetInstance()
        adp_aux.Eliminar(Servico, Pacotes)
    End Sub

    Public Overloads Shared Sub Alterar(ByVal umServico_Pacote As Classes.clsServico_Pacotes)
        adp_aux = DAL.dalServico_Pacotes.GetInstance()
        adp_aux.Alterar(umServico_Pacote)
    End Sub
    Public Overloads Shared Function Lista() As List(Of Classes.clsServico_Pacotes)
        adp_aux = DAL.dalServico_Pacotes.GetInstance()
        Return adp_aux.Lista()
    End Function

    Public Overloads Shared Function ListaCompleta(ByVal Servico As String) As List(Of Classes.clsServico_Pacotes)
        adp_aux = DAL.dalServico_Pacotes.GetInstance()
        Return adp_aux.ListaCompleta(Servico)
    End Function

    Public Overloads Shared Function Ficha(ByVal Servico As String, Pacotes As String) As Classes.clsServico_Pacotes
        adp_aux = DAL.dalServico_Pacotes.GetInstance()
        Return adp_aux.Ficha(Servico, Pacotes)

    End Function
End Class
