' Passes client registration records keyed by a string ID to dalRegisto_Clientes, and offers
' Existe_Registos, a yes or no answer that comes entirely from the data layer.
Imports DAL
Imports Classes
Public Class bllRegisto_Clientes

    Inherits bllBase

    Shared adp_aux As dalRegisto_Clientes

    Public Shared Sub Inserir(ByVal umRegisto_Cliente As clsRegisto_Clientes)

        adp_aux = dalRegisto_Clientes.GetInstance
        adp_aux.Inserir(umRegisto_Cliente)

    End Sub

    Public Shared Sub Eliminar(ByVal ID As String)

        adp_aux = dalRegisto_Clientes.GetInstance
        adp_aux.Eliminar(ID)

    End Sub

    Public Shared Sub Alterar(ByVal umRegisto_Cliente As clsRegisto_Clientes)

        adp_aux = dalRegisto_Clientes.GetInstance
        adp_aux.Alterar(umRegisto_Cliente)

    End Sub

    Public Shared Function Lista() As List(Of clsRegisto_Clientes)

        adp_aux = dalRegisto_Clientes.GetInstance

        Return adp_aux.Lista

    End Function

    Public Shared Function Ficha(ByVal ID As String) As clsRegisto_Clientes

        adp_aux = dalRegisto_Clientes.GetInstance

        Return adp_aux.Ficha(ID)

    End Function

    ''' <summary>
    ''' Calls GetInstance directly instead of going through adp_aux, so the shared field keeps
    ''' whatever value the last other call left in it.
    ''' </summary>
    Public Shared Function Existe_Registos() As Boolean
        Return dalRegisto_Clientes.GetInstance.Existe_Registos()
    End Function

End Class
