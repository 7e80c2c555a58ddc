' Business layer for configuration properties and the parameters record, passing each call to the
' instance from DAL.dalConfiguracao.GetInstance and keeping no data of its own. Inserir has two
' overloads, one for a clsParametros record and one for a single clsConfiguracao property, while
' Eliminar and Ficha find a property by its Propriedade name.
Imports Classes

Public Class bllConfiguracao
    Inherits bllBase

    ''' <summary>
    ''' Reassigned on every call and shared by all callers, so it only holds the instance fetched
    ''' most recently.
    ''' </summary>
    Private Shared adp_aux As DAL.dalConfiguracao

#Region "Parametros"
    Public Shared Sub Inserir(Parametros As clsParametros)
        adp_aux = DAL.dalConfiguracao.GetInstance
        adp_aux.Inserir(Parametros)
    End Sub
    Public Shared Sub Inserir(umConfiguracao As clsConfiguracao)
        adp_aux = DAL.dalConfiguracao.GetInstance
        adp_aux.Inserir(umConfiguracao)
    End Sub
    Public Shared Sub Eliminar(Propriedade As String)
        adp_aux = DAL.dalConfiguracao.GetInstance
        adp_aux.Eliminar(Propriedade)
    End Sub
    Public Shared Sub Alterar(umConfiguracao As clsConfiguracao)
        adp_aux = DAL.dalConfiguracao.GetInstance
        adp_aux.Alterar(umConfiguracao)
    End Sub
    Public Shared Function Lista() As List(Of clsConfiguracao)
        adp_aux = DAL.dalConfiguracao.GetInstance
        Return adp_aux.Lista
    End Function
    Public Shared Function Parametros() As clsParametros
        adp_aux = DAL.dalConfiguracao.GetInstance
        Return adp_aux.Parametros()
    End Function
    Public Shared Function Ficha(Propriedade As String) As clsConfiguracao
        adp_aux = DAL.dalConfiguracao.GetInstance
        Return adp_aux.Ficha(Propriedade)
    End Function
#End Region

End Class
