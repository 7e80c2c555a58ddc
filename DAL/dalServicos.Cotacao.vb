''' <summary>
''' Pricing of a shipment for each service open to a client: chargeable weight (volumetric factor of the client, else the general one,
''' else the service's Conversao), zone of the destination (Zonas_Paises), price of the first weight step that holds the weight (the
''' client's own table, else the general one, marked "*"), the kilos above the last step at the per-kg price, the client's discount,
''' the fuel rate, and the extra costs asked for.
''' </summary>
Partial Public Class dalServicos

    Friend Shared Function Cotar(Cliente As String, Pais As String, Pacote As String, Volumes As Integer, Peso As Decimal, Comprimento As Decimal,
                                 Largura As Decimal, Altura As Decimal) As List(Of CotacaoValor)
        Dim lista As New List(Of CotacaoValor)
        ' One CotacaoValor is produced per active service of the client, even when that service
        ' cannot price the shipment; such entries carry Erros instead of amounts.
        For Each s In GetInstance().ListaServicosAtivosCliente(Cliente)
            ' Holds the values for the @ parameters below. Zona and PesoTaxavel are filled in as
            ' the steps go, and Tabela is set to the client only when the client has its own
            ' prices.
            Dim p = New With {.Cliente = Cliente, .Servico = s.Servico, .Pais = Pais, .Pacote = Pacote, .Zona = "", .Tabela = "", .PesoTaxavel = 0D}
            ' The client's own factor sorts ahead of the row stored without a client, and with
            ' neither row the service's Conversao is used.
            Dim fator = CDec(If(Escalar("SELECT Valor FROM Volumetria WHERE Servico = @Servico AND COALESCE(Cliente, '') IN (@Cliente, '') " &
                                        "ORDER BY COALESCE(Cliente, '') DESC LIMIT 1", p), s.Conversao))
            ' For example, 2 volumes of 3 kg measuring 40×30×20 with a factor of 0.0002 give
            ' max(3, 4.8) × 2 = 9.6 chargeable kg.
            p.PesoTaxavel = Volumes * Math.Max(Peso, Comprimento * Largura * Altura * fator)
            Dim c As New CotacaoValor With {.Servico = s.Servico, .ModoFaturacao = s.ModoFaturacao, .PesoTaxavel = p.PesoTaxavel}
            lista.Add(c)
            ' Cliente DESC puts the client's own zone ahead of the other row that IN allows.
            c.Zona = CStr(Escalar("SELECT Zona FROM Zonas_Paises WHERE Servico = @Servico AND Pais = @Pais AND Cliente IN (@Cliente, '') ORDER BY Cliente DESC LIMIT 1", p))
            If c.Zona Is Nothing Then
                c.Erros = "O serviço não serve o destino."
                Continue For
            End If
            p.Zona = c.Zona
            If Escalar("SELECT 1 FROM Zonas_Precos WHERE Servico = @Servico AND Zona = @Zona AND Cliente = @Cliente AND Pacote = @Pacote", p) Is Nothing Then
                c.TabelaGeral = "*"
            Else
                p.Tabela = Cliente
            End If
            ' Steps at or above the weight sort first, smallest first; if there are none, the
            ' heaviest lower step comes first. For example, steps 5, 10 and 20 pick 20 for 12 kg,
            ' and also 20 for 25 kg.
            Dim linha = Tabela("SELECT p.Peso, p.Preco, k.Preco AS PrecoKg FROM Zonas_Precos p LEFT JOIN Zona_Preco_KG k ON k.Servico = p.Servico AND " &
                               "k.Zona = p.Zona AND k.Cliente = p.Cliente AND k.Pacote = p.Pacote WHERE p.Servico = @Servico AND p.Zona = @Zona AND " &
                               "p.Cliente = @Tabela AND p.Pacote = @Pacote ORDER BY p.Peso >= @PesoTaxavel DESC, " &
                               "CASE WHEN p.Peso >= @PesoTaxavel THEN p.Peso ELSE -p.Peso END LIMIT 1", p).AsEnumerable().FirstOrDefault()
            ' A step below the weight is usable only when there is a per-kg price for the excess.
            If linha Is Nothing OrElse (linha.Field(Of Decimal)("Peso") < p.PesoTaxavel AndAlso linha.IsNull("PrecoKg")) Then
                c.Erros = "Não há preço para o peso."
                Continue For
            End If
            ' For example, a step of 20 kg at 30.00 with PrecoKg 1.50 gives 30 + 5 × 1.5 = 37.50
            ' for 25 kg.
            Dim preco = linha.Field(Of Decimal)("Preco") + Math.Max(0, p.PesoTaxavel - linha.Field(Of Decimal)("Peso")) * If(linha.Field(Of Decimal?)("PrecoKg"), 0D)
            Dim desconto = CDec(If(Escalar("SELECT Desconto FROM Clientes_Servicos WHERE Cliente = @Cliente AND Servico = @Servico", p), 0D))
            Dim taxa = GetInstance().getTaxaCombustivelServicoCliente(Cliente, s.Servico).Select(Function(x) x.Valor).FirstOrDefault()
            ' For example, 37.50 with a 10% discount gives 33.75, a 15% fuel rate adds 5.06, and
            ' ValorFinal is 38.81.
            c.Valor = Math.Round(preco * (100 - desconto) / 100, 2)
            c.TaxaCombustivel = Math.Round(c.Valor * taxa / 100, 2)
            c.ValorFinal = c.Valor + c.TaxaCombustivel
            c.ValorTotal = c.ValorFinal
        Next
        Return lista
    End Function

    ''' <summary>The extra costs (codes) for the service: the client's values, else the catalogue's, as Valor + ValorKg × weight.</summary>
    Friend Shared Function Extras(Cliente As String, Servico As String, Codigos As List(Of String), PesoTaxavel As Decimal) As List(Of CotacaoValorCustoExtra)
        ' The client's value, then the catalogue's, then 0 is chosen separately for the fixed part
        ' and the per-kg part. For example, Valor 2 and ValorKg 0.5 at 9.6 kg give 6.80.
        Return ListaDe(Of CotacaoValorCustoExtra)("SELECT a.CustoAdicional, a.Descricao, ROUND(COALESCE(c.Valor, a.Valor, 0) + COALESCE(c.ValorKg, a.ValorKg, 0) * @Peso, 2) AS ValorFinal " &
            "FROM CustosAdicionais a LEFT JOIN Clientes_CustosAdicionais c ON c.CustoAdicional = a.CustoAdicional AND c.Cliente = @Cliente AND c.Servico = @Servico " &
            "WHERE a.CustoAdicional IN (@Codigos) ORDER BY a.CustoAdicional", "Cliente", Cliente, "Servico", Servico, "Codigos", Codigos, "Peso", PesoTaxavel)
    End Function

    Public Function ver_Precos(Cliente As String, Pais As String, Tipo_Pacote As String, Peso As Decimal, comprimento As Decimal, largura As Decimal,
                               altura As Decimal, Volumes As Integer) As DataTable
        ' Flattens Cotar's quotes into a DataTable with one row per service.
        Dim dt As New DataTable()
        For Each col In {"Servico", "ModoFaturacao", "TabelaGeral", "Zona", "Erros"}
            dt.Columns.Add(col, GetType(String))
        Next
        For Each col In {"PesoTaxavel", "Valor", "TaxaCombustivel", "ValorFinal"}
            dt.Columns.Add(col, GetType(Decimal))
        Next
        For Each c In Cotar(Cliente, Pais, Tipo_Pacote, Volumes, Peso, comprimento, largura, altura)
            ' The values follow the column order, so a new column needs a value in the same
            ' position here.
            dt.Rows.Add(c.Servico, c.ModoFaturacao, c.TabelaGeral, c.Zona, c.Erros, c.PesoTaxavel, c.Valor, c.TaxaCombustivel, c.ValorFinal)
        Next
        Return dt
    End Function

End Class
