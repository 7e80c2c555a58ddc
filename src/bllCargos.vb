' Cargo records are inserted, deleted, updated, listed and fetched through DAL.dalCargos with no
' validation step, unlike Filiais. Each method reassigns the shared adp_aux from GetInstance
' before use, so no call relies on an earlier one having set it.
Imports System.Data.SqlClient

Public Class bllCargos
    Inherits bllBase

    Private Shared adp_aux As DAL.dalCargos

    'Rotinas de manipulação dos dados do Cargo
    '***********************************************
    Public Shared Sub Inserir(ByVal umCargo As Classes.clsCargos)
        adp_aux = DAL.dalCargos.GetInstance
        adp_aux.Inserir(umCargo)
    End Sub

    ''' <summary>
    ''' Eliminar passes the key straight through, without an existence check.
    ''' </summary>
    Public Shared Sub Eliminar(ByVal Cargo As String)
        adp_aux = DAL.dalCargos.GetInstance
        adp_aux.Eliminar(Cargo)
    End Sub

    Public Shared Sub Alterar(ByVal umCargo As Classes.clsCargos)
        adp_aux = DAL.dalCargos.GetInstance
        adp_aux.Alterar(umCargo)
    End Sub

    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.clsCargos)
        adp_aux = DAL.dalCargos.GetInstance
        Return adp_aux.Lista()
    End Function

    Public Shared Function Ficha(ByVal Cargo As String) As Classes.clsCargos
        adp_aux = DAL.dalCargos.GetInstance
        Return adp_aux.Ficha(Cargo)
    End Function
End Class
