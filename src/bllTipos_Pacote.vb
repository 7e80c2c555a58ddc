' Forwards package-type operations to the object returned by DAL.dalTipos_Pacote.GetInstance with
' no validation of its own, storing that object in the shared adp_aux field at the start of each
' call. Package types are keyed by a string code, which deletion and single lookup both use.
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports DAL

Public Class bllTipos_Pacote
    Inherits bllBase

    Private Shared adp_aux As DAL.dalTipos_Pacote

    Public Overloads Shared Sub Inserir(ByVal umTipo_Pacote As Classes.clsTipos_Pacote)
        adp_aux = DAL.dalTipos_Pacote.GetInstance()
        adp_aux.Inserir(umTipo_Pacote)
    End Sub

    Public Overloads Shared Sub Eliminar(ByVal Pacote As String)
        adp_aux = DAL.dalTipos_Pacote.GetInstance()
        adp_aux.Eliminar(Pacote)
    End Sub

    Public Overloads Shared Sub Alterar(ByVal umTipo_Pacote As Classes.clsTipos_Pacote)
        adp_aux = DAL.dalTipos_Pacote.GetInstance()
        adp_aux.Alterar(umTipo_Pacote)
    End Sub

    Public Overloads Shared Function Lista() As List(Of Classes.clsTipos_Pacote)
        adp_aux = DAL.dalTipos_Pacote.GetInstance()
        Return adp_aux.Lista()
    End Function

    ''' <summary>
    ''' Returns a raw DataTable, whereas Lista returns typed clsTipos_Pacote objects.
    ''' </summary>
    Public Overloads Shared Function Lista_2() As DataTable
        adp_aux = DAL.dalTipos_Pacote.GetInstance()
        Return adp_aux.Lista_2()
    End Function
    Public Overloads Shared Function Ficha(ByVal Pacote As String) As Classes.clsTipos_Pacote
        adp_aux = DAL.dalTipos_Pacote.GetInstance()
        Return adp_aux.Ficha(Pacote)
    End Function

End Class
