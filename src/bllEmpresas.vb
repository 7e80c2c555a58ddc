' Exposes company records from dalEmpresas, mostly as direct pass-through calls. The one derived
' result is ListaAtivasTodas, which builds on ListaAtivas and puts an "all" entry at the front for
' selection lists.
Imports DAL
Imports Classes
Public Class bllEmpresas

    Inherits bllBase

    Shared adp_aux As dalEmpresas

    Public Shared Sub Inserir(ByVal umEmpresa As clsEmpresas)

        adp_aux = dalEmpresas.GetInstance
        adp_aux.Inserir(umEmpresa)

    End Sub

    Public Shared Sub Eliminar(ByVal Empresa As String)

        adp_aux = dalEmpresas.GetInstance
        adp_aux.Eliminar(Empresa)

    End Sub

    Public Shared Sub Alterar(ByVal umEmpresa As clsEmpresas)

        adp_aux = dalEmpresas.GetInstance
        adp_aux.Alterar(umEmpresa)

    End Sub

    Public Shared Function Lista() As List(Of clsEmpresas)

        adp_aux = dalEmpresas.GetInstance

        Return adp_aux.Lista

    End Function

    ''' <summary>
    ''' ListaAtivas and ListaEmpresasAtivas call two distinct data methods, so any difference
    ''' between their results comes from dalEmpresas.
    ''' </summary>
    Public Shared Function ListaAtivas() As List(Of clsEmpresas)

        adp_aux = dalEmpresas.GetInstance

        Return adp_aux.ListaAtivas

    End Function

    Public Shared Function ListaEmpresasAtivas() As List(Of clsEmpresas)

        adp_aux = dalEmpresas.GetInstance

        Return adp_aux.ListaEmpresasAtivas

    End Function

    Public Shared Function ListaAtivasTodas() As List(Of clsEmpresas)

        ' Reuses ListaAtivas and returns Nothing unchanged if the data layer gave Nothing.
        ' Otherwise it inserts an item with an empty Empresa code and the name "Todas" at index 0,
        ' so 3 active companies come back as 4 entries with "Todas" first.
        Dim Resultado = ListaAtivas()
        If Resultado IsNot Nothing Then Resultado.Insert(0, New clsEmpresas With {.Empresa = "", .Nome = "Todas"})
        Return Resultado
    End Function

    Public Shared Function Ficha(ByVal Empresa As String) As clsEmpresas

        adp_aux = dalEmpresas.GetInstance

        Return adp_aux.Ficha(Empresa)

    End Function

    Public Shared Function getEmpresaServicosSeguimento(ByVal Empresa As String) As List(Of Classes.clsSimples)

        Return dalEmpresas.GetInstance.getEmpresaServicosSeguimento(Empresa)

    End Function

End Class
