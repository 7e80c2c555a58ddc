''' <summary>
''' The background task queue (Tasks: pending until started, done once DataFim is set, or archived),
''' the TransTalk schedules that queue tasks (TalkSchedules) and the outgoing SMS (SmsEnviar).
''' </summary>
Public Class TransTasks
    Inherits dalBase

    Private Shared ReadOnly Instancia As New TransTasks

    Public Shared Function GetInstance() As TransTasks
        Return Instancia
    End Function

    Public Function Lista() As List(Of Classes.Task)
        ' Every task that is not archived, done or not, in order of its scheduled time.
        Return ListaDe(Of Classes.Task)("SELECT * FROM Tasks WHERE Arquivada = 0 ORDER BY DataAgendada")
    End Function

    Public Sub RegistarExecucao(umaTask As Classes.Task)
        ' Stamps the end with the current time and takes ID, Sucesso and Resultado from the task;
        ' a task counts as done once DataFim is set.
        Executar("UPDATE Tasks SET DataFim = @Agora, Sucesso = @Sucesso, Resultado = @Resultado WHERE ID = @ID", "Agora", Now, umaTask)
    End Sub

    Public Sub RegistarInicioExecucao(TaskID As Guid)
        ' Setting DataInicio takes the task out of ListaPendentes.
        Executar("UPDATE Tasks SET DataInicio = @Agora WHERE ID = @TaskID", "Agora", Now, "TaskID", TaskID)
    End Sub

    Public Sub Gravar(umaTask As Classes.Task)
        ' A new task gets its Guid here and keeps it in the caller's object.
        If umaTask.ID = Guid.Empty Then umaTask.ID = Guid.NewGuid()
        ' On an existing ID the update leaves Schedule as first stored; every other column listed
        ' is overwritten.
        Executar("INSERT INTO Tasks (ID, Tipo, Parametros, Schedule, DataAgendada, Operador) VALUES (@ID, @Tipo, @Parametros, @Schedule, @DataAgendada, @Operador) " &
                 "ON CONFLICT (ID) DO UPDATE SET Tipo = @Tipo, Parametros = @Parametros, DataAgendada = @DataAgendada, Operador = @Operador", umaTask)
    End Sub

    ''' <summary>Queues the task that closes the billing run.</summary>
    Public Sub FinalizarFaturacao(Operador As String)
        ' Scheduled for now, so it is due at once; Parametros and Schedule stay unset.
        Gravar(New Classes.Task With {.Tipo = "FinalizarFaturacao", .DataAgendada = Now, .Operador = Operador})
    End Sub

    ''' <summary>
    ''' Appended last because it ends with ORDER BY. An empty or NULL Tipo matches every type, and a
    ''' missing date bound leaves that side open; the bounds compare days and are inclusive.
    ''' </summary>
    Private Const Filtros As String = " AND (IFNULL(@Tipo, '') = '' OR Tipo = @Tipo) AND (@DataInicio IS NULL OR date(DataAgendada) >= date(@DataInicio)) " &
        "AND (@DataFim IS NULL OR date(DataAgendada) <= date(@DataFim)) ORDER BY DataAgendada"

    ''' <summary>The tasks due and not yet started nor archived.</summary>
    Public Function ListaPendentes(Parametros As PesquisaTransTalkPendentes) As List(Of Classes.Task)
        ' Due means DataAgendada at or before now; started tasks have DataInicio set and drop out.
        Return ListaDe(Of Classes.Task)("SELECT * FROM Tasks WHERE DataInicio IS NULL AND Arquivada = 0 AND DataAgendada <= @Agora" & Filtros, "Agora", Now, Parametros)
    End Function

    Public Sub Reset(Id As Guid, Operador As String)
        ' Clears the run so the task is pending again, due at its original DataAgendada; Operador
        ' records who reset it.
        Executar("UPDATE Tasks SET DataInicio = NULL, DataFim = NULL, Sucesso = 0, Resultado = NULL, Arquivada = 0, Operador = @Operador WHERE ID = @Id", "Id", Id, "Operador", Operador)
    End Sub

    Public Sub Arquivar(Id As Guid, Operador As String)
        Executar("UPDATE Tasks SET Arquivada = 1, Operador = @Operador WHERE ID = @Id", "Id", Id, "Operador", Operador)
    End Sub

    ''' <summary>The tasks done or archived.</summary>
    Public Function Historico(Parametros As PesquisaTransTalkPendentes) As List(Of Classes.Task)
        ' Done means DataFim is set; archived tasks appear even if they never ran.
        Return ListaDe(Of Classes.Task)("SELECT * FROM Tasks WHERE (DataFim IS NOT NULL OR Arquivada = 1)" & Filtros, Parametros)
    End Function

    ''' <summary>Queues a task for the schedule now and sets its next run one interval later.</summary>
    Private Shared Sub Agendar(umSchedule As TalkSchedule, Operador As String)
        ' The insert and the new next run are written in one transaction, so a schedule never gets
        ' its task without its next run moving on, or the reverse.
        EmTransacao(Sub()
                        ' @ID here is the schedule's own ID, filling the Schedule column; the
                        ' task's key is the new Guid bound as @Task. Tipo and Parametros are
                        ' copied from the schedule.
                        Executar("INSERT INTO Tasks (ID, Tipo, Parametros, Schedule, DataAgendada, Operador) VALUES (@Task, @Tipo, @Parametros, @ID, @Agora, @Operador)",
                                 "Task", Guid.NewGuid(), "Agora", Now, "Operador", Operador, umSchedule)
                        ' Counts from now, not from the old ProximaExecucao: with IntervaloMinutos
                        ' 60, a run at 10:20 sets the next one to 11:20, however late this run
                        ' was.
                        Executar("UPDATE TalkSchedules SET ProximaExecucao = @Proxima WHERE ID = @ID", "Proxima", Now.AddMinutes(umSchedule.IntervaloMinutos), umSchedule)
                    End Sub)
    End Sub

    ''' <summary>Queues the tasks of the active schedules that are due.</summary>
    Public Sub AgendarTasks()
        ' A schedule with no next run yet is due at once.
        For Each umSchedule In ListaDe(Of TalkSchedule)("SELECT * FROM TalkSchedules WHERE Ativo = 1 AND (ProximaExecucao IS NULL OR ProximaExecucao <= @Agora)", "Agora", Now)
            Agendar(umSchedule, umSchedule.Operador)
        Next
    End Sub

    Public Function Tipos() As List(Of TransTalkTipo)
        Return ListaDe(Of TransTalkTipo)("SELECT * FROM TransTalkTipos ORDER BY Tipo")
    End Function

    ''' <summary>Keeps the message in the outgoing SMS table; there is no gateway here to send it.</summary>
    Public Sub EnviarSms(Telefone As String, Mensagem As String)
        Executar("INSERT INTO SmsEnviar (Telefone, Mensagem, Data) VALUES (@Telefone, @Mensagem, @Agora)", "Telefone", Telefone, "Mensagem", Mensagem, "Agora", Now)
    End Sub

    Public Function ListaTalksSchedule(tipo As String) As List(Of TalkSchedule)
        Return ListaDe(Of TalkSchedule)("SELECT * FROM TalkSchedules WHERE Tipo = @tipo ORDER BY Descricao", "tipo", tipo)
    End Function

    Public Sub ExecutarTransTalkSchedule(ID As Guid, Operador As String)
        ' Queues the schedule now, active or not, and also pushes its next run one interval ahead.
        Agendar(FichaDe(Of TalkSchedule)("SELECT * FROM TalkSchedules WHERE ID = @ID", "ID", ID), Operador)
    End Sub

    Public Sub GravarTransTalkSchedule(umaTask As TalkSchedule)
        If umaTask.ID = Guid.Empty Then umaTask.ID = Guid.NewGuid()
        Executar("INSERT INTO TalkSchedules (ID, Tipo, Descricao, Parametros, IntervaloMinutos, ProximaExecucao, Ativo, Operador) " &
                 "VALUES (@ID, @Tipo, @Descricao, @Parametros, @IntervaloMinutos, @ProximaExecucao, @Ativo, @Operador) ON CONFLICT (ID) DO UPDATE SET Tipo = @Tipo, " &
                 "Descricao = @Descricao, Parametros = @Parametros, IntervaloMinutos = @IntervaloMinutos, ProximaExecucao = @ProximaExecucao, Ativo = @Ativo, Operador = @Operador",
                 umaTask)
    End Sub

    Public Sub DuplicarTransTalkSchedule(ID As Guid, Operador As String)
        ' Copies every column of the schedule under a new ID and the given Operador; no row is
        ' added when the ID is unknown.
        Executar("INSERT INTO TalkSchedules (ID, Tipo, Descricao, Parametros, IntervaloMinutos, ProximaExecucao, Ativo, Operador) " &
                 "SELECT @Novo, Tipo, Descricao, Parametros, IntervaloMinutos, ProximaExecucao, Ativo, @Operador FROM TalkSchedules WHERE ID = @ID",
                 "Novo", Guid.NewGuid(), "Operador", Operador, "ID", ID)
    End Sub

    Public Sub EliminarTransTalkSchedule(ID As Guid, Operador As String)
        Executar("DELETE FROM TalkSchedules WHERE ID = @ID", "ID", ID)
    End Sub

End Class
