' Wraps dalEmpresa_Servicos for records keyed by the pair Empresa and Servico; each method obtains
' the data instance and passes its arguments through unchanged.
Imports DAL
Imports Classes
Public Class bllEmpresa_Servicos

    Inherits bllBase

    ''' <summary>
    ''' Reassigned at the start of every method, so its value between calls does not matter.
    ''' </summary>
    Shared adp_aux As dalEmpresa_Servicos

    Public Shared Sub Inserir(ByVal umEmpresa_Servico As clsEmpresa_Servicos)

        adp_aux = dalEmpresa_Servicos.GetInstance
        adp_aux.Inserir(umEmpresa_Servico)

    End Sub

    Public Shared Sub Eliminar(ByVal Empresa As String, ByVal Servico As String)

        adp_aux = dalEmpresa_Servicos.GetInstance
        adp_aux.Eliminar(Empresa, Servico)

    End Sub

    Public Shared Sub Alterar(ByVal umEmpresa_Servico As clsEmpresa_Servicos)

        adp_aux = dalEmpresa_Servicos.GetInstance
        adp_aux.Alterar(umEmpresa_Servico)

    End Sub

    ''' <summary>
    ''' Filters by Empresa alone and returns every service row the data layer holds for that
    ''' company.
    ''' </summary>
    Public Shared Function Lista(ByVal Empresa As String) As List(Of clsEmpresa_Servicos)

        adp_aux = dalEmpresa_Servicos.GetInstance

        Return adp_aux.Lista(Empresa)

    End Function

    Public Shared Function Ficha(ByVal Empresa As String, ByVal Servico As String) As clsEmpresa_Servicos

        adp_aux = dalEmpresa_Servicos.GetInstance

        Return adp_aux.Ficha(Empresa, Servico)

    End Function

End Class
