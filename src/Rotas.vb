''' <summary>
''' Routes are saved, deleted, fetched and listed through DAL.Rotas.GetInstance, with no checks at
''' this level. The three Lista overloads narrow in steps: all routes, then by RotaTipos, then by
''' RotaTipos and branch code together.
''' </summary>
Public Class Rotas

    Public Shared Sub Gravar(ByVal umaEntidade As Classes.Rota)
        DAL.Rotas.GetInstance.Gravar(umaEntidade)
    End Sub

    Public Shared Sub Eliminar(ByVal Rota As String)
        DAL.Rotas.GetInstance.Eliminar(Rota)
    End Sub

    Public Shared Function Ficha(ByVal Rota As String) As Classes.Rota
        Return DAL.Rotas.GetInstance.Ficha(Rota)
    End Function

    Public Shared Function Lista() As List(Of Classes.Rota)
        Return DAL.Rotas.GetInstance.Lista()
    End Function

    Public Shared Function Lista(ByVal Tipo As Classes.RotaTipos) As List(Of Classes.Rota)
        Return DAL.Rotas.GetInstance.Lista(Tipo)
    End Function
    Public Shared Function Lista(ByVal Tipo As Classes.RotaTipos, ByVal Filial As String) As List(Of Classes.Rota)
        Return DAL.Rotas.GetInstance.Lista(Tipo, Filial)
    End Function
End Class
