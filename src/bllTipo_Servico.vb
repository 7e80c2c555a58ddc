Imports DAL
Imports System.Data.SqlClient

Public Class bllTipo_Servico
    Inherits bllBase

    Private Shared adp_aux As DAL.dalTipo_Servico

    Public Overloads Shared Sub Inserir(ByVal umTipo_Servico As Classes.clsTipo_Servico)
        adp_aux = DAL.dalTipo_Servico.GetInstance()
        adp_aux.Inserir(umTipo_Servico)
    End Sub

    Public Overloads Shared Sub Eliminar(ByVal Tipo As Char)
        adp_aux = DAL.dalTipo_Servico.GetInstance()
        adp_aux.Eliminar(Tipo)
    End Sub

    Public Overloads Shared Sub Alterar(ByVal umTipo_Servico As Classes.clsTipo_Servico)
        adp_aux = DAL.dalTipo_Servico.GetInstance()
        adp_aux.Alterar(umTipo_Servico)
    End Sub

    Public Overloads Shared Function Lista() As List(Of Classes.clsTipo_Servico)
        adp_aux = DAL.dalTipo_Servico.GetInstance()
        Return adp_aux.Lista()
    End Function

    ''' <summary>
    ''' Returns an untyped DataTable, unlike Lista, which returns clsTipo_Servico objects.
    ''' </summary>
    Public Overloads Shared Function Lista_2() As DataTable
        adp_aux = DAL.dalTipo_Servico.GetInstance()
        Return adp_aux.Lista_2()
    End Function

    Public Overloads Shared Function Ficha(ByVal Tipo As Char) As Classes.clsTipo_Servico
        adp_aux = DAL.dalTipo_Servico.GetInstance()
        Return adp_aux.Ficha(Tipo)
    End Function
End Class
