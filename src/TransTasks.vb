''' <summary>
''' Task scheduling and execution calls go unchanged to DAL.TransTasks.GetInstance, with no
''' validation at this level. The class covers the task list, execution registration, pending and
''' history searches, archiving and reset, and SMS sending. It also manages a separate set of
''' TalkSchedule entries that can be saved, duplicated, executed or deleted.
''' </summary>
Public Class TransTasks
    Inherits bllBase


    Public Shared Function Lista() As System.Collections.Generic.List(Of Classes.Task)
        Return DAL.TransTasks.GetInstance.Lista
    End Function

    ''' <summary>
    ''' RegistarExecucao takes the whole task object, whereas RegistarInicioExecucao below needs
    ''' only the task Guid.
    ''' </summary>
    Public Shared Sub RegistarExecucao(umaTask As Classes.Task)
        DAL.TransTasks.GetInstance.RegistarExecucao(umaTask)
    End Sub

    Public Shared Sub RegistarInicioExecucao(TaskID As Guid)
        DAL.TransTasks.GetInstance.RegistarInicioExecucao(TaskID)
    End Sub
    Public Shared Sub Gravar(ByVal umaTask As Classes.Task)
        DAL.TransTasks.GetInstance.Gravar(umaTask)
    End Sub


    Public Shared Sub FinalizarFaturacao(ByVal Operador As String)
        DAL.TransTasks.GetInstance.FinalizarFaturacao(Operador)
    End Sub

    ''' <summary>
    ''' ListaPendentes and Historico take the same search parameter type, so one filter object can
    ''' drive both queries.
    ''' </summary>
    Public Shared Function ListaPendentes(Parametros As Classes.PesquisaTransTalkPendentes) As List(Of Classes.Task)
        Return DAL.TransTasks.GetInstance.ListaPendentes(Parametros)
    End Function

    ''' <summary>
    ''' Reset and Arquivar, like the schedule operations below, pass the operator name to the data
    ''' layer along with the Guid.
    ''' </summary>
    Public Shared Sub Reset(ByVal Id As System.Guid, ByVal Operador As String)
        DAL.TransTasks.GetInstance.Reset(Id, Operador)
    End Sub

    Public Shared Sub Arquivar(ByVal Id As System.Guid, ByVal Operador As String)
        DAL.TransTasks.GetInstance.Arquivar(Id, Operador)
    End Sub

    Public Shared Function Historico(Parametros As Classes.PesquisaTransTalkPendentes) As List(Of Classes.Task)
        Return DAL.TransTasks.GetInstance.Historico(Parametros)
    End Function
    Public Shared Sub AgendarTasks()
        DAL.TransTasks.GetInstance.AgendarTasks()

    End Sub
    Public Shared Function Tipos() As List(Of Classes.TransTalkTipo)
        Return DAL.TransTasks.GetInstance.Tipos
    End Function

    ''' <summary>
    ''' The phone number and message text are passed on without any format or length check here.
    ''' </summary>
    Public Shared Sub EnviarSms(ByVal Telefone As String, ByVal Mensagem As String)
        DAL.TransTasks.GetInstance.EnviarSms(Telefone, Mensagem)

    End Sub

    Public Shared Function ListaTalksSchedule(ByVal tipo As String) As List(Of Classes.TalkSchedule)
        Return DAL.TransTasks.GetInstance.ListaTalksSchedule(tipo)
    End Function

    Public Shared Sub ExecutarTransTalkSchedule(ByVal ID As Guid, ByVal Operador As String)
        DAL.TransTasks.GetInstance.ExecutarTransTalkSchedule(ID, Operador)
    End Sub

    Public Shared Sub GravarTransTalkSchedule(umaTask As Classes.TalkSchedule)
        DAL.TransTasks.GetInstance.GravarTransTalkSchedule(umaTask)
    End Sub

    Public Shared Sub DuplicarTransTalkSchedule(ByVal ID As Guid, ByVal Operador As String)
        DAL.TransTasks.GetInstance.DuplicarTransTalkSchedule(ID, Operador)
    End Sub

    Public Shared Sub EliminarTransTalkSchedule(ByVal ID As Guid, ByVal Operador As String)
        DAL.TransTasks.GetInstance.EliminarTransTalkSchedule(ID, Operador)
    End Sub
End Class
