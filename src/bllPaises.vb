' Forwards country catalogue calls to dalPaises, from basic maintenance to derived queries: the EU
' subset, services per country as a DataTable, countries available for a service and type, and
' country states.
Imports DAL
Imports Classes
Public Class bllPaises

    Inherits bllBase

    Shared adp_aux As dalPaises

    Public Shared Sub Inserir(ByVal umPais As clsPaises)

        adp_aux = dalPaises.GetInstance
        adp_aux.Inserir(umPais)

    End Sub

    Public Shared Sub Eliminar(ByVal Pais As String)

        adp_aux = dalPaises.GetInstance
        adp_aux.Eliminar(Pais)

    End Sub

    Public Shared Sub Alterar(ByVal umPais As clsPaises)

        adp_aux = dalPaises.GetInstance
        adp_aux.Alterar(umPais)

    End Sub

    Public Shared Function Lista() As List(Of clsPaises)

        adp_aux = dalPaises.GetInstance

        Return adp_aux.Lista

    End Function

    Public Shared Function ListaUE() As List(Of clsPaises)

        adp_aux = dalPaises.GetInstance

        Return adp_aux.ListaUE

    End Function

    Public Shared Function Ficha(ByVal Pais As String) As clsPaises

        adp_aux = dalPaises.GetInstance

        Return adp_aux.Ficha(Pais)

    End Function

    ''' <summary>
    ''' Unlike the list methods, it returns an untyped DataTable whose columns are defined by the
    ''' data layer.
    ''' </summary>
    Public Shared Function Servicos(ByVal Pais As String) As DataTable

        adp_aux = dalPaises.GetInstance

        Return adp_aux.Servicos(Pais)

    End Function

    Public Shared Function DisponiveisServico(ByVal Servico As String, ByVal Tipo As String) As List(Of clsPaises)
        Return dalPaises.GetInstance.DisponiveisServico(Servico, Tipo)
    End Function

    ''' <summary>
    ''' With Pais it returns that country's states; the overload with no argument returns the data
    ''' layer's full state list.
    ''' </summary>
    Public Shared Function Estados(Pais As String) As List(Of PaisEstado)
        Return dalPaises.GetInstance.Estados(Pais)
    End Function

    Public Shared Function Estados() As List(Of PaisEstado)
        Return dalPaises.GetInstance.Estados()
    End Function

End Class
