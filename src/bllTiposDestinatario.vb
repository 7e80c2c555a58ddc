''' <summary>
''' Forwards recipient-type operations to the object returned by
''' DAL.dalTiposDestinatario.GetInstance, adding no validation or transformation. Each method first
''' stores that object in the shared adp_aux field, then calls the data-layer method of the same
''' name and returns its result, if any, unchanged. Records are identified by a single Char code,
''' which both deletion and single-record lookup use.
''' </summary>
Public Class bllTiposDestinatario
    Inherits bllBase

    Private Shared adp_aux As DAL.dalTiposDestinatario

    Public Overloads Shared Sub Inserir(ByVal umTiposDestinatario As Classes.clsTiposDestinatario)
        adp_aux = DAL.dalTiposDestinatario.GetInstance()
        adp_aux.Inserir(umTiposDestinatario)
    End Sub

    Public Overloads Shared Sub Eliminar(ByVal TipoDestinatario As Char)
        adp_aux = DAL.dalTiposDestinatario.GetInstance()
        adp_aux.Eliminar(TipoDestinatario)
    End Sub

    Public Overloads Shared Sub Alterar(ByVal umTiposDestinatario As Classes.clsTiposDestinatario)
        adp_aux = DAL.dalTiposDestinatario.GetInstance()
        adp_aux.Alterar(umTiposDestinatario)
    End Sub

    Public Overloads Shared Function Lista() As List(Of Classes.clsTiposDestinatario)
        adp_aux = DAL.dalTiposDestinatario.GetInstance()
        Return adp_aux.Lista()
    End Function

    Public Overloads Shared Function Ficha(ByVal TipoDestinatario As Char) As Classes.clsTiposDestinatario
        adp_aux = DAL.dalTiposDestinatario.GetInstance()
        Return adp_aux.Ficha(TipoDestinatario)
    End Function
End Class
