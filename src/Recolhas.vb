' Validates pickup requests before inserting or changing them, and passes queries, state changes,
' courier assignments and read marks to the data layer. Valida is the gate for Inserir, InserirRE
' and Alterar, while RegistarRecolha and AtribuirEstafeta run their own narrower checks.
' GerarGuiaEstafetaRecolhas feeds a courier listing into Gerar to produce the courier's guide.
Imports DAL
Imports Classes
Imports TransReports

Public Class Recolhas
    Inherits bllBase

    Shared adp_aux As DAL.Recolhas

    ''' <summary>
    ''' A Nothing pickup throws at once. Every other failed check is appended to one message and a
    ''' single exception is thrown at the end, so the caller sees all problems together.
    ''' </summary>
    Public Shared Function Valida(umaRecolha As Recolha) As Boolean
        Dim sErros As String = ""

        If umaRecolha Is Nothing Then
            Throw New Exception("Recolha inválida.")

        Else

            ' Repairs rather than rejects: an Estado outside the enum is overwritten with Nova on
            ' the caller's own object, so validation changes its input.
            If Not System.Enum.IsDefined(GetType(Classes.RecolhaEstados), umaRecolha.Estado) Then
                umaRecolha.Estado = Classes.RecolhaEstados.Nova
            End If

            ' Only the dates are compared, so a pickup for today passes at any hour and one for
            ' yesterday fails.
            If umaRecolha.DataRecolhaPedida.Date < Now.Date Then
                sErros &= String.Concat("A recolha não pode ser anterior ao dia de hoje", Environment.NewLine)
            End If

            ' The delivery address is checked only for Cliente pickups. The address validator's
            ' exception text is caught and added to the message instead of stopping validation.
            Try
                If umaRecolha.Tipo = RecolhaTipos.Cliente Then
                    bllMoradas.Valida(umaRecolha.MoradaEntrega)
                End If

            Catch ex As Exception
                sErros &= String.Format("Erro na morada de entregua.{0}{1}{0}", vbNewLine, ex.Message)

            End Try

            Try
                bllMoradas.Valida(umaRecolha.MoradaRecolha)
            Catch ex As Exception
                sErros &= String.Format("Erro na morada de recolha.{0}{1}{0}", vbNewLine, ex.Message)
            End Try

            ' Sums weight and box count over the volume lines; a Nothing list leaves both at 0.
            ' Either total at 0 fails. For example, two lines of 5 kg with 0 boxes each give 10 kg
            ' but 0 boxes.
            Dim PesoTotal As Decimal = 0
            Dim VolumesTotal As Short = 0
            If Not umaRecolha.Volumes Is Nothing Then
                umaRecolha.Volumes.ForEach(Sub(umVolume)
                                               PesoTotal = PesoTotal + umVolume.Peso
                                               VolumesTotal = VolumesTotal + umVolume.Volumes
                                           End Sub)
            End If
            If PesoTotal = 0 OrElse VolumesTotal = 0 Then sErros &= "Tem de descrever a mercadoria a carregar."
        End If

        If sErros <> "" Then
            Throw New Exception(sErros)
        End If
        Return True

    End Function

    Public Shared Sub InserirEnvialia(ByVal umaRecolha As Classes.Recolha)
        If Valida(umaRecolha) Then

        End If
    End Sub

    Public Shared Sub Inserir(ByVal umaRecolha As Classes.Recolha)
        If Valida(umaRecolha) Then
            adp_aux = DAL.Recolhas.GetInstance
            adp_aux.Inserir(umaRecolha)

        End If
    End Sub

    Public Shared Sub InserirRE(ByVal umaRecolha As Classes.Recolha)
        If Valida(umaRecolha) Then
            adp_aux = DAL.Recolhas.GetInstance
            adp_aux.InserirRE(umaRecolha)
        End If
    End Sub

    Public Shared Sub Alterar(ByVal umaRecolha As Classes.Recolha)
        If Valida(umaRecolha) Then
            DAL.Recolhas.GetInstance.Alterar(umaRecolha)
        End If
    End Sub

    Public Shared Function Ficha(ByVal ID As Guid) As Classes.Recolha
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.Ficha(ID)
    End Function

    Public Shared Function Ficha(ByVal Numero As String) As Classes.Recolha
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.Ficha(Numero)
    End Function


    Public Shared Function Lista(ByVal Filial As String, ByVal Tipo As Classes.RecolhaTipos, Optional ByVal Empresa As String = "") As List(Of Recolha)
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.Lista(Filial, Tipo, Empresa)
    End Function

    Public Shared Function Lista(ByVal Filial As String, ByVal Tipo As Classes.RecolhaTipos, ByVal Empresa As String, DataInicio As Date, DataFim As Date) As List(Of Recolha)
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.Lista(Filial, Tipo, Empresa, DataInicio, DataFim)
    End Function

    ''' <summary>
    ''' Told apart from the next overload by the second parameter: a RecolhaTipos here, a Date
    ''' there.
    ''' </summary>
    Public Shared Function Lista(ByVal Filial As String, ByVal Tipo As Classes.RecolhaTipos, ByVal Dia As Date) As List(Of Recolha)
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.Lista(Filial, Tipo, Dia)
    End Function

    Public Shared Function Lista(ByVal Cliente As String, ByVal DataInicial As Date, ByVal DataFinal As Date) As List(Of Recolha)
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.Lista(Cliente, DataInicial, DataFinal)
    End Function

    ''' <summary>
    ''' Checks the external reference, the service and a positive box count, in that order, and
    ''' throws on the first failure instead of gathering messages as Valida does.
    ''' </summary>
    Public Shared Sub RegistarRecolha(umaRecolha As Recolha)
        adp_aux = DAL.Recolhas.GetInstance

        If String.IsNullOrEmpty(umaRecolha.RecolhaExt) Then Throw New Exception("Tem de espefificar o nº da referência externa.")
        If String.IsNullOrEmpty(umaRecolha.ServicoMarcado) Then Throw New Exception("Tem de espefificar o serviço")
        If umaRecolha.NCaixasMarcadas <= 0 Then Throw New Exception("O n.º de caixas tem de ser superior a 0.")

        adp_aux.RegistarRecolha(umaRecolha)

    End Sub

    Public Shared Sub AlterarEstado(Recolha As Guid, Operador As String, Motivo As String, Estado As RecolhaEstados)
        DAL.Recolhas.GetInstance.AlterarEstado(Recolha, Operador, Motivo, Estado)
    End Sub

    Public Shared Function NumeroRecolhasPendentes() As Integer
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.NumeroRecolhasPendentes
    End Function

    Public Shared Function getRecolhasTransportaPorExportar() As List(Of Classes.clsCartas_Porte)
        adp_aux = DAL.Recolhas.GetInstance
        Return adp_aux.getRecolhasTransportaPorExportar
    End Function

    Public Shared Sub RegistarRecolhaExterna(CartaPorte As Classes.clsCartas_Porte)
        adp_aux = DAL.Recolhas.GetInstance
        adp_aux.RegistarRecolhaExterna(CartaPorte)
    End Sub

    Public Shared Function getTiposVolume() As List(Of Classes.RecolhaVolume)
        Return DAL.Recolhas.GetInstance.getTiposVolume
    End Function

    ''' <summary>
    ''' Throws on the first missing value. The route is required only when PorDefeito is set, so a
    ''' non-default assignment may leave it empty.
    ''' </summary>
    Public Shared Sub AtribuirEstafeta(registo As AtribuirRecolhaEstafeta)

        If registo Is Nothing Then Throw New Exception("Pedido inválido.")
        If String.IsNullOrEmpty(registo.Operador) Then Throw New Exception("Operador inválido.")
        If String.IsNullOrEmpty(registo.Estafeta) Then Throw New Exception("Estafeta inválido.")

        If String.IsNullOrEmpty(registo.Rota) AndAlso registo.PorDefeito Then Throw New Exception("Rota inválida.")

        DAL.Recolhas.GetInstance.AtribuirEstafeta(registo)
    End Sub

    ''' <summary>
    ''' The data layer receives MarcarLido before Operador, an order different from this signature.
    ''' </summary>
    Public Shared Function Lista(ByVal Estafeta As String, ByVal Data As Date, ByVal Operador As String, Optional MarcarLido As Boolean = False) As List(Of Recolha)
        Return DAL.Recolhas.GetInstance.Lista(Estafeta, Data, MarcarLido, Operador)
    End Function

    Public Shared Function Lista(ByVal Recolhas As Generic.List(Of String), ByVal Operador As String) As List(Of Recolha)
        Return DAL.Recolhas.GetInstance.Lista(Recolhas, Operador)
    End Function


    ''' <summary>
    ''' Lists the courier's pickups for the day with no operator and MarcarLido set to True. It then
    ''' passes that list, with the given name and day, to the guide generator and returns its PDF
    ''' result.
    ''' </summary>
    Public Shared Function GerarGuiaEstafetaRecolhas(Estafeta As String, Dia As DateTime, Nome As String) As EtiquetaPDFReturn
        Dim recolhasEstafeta As List(Of Recolha) = Lista(Estafeta, Dia, Nothing, MarcarLido:=True)
        Return Gerar.GerarGuiaEstafetaRecolhas(Nome, Dia, recolhasEstafeta)
    End Function

    Public Shared Sub RegistarRecolhaAlteracaoEstafeta(Recolha As Guid, Estafeta As String, Operador As String)
        DAL.Recolhas.GetInstance.RegistarRecolhaAlteracaoEstafeta(Recolha, Estafeta, Operador)
    End Sub

    Public Shared Sub MarcarComoLida(Recolhas As List(Of Guid))
        DAL.Recolhas.GetInstance.MarcarComoLida(Recolhas)
    End Sub

    Public Shared Function getEstafetaRecolhas(Estafeta As String) As List(Of Recolha)
        Return DAL.Recolhas.GetInstance.getEstafetaRecolhas(Estafeta)
    End Function

    Public Shared Sub RegistarRecolhas(Recolhas As List(Of RegistoRecolha))
        DAL.Recolhas.GetInstance.RegistarRecolhas(Recolhas)
    End Sub

    Public Shared Sub TransferirRecolhas(Transferencias As List(Of RecolhaTransferencia))
        DAL.Recolhas.GetInstance.TransferirRecolhas(Transferencias)
    End Sub

    Public Shared Sub RegistarLeitura(recolhas As List(Of String))
        DAL.Recolhas.GetInstance.RegistarLeitura(recolhas)
    End Sub

End Class
