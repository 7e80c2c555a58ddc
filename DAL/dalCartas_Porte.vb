Partial Public Class dalCartas_Porte
    Inherits dalBase

    ''' <summary>
    ''' Created once with the type; GetInstance hands this same object to every caller.
    ''' </summary>
    Private Shared ReadOnly Instancia As New dalCartas_Porte

    Public Shared Function GetInstance() As dalCartas_Porte
        Return Instancia
    End Function

    ''' <summary>
    ''' Shared by the INSERT in Inserir and the UPDATE in Alterar, so a column added here goes into
    ''' both statements. Names must be separated by exactly ", " because Parametros and Alterar
    ''' rewrite the list by that separator. ID is not in the list: Inserir adds it on its own and
    ''' Alterar never changes it.
    ''' </summary>
    Private Const Colunas As String = "Serie, Carta_Porte, CartaPorte, Data, Cliente, Utilizador, Estado, Tipo, Servico, ServicoFaturacao, " &
        "Empresa_Externa, Num_Carta_Porte_Ext, Servico_Ext, FilialDestino, ReferenciaCliente, Tipo_Pacote, Total_Pacotes, Total_Kgs, " &
        "NomeRemetente, De, Morada1Remetente, Morada2Remetente, CodigoPostalRemetente, CidadeRemetente, PaisRemetente, " &
        "USA_EstadoRemetente, TelefoneRemetente, EmailRemetente, Tipo_Destinatario, NomeDestinatario, Para, Morada1Destinatario, " &
        "Morada2Destinatario, CodigoPostalDestinatario, CidadeDestinatario, PaisDestinatario, USA_EstadoDestinatario, " &
        "TelefoneDestinatario, EmailDestinatario, EmailQuantumView, AccessPointID, AccessPointMoradaID, PagamentoPortes, " &
        "ContaTerceiros, ContaTerceirosCodigoPostal, ContaTerceirosPais, PagamentoDespesasAlfandegarias, " &
        "PagamentoDespesasAlfandegariasConta, PagamentoDespesasAlfandegariasCodigoPostal, PagamentoDespesasAlfandegariasPais, " &
        "Contra_Reembolso, Valor, CobrancaDinheiro, Pedido_Documento, Pedido_Documento_Observacoes, Seguro, Valor_Mercadoria, " &
        "Tipo_Mercadoria_Seguro, Descricao_Mercadoria_Seguro, Estado_Seguro, Validacao_Seguro_Operador, Data_Validacao_Seguro, " &
        "EntregaSabado, Recolha_Entrega, Recolha_Pacotes, Recolha_Exportada, N_Recolha, CartaPorteRecolha, Data_Recolha, " &
        "DataRecolhaFinal, DataRecolhaInicial2, DataRecolhaFinal2, DataEntregaInicial, DataEntregaFinal, Taxa_Combustivel, " &
        "TalnoNixAccountCode, CTTExpressoAuthenticationID, CTTExpressoClientId, CTTExpressoContractId, CTTExpressoUserId, " &
        "AgenciaEnvialia, CodigoClienteEnvialia, AgenciaTipsa, CodigoClienteTipsa"

    ''' <summary>
    ''' Carta_Porte and Serie are listed here, but InserirPacotes passes them from the waybill
    ''' rather than leaving them to each package.
    ''' </summary>
    Private Const ColunasPacote As String = "Carta_Porte, Serie, Id_Pacote, Descricao, Tipo_Pacote, Peso, PesoV, Altura, Largura, Comprimento, BarCode"

    Private Shared Function Parametros(lista As String) As String
        Return "@" & lista.Replace(", ", ", @")
    End Function

    ''' <summary>
    ''' Gives the waybill the next number of its series (the last series of the Series table when it has none):
    ''' a stored counter per series. A new number is a new waybill: it also gets a new ID, and CartaPorte.
    ''' </summary>
    Public Sub getNextNumber(ByRef umaCarta_Porte As clsCartas_Porte)
        ' A waybill with no series takes the first value of Series in descending order, so which
        ' series counts as last depends on how the values sort.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then
            umaCarta_Porte.Serie = CStr(Escalar("SELECT Serie FROM Series ORDER BY Serie DESC LIMIT 1"))
            If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then Throw New Exception("Não existe nenhuma série para as cartas de porte.")
        End If
        ' The counter key carries the series, so each series counts on its own. For series "A" the
        ' key is "Cartas_Porte.A".
        umaCarta_Porte.Carta_Porte = CInt(ProximoValor("Cartas_Porte." & umaCarta_Porte.Serie))
        ' This is a plain concatenation with no padding or separator. Series "A" with number 57
        ' gives "A57".
        umaCarta_Porte.CartaPorte = umaCarta_Porte.Serie & umaCarta_Porte.Carta_Porte
        ' The ID is replaced even when one was already set, so a renumbered waybill never keeps an
        ' earlier ID.
        umaCarta_Porte.ID = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>A number given by hand must not belong to another waybill.</summary>
    Public Sub Validar(ByRef umaCarta_Porte As clsCartas_Porte)
        ' With no series there is no number to check yet, since Inserir will number the waybill
        ' through getNextNumber.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then Return
        ' Counts other rows with the same series and number. A Nothing ID becomes "". Excluding
        ' the waybill's own ID lets an edit keep its number, and comparing with LOWER(@ID) matches
        ' IDs stored in lower case.
        If CLng(Escalar("SELECT COUNT(*) FROM Cartas_Porte WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte AND ID <> LOWER(@ID)",
                        "ID", If(umaCarta_Porte.ID, ""), umaCarta_Porte)) > 0 Then
            Throw New Exception($"A carta de porte {umaCarta_Porte.Serie}{umaCarta_Porte.Carta_Porte} já existe.")
        End If
    End Sub

    ''' <summary>Stores the waybill and its packages, numbering it first when it has no series.</summary>
    Public Sub Inserir(ByRef umaCarta_Porte As clsCartas_Porte)
        ' Numbering must come first because it sets Serie, Carta_Porte, CartaPorte and ID. The
        ' next two lines only fill what a caller-supplied series left empty.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then getNextNumber(umaCarta_Porte)
        If String.IsNullOrEmpty(umaCarta_Porte.ID) Then umaCarta_Porte.ID = Guid.NewGuid().ToString()
        If String.IsNullOrEmpty(umaCarta_Porte.CartaPorte) Then umaCarta_Porte.CartaPorte = umaCarta_Porte.Serie & umaCarta_Porte.Carta_Porte
        ' Compared with Nothing, a Date is tested against its default value, so an unset date
        ' becomes the current local time.
        If umaCarta_Porte.Data = Nothing Then umaCarta_Porte.Data = Now
        ' A ByRef parameter cannot be used inside a lambda in Visual Basic, hence the local copy.
        Dim cp = umaCarta_Porte
        ' The waybill row and its packages are written inside the same EmTransacao call. New
        ' Guid(cp.ID) throws on text that is not a GUID, before any row is inserted.
        EmTransacao(Sub()
                        Executar($"INSERT INTO Cartas_Porte (ID, {Colunas}) VALUES (@ID, {Parametros(Colunas)})", "ID", New Guid(cp.ID), cp)
                        InserirPacotes(cp)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Each package row is tied to the waybill by the series and number passed explicitly with it.
    ''' Id_Pacote comes from the package itself.
    ''' </summary>
    Private Shared Sub InserirPacotes(umaCarta_Porte As clsCartas_Porte)
        For Each umPacote In umaCarta_Porte.Pacotes
            Executar($"INSERT INTO CP_Pacotes ({ColunasPacote}) VALUES ({Parametros(ColunasPacote)})",
                     "Carta_Porte", umaCarta_Porte.Carta_Porte, "Serie", umaCarta_Porte.Serie, umPacote)
        Next
    End Sub

    ''' <summary>Updates the waybill and its packages and logs the change with the operator.</summary>
    Public Sub Alterar(umCarta_Porte As clsCartas_Porte, Operador As String)
        ' Builds "Serie = @Serie, Carta_Porte = @Carta_Porte, …" from Colunas. Serie and
        ' Carta_Porte are set to the same values the WHERE matches, so this update cannot renumber
        ' a waybill.
        Dim atribuicoes = String.Join(", ", Colunas.Split({", "}, StringSplitOptions.None).Select(Function(c) $"{c} = @{c}"))
        EmTransacao(Sub()
                        Executar($"UPDATE Cartas_Porte SET {atribuicoes} WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte", umCarta_Porte)
                        ' The packages are replaced wholesale: delete, then reinsert the current
                        ' list. An empty Pacotes list leaves the waybill with no packages.
                        Executar("DELETE FROM CP_Pacotes WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte", umCarta_Porte)
                        InserirPacotes(umCarta_Porte)
                        ' The log takes the ID from the stored row, so a waybill that matches no
                        ' row writes no log entry.
                        Executar("INSERT INTO CartaPorteLog (CartaPorte, Serie, Carta_Porte, Data, Operador, Descricao) " &
                                 "SELECT ID, Serie, Carta_Porte, @Agora, @Operador, 'Carta de porte alterada' FROM Cartas_Porte WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte",
                                 "Agora", Now, "Operador", Operador, umCarta_Porte)
                    End Sub)
    End Sub

    ''' <summary>
    ''' Only the three external-carrier fields change, and the rest of the row is left as it is.
    ''' </summary>
    Public Sub Alterar_Carta_Porte_Empresa_Ext(Serie As String, Carta_Porte As Integer, Empresa_Externa As String, Num_Carta_Porte_Ext As String, Servico_Ext As String)
        Executar("UPDATE Cartas_Porte SET Empresa_Externa = @Empresa_Externa, Num_Carta_Porte_Ext = @Num_Carta_Porte_Ext, Servico_Ext = @Servico_Ext " &
                 "WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte",
                 "Serie", Serie, "Carta_Porte", Carta_Porte, "Empresa_Externa", Empresa_Externa, "Num_Carta_Porte_Ext", Num_Carta_Porte_Ext, "Servico_Ext", Servico_Ext)
    End Sub

    ''' <summary>
    ''' Every label is inserted within one EmTransacao call, and an empty list runs no statement.
    ''' </summary>
    Public Sub Inserir_Etiquetas(Etiquetas As List(Of clsEtiqueta))
        EmTransacao(Sub()
                        For Each umaEtiqueta In Etiquetas
                            Executar("INSERT INTO Etiquetas (Carta_Porte, Pacote, Etiqueta, Carta_Porte_Ext, Tipo) VALUES (@Carta_Porte, @Pacote, @Etiqueta, @Carta_Porte_Ext, @Tipo)", umaEtiqueta)
                        Next
                    End Sub)
    End Sub

    Public Sub Alterar_Ontime(Serie As String, Carta_Porte As String, Id_Pacote As Integer)
        Documentar("ONTIM", Serie, Carta_Porte, Id_Pacote)
    End Sub

    Public Sub Alterar_SV(Serie As String, Carta_Porte As String, Id_Pacote As Integer)
        Documentar("SV", Serie, Carta_Porte, Id_Pacote)
    End Sub

    ''' <summary>
    ''' Carta_Porte arrives as text, and CInt throws on text that is not numeric before the
    ''' statement runs. INSERT OR REPLACE makes SQLite replace a row that would break a uniqueness
    ''' constraint of the table instead of failing.
    ''' </summary>
    Private Shared Sub Documentar(Empresa As String, Serie As String, Carta_Porte As String, Id_Pacote As Integer)
        Executar("INSERT OR REPLACE INTO CP_Pacotes_Documentados (Serie, Carta_Porte, Id_Pacote, Empresa, Data) VALUES (@Serie, @Carta_Porte, @Id_Pacote, @Empresa, @Data)",
                 "Serie", Serie, "Carta_Porte", CInt(Carta_Porte), "Id_Pacote", Id_Pacote, "Empresa", Empresa, "Data", Now)
    End Sub

    ''' <summary>
    ''' Sets the barcode of one package, found by series, number and package ID.
    ''' </summary>
    Public Sub Alterar_Correos(Serie As String, Carta_Porte As String, BarCode As String, Id_Pacote As Integer)
        Executar("UPDATE CP_Pacotes SET BarCode = @BarCode WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte AND Id_Pacote = @Id_Pacote",
                 "Serie", Serie, "Carta_Porte", CInt(Carta_Porte), "BarCode", BarCode, "Id_Pacote", Id_Pacote)
    End Sub

    ''' <summary>PesoV of every stored package = its volume (rounded to 2 places) × the volumetric factor.</summary>
    Public Sub UpdateValorPesoVPacotes(Serie As String, Carta_Porte As String, FatorVolumetrico As Decimal)
        ' Rounding happens before the multiplication. Sides 0.123, 1 and 1 give 0.12, which with a
        ' factor of 200 yields 24 rather than 24.6.
        Executar("UPDATE CP_Pacotes SET PesoV = ROUND(Altura * Largura * Comprimento, 2) * @Fator WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte",
                 "Serie", Serie, "Carta_Porte", CInt(Carta_Porte), "Fator", FatorVolumetrico)
    End Sub

    ''' <summary>
    ''' PesoTaxavel and FatorVolumetrico are not in Colunas, so Alterar never overwrites them.
    ''' </summary>
    Public Sub UpdateValorPesoAWB(Serie As String, Carta_Porte As String, PesoTaxavel As Decimal, FatorVolumetrico As Decimal)
        Executar("UPDATE Cartas_Porte SET PesoTaxavel = @PesoTaxavel, FatorVolumetrico = @FatorVolumetrico WHERE Serie = @Serie AND Carta_Porte = @Carta_Porte",
                 "Serie", Serie, "Carta_Porte", CInt(Carta_Porte), "PesoTaxavel", PesoTaxavel, "FatorVolumetrico", FatorVolumetrico)
    End Sub

    Public Function getContasUPS() As List(Of clsContaTerceiros)
        Return ListaDe(Of clsContaTerceiros)("SELECT Conta, CodigoPostal, Pais FROM ContasUPS ORDER BY Conta, Pais, CodigoPostal")
    End Function

    ''' <summary>True when the destination lies in a UPS extended area: a postcode range of the country, for any city or the given one.</summary>
    Public Function getSeZonaExtentidaUPS(CodigoPostal As String, Cidade As String, Pais As String) As Boolean
        ' One matching range is enough. The city comparison ignores case, and a null or empty
        ' Cidade in the table covers every city of the range.
        Return CLng(Escalar("SELECT COUNT(*) FROM ZonasExtendidasUPS WHERE Pais = @Pais AND @CodigoPostal BETWEEN CodigoPostalInicial AND CodigoPostalFinal " &
                            "AND (IFNULL(Cidade, '') = '' OR UPPER(Cidade) = UPPER(@Cidade))",
                            "CodigoPostal", CodigoPostal, "Cidade", Cidade, "Pais", Pais)) > 0
    End Function

    Private Const SqlZona As String = "EXISTS (SELECT 1 FROM Servicos_Zonas z JOIN Servicos_Zonas_Paises p ON p.ServicoZona = z.ServicoZona " &
        "WHERE z.Servico = @Servico AND p.Pais = @Pais{0} AND (p.CodigoPostalInicial IS NULL OR @CodigoPostal{0} BETWEEN p.CodigoPostalInicial AND p.CodigoPostalFinal))"

    ''' <summary>True when the service has zones covering the sender's and the recipient's country (and postcode range where one is set).</summary>
    Public Function getSeServicoZona(Servico As String, PaisDestinatario As String, PaisRemetente As String, CodigoPostalRemetente As String, CodigoPostalDestinatario As String) As Boolean
        ' The two EXISTS tests joined by AND give 1 only when both sides match. Each side may be
        ' covered by a different zone of the same service.
        Return CLng(Escalar($"SELECT {String.Format(SqlZona, "Remetente")} AND {String.Format(SqlZona, "Destinatario")}",
                            "Servico", Servico, "PaisRemetente", PaisRemetente, "PaisDestinatario", PaisDestinatario,
                            "CodigoPostalRemetente", CodigoPostalRemetente, "CodigoPostalDestinatario", CodigoPostalDestinatario)) = 1
    End Function

End Class
