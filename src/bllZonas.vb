' Pass-through business classes for zones, zone-country links, zone prices, per-kilogram zone
' prices, zone clients and a paged generic list. Each method fetches its data-layer instance and
' passes the arguments on unchanged. None of these classes validates input, so any check must
' happen in the caller or in the data layer. Records are addressed by composite keys whose parts
' are passed as separate strings and numbers.
Imports DAL
Imports Classes

Public Class bllZonas
    Inherits bllBase

    ''' <summary>
    ''' Overwritten by every method that uses it, so it holds only the last fetched instance;
    ''' Pesquisa and getTiposZona fetch the instance directly instead.
    ''' </summary>
    Shared adp_aux As DAL.dalZonas

    ''' <summary>
    ''' Unlike Zonas.Inserir, no field is checked first, so an incomplete record is passed as is.
    ''' </summary>
    Public Shared Sub Inserir(ByVal umZona As Classes.clsZonas)
        adp_aux = DAL.dalZonas.GetInstance
        adp_aux.Inserir(umZona)
    End Sub

    Public Shared Sub Eliminar(ByVal Zona As String)
        adp_aux = DAL.dalZonas.GetInstance
        adp_aux.Eliminar(Zona)
    End Sub

    Public Shared Sub Alterar(ByVal umZona As Classes.clsZonas)
        adp_aux = DAL.dalZonas.GetInstance
        adp_aux.Alterar(umZona)
    End Sub

    Public Shared Function Lista() As List(Of Classes.clsZonas)
        adp_aux = DAL.dalZonas.GetInstance
        Return adp_aux.Lista()

    End Function

    Public Shared Function Ficha(ByVal Zona As String) As Classes.clsZonas
        adp_aux = DAL.dalZonas.GetInstance
        Return adp_aux.Ficha(Zona)

    End Function

    ''' <summary>
    ''' Returns a clsSimples lookup for the zone code rather than the full clsZonas record that
    ''' Ficha returns.
    ''' </summary>
    Public Shared Function Pesquisa(ByVal Zona As String) As Classes.clsSimples
        Return dalZonas.GetInstance.Pesquisa(Zona)
    End Function

    Public Shared Function getTiposZona() As List(Of Classes.TipoZona)
        Return dalZonas.GetInstance.getTiposZona

    End Function

End Class

''' <summary>
''' Zone-country records are keyed by service, country and client, and Eliminar and Ficha need all
''' three.
''' </summary>
Public Class bllZonas_Paises
    Inherits bllBase

    Shared adp_aux As DAL.dalZonas_Paises

    Public Shared Sub Inserir(ByVal umZona_Pais As Classes.clsZonas_Paises)
        adp_aux = DAL.dalZonas_Paises.GetInstance
        adp_aux.Inserir(umZona_Pais)
    End Sub

    Public Shared Sub Eliminar(ByVal Servico As String, ByVal Pais As String, ByVal Cliente As String)
        adp_aux = DAL.dalZonas_Paises.GetInstance
        adp_aux.Eliminar(Servico, Pais, Cliente)
    End Sub

    Public Shared Sub Alterar(ByVal umZona_Pais As Classes.clsZonas_Paises)
        adp_aux = DAL.dalZonas_Paises.GetInstance
        adp_aux.Alterar(umZona_Pais)
    End Sub

    Public Shared Function Lista() As List(Of Classes.clsZonas_Paises)
        adp_aux = DAL.dalZonas_Paises.GetInstance
        Return adp_aux.Lista()

    End Function

    Public Shared Function Ficha(ByVal Servico As String, ByVal Pais As String, ByVal Cliente As String) As Classes.clsZonas_Paises
        adp_aux = DAL.dalZonas_Paises.GetInstance
        Return adp_aux.Ficha(Servico, Pais, Cliente)

    End Function

End Class

''' <summary>
''' Price records are keyed by service, zone, client, package and a Decimal weight, so deleting or
''' fetching one needs the weight value as well.
''' </summary>
Public Class bllZonas_Precos
    Inherits bllBase

    Shared adp_aux As DAL.dalZonas_Precos

    Public Shared Sub Inserir(ByVal umZona_Preco As Classes.clsZonas_Precos)
        adp_aux = DAL.dalZonas_Precos.GetInstance
        adp_aux.Inserir(umZona_Preco)
    End Sub

    Public Shared Sub Eliminar(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String, ByVal Peso As Decimal)
        adp_aux = DAL.dalZonas_Precos.GetInstance
        adp_aux.Eliminar(Servico, Zona, Cliente, Pacote, Peso)
    End Sub

    Public Shared Sub Alterar(ByVal umZona_Preco As Classes.clsZonas_Precos)
        adp_aux = DAL.dalZonas_Precos.GetInstance
        adp_aux.Alterar(umZona_Preco)
    End Sub

    Public Shared Function Lista() As List(Of Classes.clsZonas_Precos)
        adp_aux = DAL.dalZonas_Precos.GetInstance
        Return adp_aux.Lista()

    End Function

    Public Shared Function Ficha(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String, ByVal Peso As Decimal) As Classes.clsZonas_Precos
        adp_aux = DAL.dalZonas_Precos.GetInstance
        Return adp_aux.Ficha(Servico, Zona, Cliente, Pacote, Peso)

    End Function

End Class

''' <summary>
''' Eliminar and Ficha take no key, so which record they affect is decided entirely by the data
''' layer.
''' </summary>
Public Class bllZona_Clientes
    Inherits bllBase

    Shared adp_aux As DAL.dalZona_Clientes

    Public Shared Sub Inserir(ByVal umZona_Cliente As Classes.clsZona_Clientes)
        adp_aux = DAL.dalZona_Clientes.GetInstance
        adp_aux.Inserir(umZona_Cliente)
    End Sub

    Public Shared Sub Eliminar()
        adp_aux = DAL.dalZona_Clientes.GetInstance
        adp_aux.Eliminar()
    End Sub

    Public Shared Sub Alterar(ByVal umZona_Cliente As Classes.clsZona_Clientes)
        adp_aux = DAL.dalZona_Clientes.GetInstance
        adp_aux.Alterar(umZona_Cliente)
    End Sub

    Public Shared Function Lista() As List(Of Classes.clsZona_Clientes)
        adp_aux = DAL.dalZona_Clientes.GetInstance
        Return adp_aux.Lista()

    End Function

    Public Shared Function Ficha() As Classes.clsZona_Clientes
        adp_aux = DAL.dalZona_Clientes.GetInstance
        Return adp_aux.Ficha()

    End Function

End Class

''' <summary>
''' Keyed by service, zone, client and package, without the weight that bllZonas_Precos adds to its
''' key.
''' </summary>
Public Class bllZona_Preco_KG
    Inherits bllBase

    Shared adp_aux As DAL.dalZona_Preco_KG

    Public Shared Sub Inserir(ByVal umZona_Preco_KG As Classes.clsZona_Preco_KG)
        adp_aux = DAL.dalZona_Preco_KG.GetInstance
        adp_aux.Inserir(umZona_Preco_KG)
    End Sub

    Public Shared Sub Eliminar(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String)
        adp_aux = DAL.dalZona_Preco_KG.GetInstance
        adp_aux.Eliminar(Servico, Zona, Cliente, Pacote)
    End Sub

    Public Shared Sub Alterar(ByVal umZona_Preco_KG As Classes.clsZona_Preco_KG)
        adp_aux = DAL.dalZona_Preco_KG.GetInstance
        adp_aux.Alterar(umZona_Preco_KG)
    End Sub

    Public Shared Function Lista() As List(Of Classes.clsZona_Preco_KG)
        adp_aux = DAL.dalZona_Preco_KG.GetInstance
        Return adp_aux.Lista()

    End Function

    Public Shared Function Ficha(ByVal Servico As String, ByVal Zona As String, ByVal Cliente As String, ByVal Pacote As String) As Classes.clsZona_Preco_KG
        adp_aux = DAL.dalZona_Preco_KG.GetInstance
        Return adp_aux.Ficha(Servico, Zona, Cliente, Pacote)

    End Function

End Class

Public Class bllJQLista
    Inherits bllBase

    Shared adp_aux As DAL.dalJQLista

    ''' <summary>
    ''' Passes the table, key column, page number, page size, sort field, sort direction flag and a
    ''' search field, text and condition straight to the data layer. Page number and page size are
    ''' Short, so each is at most 32767. Returns the clsJQLista result unchanged.
    ''' </summary>
    Public Shared Function Lista(ByVal Tabela As String, ByVal Chave As String, ByVal Pagina As Short, ByVal Tamanho As Short, ByVal Campo_Ordenacao As String, ByVal Ordem As Boolean, ByVal Pesquisa_Campo As String, ByVal Pesquisa_Texto As String, ByVal Pesquisa_Condicao As String) As Classes.clsJQLista
        adp_aux = DAL.dalJQLista.GetInstance
        Return adp_aux.Lista(Tabela, Chave, Pagina, Tamanho, Campo_Ordenacao, Ordem, Pesquisa_Campo, Pesquisa_Texto, Pesquisa_Condicao)

    End Function

End Class
