' Chooses which UPS account bills a shipment (carta de porte) and fills in its third-party and
' customs-duty billing details. It then sends the shipment to the UPS integration and stores the
' labels that come back. The choice is made by a fixed sequence of rule blocks, and each block
' reads and overwrites the same two fields, umUtilizador.UPS_Conta and
' umaCarta_Porte.ContaTerceiros, so every later block sees what earlier ones chose. The first
' blocks put parcels within size and weight caps on 1A559W, later blocks move oversize or
' extended-zone parcels from 1A559W to 4778V7, and the last blocks handle shipments billed to
' Y6W565. The settled accounts are then resolved against getContasUPS and the user's own accounts,
' validated, and passed with the Operacao callback to ServiceUPS.InsertAsync.
Imports Classes
Imports DAL

Partial Public Class bllCartas_Porte : Inherits bllBase

    ''' <summary>
    ''' Both objects passed in are changed in place, so the caller sees the chosen accounts and
    ''' payment types after return. Operacao either runs on its own when the user has no UPS
    ''' account, or is handed to InsertAsync as a callback. Etiqueta is forwarded unchanged to
    ''' InsertAsync.
    ''' </summary>
    Private Shared Sub InserirUPS_OLD(ByVal umaCarta_Porte As clsCartas_Porte, ByVal Operacao As Action, ByVal umUtilizador As clsUtilizadores, ByVal Etiqueta As TipoEtiqueta)
        ' The null check comes before any field is read or written, so a missing user leaves the
        ' shipment exactly as it was.
        If umUtilizador Is Nothing Then Throw New Exception("O cliente não foi encontrado!")

        ' With no UPS account on the user, no rule block, account lookup, numbering or UPS call
        ' runs: Operacao is invoked once and no label is stored.
        If String.IsNullOrEmpty(umUtilizador.UPS_Conta) Then
            Operacao.Invoke()
            Exit Sub
        End If

        ' Every rule block from here down to the Y6W565 blocks runs only when PagamentoPortes is
        ' Pago. The Y6W565 blocks key on ContaTerceiros and the service name instead.
        If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            ' Girth per package is 2×Altura + 2×Largura, summed over all packages; the tests below
            ' add TotalComprimento to it to get length plus girth. Example: one package 30 high,
            ' 20 wide and 40 long gives 60 + 40 + 40 = 140, under the 274 cap.
            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            ' The extended-zone flag comes from the DAL, keyed on destination postal code, city
            ' and country. Every block below re-reads it and recomputes the package totals from
            ' the same Pacotes, so all blocks test the same shipment data.
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            'FemaStandard / Peso inferior a 32 Kg / Dimensão maior é inferior a 274 cm / Comprimento inferior a 105 cm / Largura inferior a 105 cm / Altura inferior a 105 cm
            If umaCarta_Porte.Servico.ToLower = "femastandard" _
                AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                AndAlso umaCarta_Porte.Total_Pacotes = 1 _
                AndAlso umaCarta_Porte.Total_Kgs <= 32 _
                AndAlso zonaExtentida = False _
                AndAlso (TotalSoma + TotalComprimento) < 274 _
                AndAlso TotalComprimento <= 105 _
                AndAlso TotalLargura <= 105 _
                AndAlso TotalAltura <= 105 Then

                'Conta portes pagos

                umUtilizador.UPS_Conta = "1A559W"
                ' Reached only by a FemaStandard shipment with one package and at most 32 kg,
                ' outside an extended zone and within the size caps, whose user is not on Y5523Y.
                ' ContaTerceiros is set to the same account as the user so the two stay in step.
                umaCarta_Porte.ContaTerceiros = "1A559W"
            ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then
                'Conta normal do cliente
                umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                ' Fallback when the FemaStandard test fails: the account on the service's ficha
                ' replaces both fields, but only when it is non-empty. Otherwise the values from
                ' before this block stay as they were.
                umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS
            End If
        End If

        ' Every Pago block ends with the same ficha fallback. So when a block's service tests fail
        ' and Servico_Ficha.ContaUPS is set, the account an earlier block chose is replaced. An
        ' earlier choice survives a later block only when the ficha account is empty or the later
        ' block selects the same account again.
        If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago Then
            'EuroSaver / Peso até 0.5 Kg / Documentos

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            ' Only the day of the month of Data is tested. Days 1–8 and 17–24 use the 5 kg parcel
            ' caps below, and any other day, such as 12 or 30, goes to the Else branch with 10 kg
            ' caps.
            If (umaCarta_Porte.Data.Day >= 1 AndAlso umaCarta_Porte.Data.Day <= 8) OrElse (umaCarta_Porte.Data.Day >= 17 AndAlso umaCarta_Porte.Data.Day <= 24) Then
                'Entre dia 1 a 8, e de 17 a 24 de cada mês
                If umaCarta_Porte.Servico.ToLower = "eurosaver" _
                    AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                    AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                    AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper = "LTR" _
                    AndAlso zonaExtentida = False _
                    AndAlso Convert.ToDouble(umaCarta_Porte.Total_Kgs) <= 0.5 _
                    AndAlso {"ES", "AT", "BE", "DE", "FR", "GB", "IT", "LU", "MC", "NL", "SF", _
                             "CZ", "HR", "HU", "PL", "SI", "BG", "CY", "EE", "LT", "LV", "MT", "RO", "AL", "BA", "BR", "BY", "KG", "KZ", "LY", "MA", "MD", "ME", "MK", "MZ", "RS", "RU", "TJ", "TM", "TR", "UA", "UZ", "AE", "AR", "AU", "BH", "CL", "CM", "CN", "CV", "EG", "GA", "HK", _
                            "HT", "ID", "IL", "IN", "IQ", "JO", "JP", "KR", "KW", "LB", "MR", "MX", "MY", "NG", "NZ", "PE", "PH", "PS", "SA", "SG", "SK", "SN", "TH", "TN", "VE", "ZA", "AF", "AG", "AI", "AM", "AO", "AS", "AW", "AZ", "BB", "BD", "BF", "BI", "BJ", "BL", "BM", "BN", "BO", "BQ", "BS",
                            "BT", "BW", "BZ", "CD", "CF", "CG", "CI", "CK", "CO", "CR", "CU", "CW", "DJ", "DM", "DO", "EC", "ER", "ET", "FJ", "FM", "GD", "GE", "GF", "GH", "GM", "GN", "GP", "GQ", "GT", "GU", "GY", "HN", "JM", "KE", "KH", "KI", "KM", "KN", "KY", "LA", "LC", "LK", "LR", "LS",
                            "MG", "MH", "ML", "MM", "MN", "MO", "MP", "MQ", "MS", "MU", "MV", "MW", "NA", "NC", "NE", "NI", "NP", "OM", "PA", "PF", "PG", "PK", "PW", "PY", "QA", "RE", "RW", "SB", "SC", "SL", "SR", "SV", "SX", "SZ", "TC", "TD", "TG", "TL", "TO", "TT", "TV", "TZ", "UG", "UY",
                            "VC", "VG", "VI", "VN", "VU", "WF", "WS", "YE", "YT", "ZM", "ZW"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) Then
                    ' LTR shipments of at most 0.5 kg to a listed destination country, outside an
                    ' extended zone, go to 1A559W unless the user is already on Y5523Y or Y6W565.
                    ' The country test upper-cases PaisDestinatario first, so lowercase codes
                    ' still match.
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = "1A559W"
                ElseIf umaCarta_Porte.Servico.ToLower = "eurosaver" _
                    AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                    AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                    AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper <> "LTR" _
                    AndAlso zonaExtentida = False _
                    AndAlso umaCarta_Porte.Total_Kgs <= 5 _
                    AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 5 _
                    AndAlso umaCarta_Porte.PaisDestinatario.ToUpper <> "CH" _
                    AndAlso umaCarta_Porte.PaisDestinatario.ToUpper <> "IC" _
                    AndAlso (TotalSoma + TotalComprimento) < 274 _
                    AndAlso TotalComprimento <= 105 _
                    AndAlso TotalLargura <= 105 _
                    AndAlso TotalAltura <= 105 Then

                    ' Non-LTR parcels need both the declared weight and the larger of declared and
                    ' volumetric weight to be at most 5 kg. Example: Total_Kgs 3 with a PesoV sum
                    ' of 6 gives Max 6, which fails here, and the parcel drops through to the
                    ' ficha fallback.
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = "1A559W"
                ElseIf umaCarta_Porte.Servico.ToLower = "eurosaver" _
                    AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                    AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                    AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper <> "LTR" _
                    AndAlso zonaExtentida = False _
                    AndAlso umaCarta_Porte.Total_Kgs <= 5 _
                    AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 5 _
                    AndAlso {"CH"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                    AndAlso umaCarta_Porte.Total_Pacotes = "1" _
                    AndAlso (TotalSoma + TotalComprimento) < 274 _
                    AndAlso TotalComprimento <= 105 _
                    AndAlso TotalLargura <= 105 _
                    AndAlso TotalAltura <= 105 Then

                    ' Switzerland (CH) qualifies only as a single package. A non-LTR parcel to IC
                    ' is excluded here and in the branch above, so it always ends at the ficha
                    ' fallback.
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = "1A559W"
                ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then
                    'Conta normal do cliente
                    umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                    umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS
                End If
            Else
                'Fora do intervalo de dias acima
                If umaCarta_Porte.Servico.ToLower = "eurosaver" _
                    AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                    AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                    AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper = "LTR" _
                    AndAlso zonaExtentida = False _
                    AndAlso Convert.ToDouble(umaCarta_Porte.Total_Kgs) <= 0.5 _
                    AndAlso {"ES", "AT", "BE", "DE", "FR", "GB", "IT", "LU", "MC", "NL", "SF", _
                             "CZ", "HR", "HU", "PL", "SI", "BG", "CY", "EE", "LT", "LV", "MT", "RO", "AL", "BA", "BR", "BY", "KG", "KZ", "LY", "MA", "MD", "ME", "MK", "MZ", "RS", "RU", "TJ", "TM", "TR", "UA", "UZ", "AE", "AR", "AU", "BH", "CL", "CM", "CN", "CV", "EG", "GA", "HK", _
                            "HT", "ID", "IL", "IN", "IQ", "JO", "JP", "KR", "KW", "LB", "MR", "MX", "MY", "NG", "NZ", "PE", "PH", "PS", "SA", "SG", "SK", "SN", "TH", "TN", "VE", "ZA", "AF", "AG", "AI", "AM", "AO", "AS", "AW", "AZ", "BB", "BD", "BF", "BI", "BJ", "BL", "BM", "BN", "BO", "BQ", "BS",
                            "BT", "BW", "BZ", "CD", "CF", "CG", "CI", "CK", "CO", "CR", "CU", "CW", "DJ", "DM", "DO", "EC", "ER", "ET", "FJ", "FM", "GD", "GE", "GF", "GH", "GM", "GN", "GP", "GQ", "GT", "GU", "GY", "HN", "JM", "KE", "KH", "KI", "KM", "KN", "KY", "LA", "LC", "LK", "LR", "LS",
                            "MG", "MH", "ML", "MM", "MN", "MO", "MP", "MQ", "MS", "MU", "MV", "MW", "NA", "NC", "NE", "NI", "NP", "OM", "PA", "PF", "PG", "PK", "PW", "PY", "QA", "RE", "RW", "SB", "SC", "SL", "SR", "SV", "SX", "SZ", "TC", "TD", "TG", "TL", "TO", "TT", "TV", "TZ", "UG", "UY",
                            "VC", "VG", "VI", "VN", "VU", "WF", "WS", "YE", "YT", "ZM", "ZW"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) Then
                    ' The letter rule outside the day windows is identical to the one inside them;
                    ' only the parcel weight caps differ between the two windows.
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = "1A559W"
                ElseIf umaCarta_Porte.Servico.ToLower = "eurosaver" _
                    AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                    AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                    AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper <> "LTR" _
                    AndAlso zonaExtentida = False _
                    AndAlso umaCarta_Porte.Total_Kgs <= 10 _
                    AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 10 _
                    AndAlso umaCarta_Porte.PaisDestinatario.ToUpper <> "CH" _
                    AndAlso umaCarta_Porte.PaisDestinatario.ToUpper <> "IC" _
                    AndAlso (TotalSoma + TotalComprimento) < 274 _
                    AndAlso TotalComprimento <= 105 _
                    AndAlso TotalLargura <= 105 _
                    AndAlso TotalAltura <= 105 Then

                    ' Outside the day windows the parcel caps are 10 kg instead of 5. Example: a 7
                    ' kg parcel on day 12 is assigned here, while the same parcel on day 5 fails
                    ' the 5 kg test above and goes to the ficha fallback.
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = "1A559W"
                ElseIf umaCarta_Porte.Servico.ToLower = "eurosaver" _
                    AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                    AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                    AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper <> "LTR" _
                    AndAlso zonaExtentida = False _
                    AndAlso umaCarta_Porte.Total_Kgs <= 10 _
                    AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 10 _
                    AndAlso {"CH"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                    AndAlso umaCarta_Porte.Total_Pacotes = "1" _
                    AndAlso (TotalSoma + TotalComprimento) < 274 _
                    AndAlso TotalComprimento <= 105 _
                    AndAlso TotalLargura <= 105 _
                    AndAlso TotalAltura <= 105 Then

                    ' Single-package CH parcels within the same 10 kg and size caps also go to
                    ' 1A559W.
                    umUtilizador.UPS_Conta = "1A559W"
                    umaCarta_Porte.ContaTerceiros = "1A559W"
                ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then
                    'Conta normal do cliente
                    umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                    umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS
                End If
            End If
        End If


        If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            If umaCarta_Porte.Servico.ToLower = "euroexpress" _
                AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper <> "LTR" _
                AndAlso zonaExtentida = False _
                AndAlso umaCarta_Porte.Total_Kgs <= 35 _
                AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 35 _
                AndAlso (TotalSoma + TotalComprimento) < 274 _
                AndAlso TotalComprimento <= 105 _
                AndAlso TotalLargura <= 105 _
                AndAlso TotalAltura <= 105 _
                AndAlso Not {"GB", "SF", "WL", "IC"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                AndAlso Not {"729", "8151", "805", "A805"}.Contains(umaCarta_Porte.Cliente) Then

                ' EuroExpress non-LTR parcels of up to 35 kg, declared and volumetric, within the
                ' size caps go to 1A559W. The destination must not be GB, SF, WL or IC, and the
                ' Cliente must not be one of the four listed codes.
                umUtilizador.UPS_Conta = "1A559W"
                umaCarta_Porte.ContaTerceiros = "1A559W"
            ElseIf umaCarta_Porte.Servico.ToLower = "euroexpress" _
                AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
                AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
                AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper <> "LTR" _
                AndAlso zonaExtentida = False _
                AndAlso umaCarta_Porte.Total_Kgs <= 35 _
                AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 35 _
                AndAlso (TotalSoma + TotalComprimento) < 274 _
                AndAlso TotalComprimento <= 105 _
                AndAlso TotalLargura <= 105 _
                AndAlso TotalAltura <= 105 _
                AndAlso umaCarta_Porte.Total_Pacotes = "1" _
                AndAlso {"CH"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                AndAlso Not {"729", "8151", "805", "A805"}.Contains(umaCarta_Porte.Cliente) Then

                'Conta portes pagos

                umUtilizador.UPS_Conta = "1A559W"
                umaCarta_Porte.ContaTerceiros = "1A559W"
            ElseIf umaCarta_Porte.Servico.ToLower = "euroexpress" _
            AndAlso umUtilizador.UPS_Conta <> "Y5523Y" _
            AndAlso umUtilizador.UPS_Conta <> "Y6W565" _
            AndAlso umaCarta_Porte.Tipo_Pacote.ToUpper = "LTR" _
            AndAlso zonaExtentida = False _
            AndAlso (umaCarta_Porte.Total_Kgs Or Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico)) <= 0.5 _
            AndAlso {"ES", "AT", "BE", "DE", "FR", "IT", "LU", "MC", "NL", "CZ", "HR", "HU", "PL", "SI", "SK", "BG", "CY", "EE", "LT", "LV", "MT", "RO", "AL", "BA", "BR", "BY", "DZ", "KG", "KV", "KZ", "MA", "MD", "ME", "MK", "RS", "RU", _
                    "TR", "UA", "AE", "AR", "AU", "BH", "CL", "CN", "EG", "HK", "ID", "IL", "IN", "JO", "JP", "KW", "LB", "MR", "MX", "MY", "NG", "NZ", "PE", "PH", "RU", "SA", "SG", "SN", "TH", "TN", "TW", "ZA", "AM", "AS", "BB", "BM", "BN", _
                    "BO", "BS", "BT", "CO", "CR", "DO", "EC", "FJ", "FM", "GE", "GF", "GM", "GP", "GT", "HN", "JM", "KE", "KH", "KN", "LA", "LC", "LK", "MM", "MO", "MP", "MU", "MV", "MW", "NA", "NC", "NE", "NP", "OM", "PA", "PF", _
                    "PG", "PK", "QA", "RE", "SB", "SP", "SR", "SW", "TA", "TT", "VN", "VU", "WF", "WS"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) Then

                ' EuroExpress LTR shipments outside an extended zone to a listed destination
                ' country also go to 1A559W.
                umUtilizador.UPS_Conta = "1A559W"
                umaCarta_Porte.ContaTerceiros = "1A559W"
            ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then
                'Conta normal do cliente
                umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS
            End If
        End If

        If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            If umaCarta_Porte.Servico.ToLower = "femastandard" _
            AndAlso umUtilizador.UPS_Conta = "1A559W" _
            AndAlso ((umaCarta_Porte.Total_Kgs <= 40 AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 40 AndAlso (TotalSoma + TotalComprimento) <= 3) = False OrElse zonaExtentida = True) Then

                ' A FemaStandard shipment already on 1A559W moves to 4778V7 when the zone is
                ' extended or the grouped limit test is False. Example: Total_Kgs 45 fails the 40
                ' kg cap, so the group is False and the shipment moves.
                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then
                'Conta normal do cliente
                umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                ' This fallback also fires for any shipment whose service is not FemaStandard,
                ' using the same ficha rule as the blocks above.
                umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS
            End If
        End If

        If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            If umaCarta_Porte.Servico.ToLower = "eurosaver" _
            AndAlso umUtilizador.UPS_Conta = "1A559W" _
            AndAlso {"IC"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) Then

                ' EuroSaver shipments to IC that are on 1A559W always move to 4778V7, with no
                ' weight or size test.
                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf umaCarta_Porte.Servico.ToLower = "eurosaver" _
                AndAlso umUtilizador.UPS_Conta = "1A559W" _
                AndAlso {"CH"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                AndAlso umaCarta_Porte.Total_Pacotes > 1 Then

                ' CH shipments move when they have more than one package. The next branch moves
                ' single-package CH shipments only when they are in an extended zone.
                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf (umaCarta_Porte.Servico.ToLower = "eurosaver" _
                    AndAlso umUtilizador.UPS_Conta = "1A559W" _
                    AndAlso {"CH"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                    AndAlso umaCarta_Porte.Total_Pacotes = 1) _
                AndAlso zonaExtentida = True Then

                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf umaCarta_Porte.Servico.ToLower = "eurosaver" _
                AndAlso umUtilizador.UPS_Conta = "1A559W" _
                AndAlso umaCarta_Porte.PaisDestinatario.ToUpper <> "CH" _
                AndAlso umaCarta_Porte.PaisDestinatario.ToUpper <> "IC" _
                AndAlso ((umaCarta_Porte.Total_Kgs < 60 _
                        AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) < 60 _
                        AndAlso (TotalSoma + TotalComprimento) <= 3) = False _
                    OrElse zonaExtentida = True) Then

                ' For other destinations the move happens when any of the 60 kg caps or the size
                ' test fails, or when the zone is extended. Example: 65 kg actual weight fails
                ' Total_Kgs < 60, so the group is False and the shipment moves.
                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then
                'Conta normal do cliente
                umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS
            End If
        End If


        If umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            If umaCarta_Porte.Servico.ToLower = "euroexpress" _
                AndAlso umUtilizador.UPS_Conta = "1A559W" _
                AndAlso {"GB", "SF", "WL", "IC"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) Then

                ' EuroExpress destinations GB, SF, WL and IC are the same four excluded when
                ' 1A559W was assigned. A shipment already on 1A559W to any of them is moved
                ' unconditionally.
                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf umaCarta_Porte.Servico.ToLower = "euroexpress" _
                AndAlso umUtilizador.UPS_Conta = "1A559W" _
                AndAlso {"CH"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                AndAlso umaCarta_Porte.Total_Pacotes > 1 Then

                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf (umaCarta_Porte.Servico.ToLower = "euroexpress" _
                    AndAlso umUtilizador.UPS_Conta = "1A559W" _
                    AndAlso {"CH"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                    AndAlso umaCarta_Porte.Total_Pacotes = 1) _
                AndAlso zonaExtentida = True Then
                ' CH follows the EuroSaver pattern: more than one package, or one package in an
                ' extended zone, moves the shipment to 4778V7.
                umUtilizador.UPS_Conta = "4778V7"
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf umaCarta_Porte.Servico.ToLower = "euroexpress" _
                AndAlso umUtilizador.UPS_Conta = "1A559W" _
                AndAlso Not {"CH", "GB", "SF", "WL", "IC"}.Contains(umaCarta_Porte.PaisDestinatario.ToUpper) _
                AndAlso ((umaCarta_Porte.Total_Kgs < 60 _
                        AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) < 60 _
                        AndAlso (TotalSoma + TotalComprimento) <= 3) = False _
                    OrElse zonaExtentida = True) Then

                'Conta pagto por cliente
                umUtilizador.UPS_Conta = "4778V7"
                ' Remaining EuroExpress destinations move when a 60 kg cap or the size test fails,
                ' or when the zone is extended, exactly as in the EuroSaver block.
                umaCarta_Porte.ContaTerceiros = "4778V7"
            ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then
                'Conta normal do cliente
                umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS
            End If

        End If

        ' This block and the two after it run after all Pago blocks, so they see ContaTerceiros as
        ' those blocks left it. They need it to equal Y6W565 whatever the payment type.
        If umaCarta_Porte.ContaTerceiros = "Y6W565" AndAlso umaCarta_Porte.Servico.ToLower = "femastdcaixa" Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            If umaCarta_Porte.Servico.ToLower = "femastdcaixa" _
                AndAlso umUtilizador.UPS_Conta = "1A559W" _
                AndAlso umUtilizador.ContaTerceiros = "Y6W565" Then

                umUtilizador.UPS_Conta = "1A559W"
                umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago
                ' When the user is on 1A559W and the user's own ContaTerceiros is Y6W565, the
                ' shipment becomes Pago and its ContaTerceiros is emptied. The empty value is
                ' refilled from UPS_Conta further down, so it ends as 1A559W.
                umaCarta_Porte.ContaTerceiros = ""

            ElseIf Not String.IsNullOrEmpty(umaCarta_Porte.Servico_Ficha.ContaUPS) Then

                'Conta normal do cliente
                umUtilizador.UPS_Conta = umaCarta_Porte.Servico_Ficha.ContaUPS
                ' Without a match, the ficha account replaces both fields when it is non-empty, as
                ' in the earlier fallbacks.
                umaCarta_Porte.ContaTerceiros = umaCarta_Porte.Servico_Ficha.ContaUPS

            End If
        End If

        If umaCarta_Porte.ContaTerceiros = "Y6W565" AndAlso umaCarta_Porte.Servico.ToLower = "eurosaver" Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            ' A EuroSaver shipment to US qualifies when both the declared weight and the larger of
            ' declared and volumetric weight are between 1.5 and 18 kg. Example: Total_Kgs 2 with
            ' a PesoV sum of 20 gives Max 20, which is over 18, so the Else branch runs.
            If umUtilizador.UPS_Conta = "1A559W" _
                AndAlso umUtilizador.ContaTerceiros = "Y6W565" _
                AndAlso Convert.ToDouble(umaCarta_Porte.Total_Kgs) >= 1.5 _
                AndAlso Convert.ToDouble(Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico)) >= 1.5 _
                AndAlso umaCarta_Porte.Total_Kgs <= 18 _
                AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 18 _
                AndAlso umaCarta_Porte.PaisDestinatario.ToUpper = "US" Then

                umUtilizador.UPS_Conta = "1A559W"
                umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago
                umaCarta_Porte.ContaTerceiros = ""
            Else
                umUtilizador.UPS_Conta = umUtilizador.UPS_Conta
                ' In the Else branch the shipment takes the user's PagamentoPortes and
                ' ContaTerceiros, so what the user has on record decides payment and billing for
                ' this shipment.
                umaCarta_Porte.PagamentoPortes = umUtilizador.PagamentoPortes
                umaCarta_Porte.ContaTerceiros = umUtilizador.ContaTerceiros

            End If

        End If

        If umaCarta_Porte.ContaTerceiros = "Y6W565" AndAlso umaCarta_Porte.Servico.ToLower = "euroexpress" Then

            Dim TotalPesoVolumetrico As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.PesoV)
            Dim zonaExtentida As Boolean = dalCartas_Porte.GetInstance.getSeZonaExtentidaUPS(umaCarta_Porte.CodigoPostalDestinatario, umaCarta_Porte.CidadeDestinatario, umaCarta_Porte.PaisDestinatario)

            Dim TotalSoma As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) ((x.Altura * 2)) + (x.Largura * 2))
            Dim TotalComprimento As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Comprimento)
            Dim TotalLargura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Largura)
            Dim TotalAltura As Decimal = umaCarta_Porte.Pacotes.Sum(Function(x) x.Altura)

            ' The EuroExpress US rule uses a range of 0.5 to 22 kg on both the declared and the
            ' volumetric-or-declared weight. A match clears ContaTerceiros and marks the shipment
            ' Pago, as in the EuroSaver case.
            If umUtilizador.UPS_Conta = "1A559W" _
            AndAlso umUtilizador.ContaTerceiros = "Y6W565" _
            AndAlso {"1A559W", "4778V7", "4792V5", "Y6W565"}.Contains(umaCarta_Porte.ContaTerceiros) _
            AndAlso Convert.ToDouble(umaCarta_Porte.Total_Kgs) >= 0.5 _
            AndAlso Convert.ToDouble(Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico)) >= 0.5 _
            AndAlso umaCarta_Porte.Total_Kgs <= 22 _
            AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 22 _
            AndAlso umaCarta_Porte.PaisDestinatario.ToUpper = "US" Then

                umUtilizador.UPS_Conta = "1A559W"
                umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Pago
                umaCarta_Porte.ContaTerceiros = ""
            ElseIf Not {"1A559W", "4778V7", "4792V5", "Y6W565"}.Contains(umaCarta_Porte.ContaTerceiros) _
                AndAlso Convert.ToDouble(umaCarta_Porte.Total_Kgs) >= 0.5 _
                AndAlso Convert.ToDouble(Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico)) >= 0.5 _
                AndAlso umaCarta_Porte.Total_Kgs <= 22 _
                AndAlso Math.Max(umaCarta_Porte.Total_Kgs, TotalPesoVolumetrico) <= 22 Then

                umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Terceiros
                umaCarta_Porte.ContaTerceiros = umaCarta_Porte.ContaTerceiros
                umaCarta_Porte.PagamentoDespesasAlfandegarias = umaCarta_Porte.PagamentoDespesasAlfandegarias
                umaCarta_Porte.PagamentoDespesasAlfandegariasConta = umaCarta_Porte.PagamentoDespesasAlfandegariasConta

            End If

        End If

        ' Cliente 8111 with Contra_Reembolso is forced onto third-party payment with Y6W565, and
        ' the user is put on 1A559W. This runs after the Y6W565 blocks, so those rules are not
        ' applied to the new value.
        If umaCarta_Porte.Cliente = "8111" And umaCarta_Porte.Contra_Reembolso = True And umaCarta_Porte.ContaTerceiros <> "Y6W565" Then
            umUtilizador.UPS_Conta = "1A559W"
            umaCarta_Porte.PagamentoPortes = PagamentoPortesTipo.Terceiros
            umaCarta_Porte.ContaTerceiros = "Y6W565"
        End If

        ' An empty ContaTerceiros at this point, including one cleared by the Y6W565 blocks, is
        ' filled from the user's final UPS_Conta. This guarantees a billing account before the
        ' lookup.
        If String.IsNullOrEmpty(umaCarta_Porte.ContaTerceiros) Then
            umaCarta_Porte.ContaTerceiros = umUtilizador.UPS_Conta
        End If

        Dim ContasTerceiros As New clsContaTerceiros
        Dim ContasTerceiros_Dest As clsContaTerceiros = Nothing

        ' The billing account is looked up in getContasUPS by exact, case-sensitive match on both
        ' account and country. The country is the one already on the shipment, so a wrong
        ' ContaTerceirosPais makes the lookup miss.
        Dim ContaTerceiros_ As clsContaTerceiros = (From x As clsContaTerceiros In getContasUPS Where String.Equals(x.Conta, umaCarta_Porte.ContaTerceiros) AndAlso String.Equals(x.Pais, umaCarta_Porte.ContaTerceirosPais)).FirstOrDefault
        ' ContaAlfandega_ is looked up here, with the final UPS_Conta and the duties country
        ' already on the shipment. It is used only when duties are Pago.
        Dim ContaAlfandega_ As clsContaTerceiros = (From x As clsContaTerceiros In getContasUPS Where String.Equals(x.Conta, umUtilizador.UPS_Conta) AndAlso String.Equals(x.Pais, umaCarta_Porte.PagamentoDespesasAlfandegariasPais)).FirstOrDefault

        ' The user's own third-party accounts are tried only when getContasUPS has no match, so an
        ' entry in the shared list wins when both contain it.
        If ContaTerceiros_ Is Nothing Then ContaTerceiros_ = (From x As clsContaTerceiros In umUtilizador.ContasTerceiros Where String.Equals(x.Conta, umaCarta_Porte.ContaTerceiros) AndAlso String.Equals(x.Pais, umaCarta_Porte.ContaTerceirosPais)).FirstOrDefault

        ' When neither list matches, the shipment keeps whatever postal code and country it
        ' already had, and the checks below decide whether those are enough.
        If ContaTerceiros_ IsNot Nothing Then
            umaCarta_Porte.ContaTerceiros = ContaTerceiros_.Conta
            umaCarta_Porte.ContaTerceirosCodigoPostal = ContaTerceiros_.CodigoPostal
            umaCarta_Porte.ContaTerceirosPais = ContaTerceiros_.Pais
        End If

        ' This billing object holds values copied from the shipment and is what InsertAsync
        ' receives as the third-party account.
        ContasTerceiros.Conta = umaCarta_Porte.ContaTerceiros
        ContasTerceiros.CodigoPostal = umaCarta_Porte.ContaTerceirosCodigoPostal
        ContasTerceiros.Pais = umaCarta_Porte.ContaTerceirosPais

        ' These throws come before numbering and before the UPS call, so a missing billing field
        ' leaves the shipment unnumbered and with no labels.
        If String.IsNullOrEmpty(ContasTerceiros.Conta) Then Throw New Exception("Tem de especificar a conta de faturação.")
        If String.IsNullOrEmpty(ContasTerceiros.CodigoPostal) Then Throw New Exception("Tem de especificar o código postal da conta de faturação.")
        If String.IsNullOrEmpty(ContasTerceiros.Pais) Then Throw New Exception("Tem de especificar o país da conta de faturação.")

        ' When the recipient (Destinatario) pays duties, no duty account is built and
        ' ContasTerceiros_Dest stays Nothing. InsertAsync receives that Nothing.
        If Not umaCarta_Porte.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Destinatario Then

            If umaCarta_Porte.PagamentoDespesasAlfandegarias = PagamentoPortesTipo.Pago Then
                ' Pago duties are billed to the user's UPS account. The ?. operator yields Nothing
                ' when ContaAlfandega_ was not found, and the postal-code check below then throws.
                umaCarta_Porte.PagamentoDespesasAlfandegariasConta = umUtilizador.UPS_Conta
                umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal = ContaAlfandega_?.CodigoPostal
                umaCarta_Porte.PagamentoDespesasAlfandegariasPais = ContaAlfandega_?.Pais
            Else
                ' Other duty payers use the same two-step lookup as billing: first getContasUPS,
                ' then the user's own accounts, each matched on account and country.
                ContasTerceiros_Dest = (From x As clsContaTerceiros In getContasUPS Where String.Equals(x.Conta, umaCarta_Porte.PagamentoDespesasAlfandegariasConta) AndAlso String.Equals(x.Pais, umaCarta_Porte.PagamentoDespesasAlfandegariasPais)).FirstOrDefault
                If ContasTerceiros_Dest Is Nothing Then ContasTerceiros_Dest = (From x As clsContaTerceiros In umUtilizador.ContasTerceiros Where String.Equals(x.Conta, umaCarta_Porte.PagamentoDespesasAlfandegariasConta) AndAlso String.Equals(x.Pais, umaCarta_Porte.PagamentoDespesasAlfandegariasPais)).FirstOrDefault

                If ContasTerceiros_Dest IsNot Nothing Then
                    umaCarta_Porte.PagamentoDespesasAlfandegariasConta = ContasTerceiros_Dest.Conta
                    umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal = ContasTerceiros_Dest.CodigoPostal
                    umaCarta_Porte.PagamentoDespesasAlfandegariasPais = ContasTerceiros_Dest.Pais
                End If
            End If

            ' The duty object is rebuilt from the shipment fields whether or not a lookup matched,
            ' so it always carries the values now stored on the shipment.
            ContasTerceiros_Dest = New clsContaTerceiros
            ContasTerceiros_Dest.Conta = umaCarta_Porte.PagamentoDespesasAlfandegariasConta
            ContasTerceiros_Dest.CodigoPostal = umaCarta_Porte.PagamentoDespesasAlfandegariasCodigoPostal
            ContasTerceiros_Dest.Pais = umaCarta_Porte.PagamentoDespesasAlfandegariasPais

            If String.IsNullOrEmpty(ContasTerceiros_Dest.Conta) Then Throw New Exception("Tem de especificar a conta de pagamento de taxas alfandegárias.")
            If String.IsNullOrEmpty(ContasTerceiros_Dest.CodigoPostal) Then Throw New Exception("Tem de especificar o código postal da conta de pagamento de taxas alfandegárias.")
            If String.IsNullOrEmpty(ContasTerceiros_Dest.Pais) Then Throw New Exception("Tem de especificar o país da conta de pagamento de taxas alfandegárias.")
        End If


        ' getNextNumber runs only when Serie is empty, so a shipment that already has a series
        ' keeps it.
        If String.IsNullOrEmpty(umaCarta_Porte.Serie) Then getNextNumber(umaCarta_Porte)

        ' InsertAsync receives the user's final UPS account, the shipment's Servico_Ext,
        ' Operacao.Invoke as a callback, the billing and duty accounts, and the label type. Its
        ' DataTable result is disposed when the Using block ends.
        Using dtEtiquetas As DataTable = Integration.Fornecedores.UPS.ServiceUPS.InsertAsync(umaCarta_Porte, umUtilizador.UPS_Conta, umaCarta_Porte.Servico_Ext, AddressOf Operacao.Invoke, ContasTerceiros, Etiqueta, ContasTerceiros_Dest)
            ' A Nothing result stores no labels and raises no error.
            If dtEtiquetas IsNot Nothing Then
                Dim listEtiquetas As New List(Of clsEtiqueta)
                For Each row As DataRow In dtEtiquetas.Rows
                    ' One clsEtiqueta is built per returned row, from columns ID, Imagem,
                    ' CartaPorte and TipoEtiqueta. CShort and CByte throw when a value is outside
                    ' their range, and New Guid throws when the shipment ID is not in a form it
                    ' accepts.
                    Dim newEtiqueta As New clsEtiqueta
                    newEtiqueta.Carta_Porte = New Guid(umaCarta_Porte.ID)
                    newEtiqueta.Pacote = CShort(row("ID"))
                    newEtiqueta.Etiqueta = CStr(row("Imagem"))
                    newEtiqueta.Carta_Porte_Ext = CStr(row("CartaPorte"))
                    newEtiqueta.Tipo = CByte(row("TipoEtiqueta"))
                    listEtiquetas.Add(newEtiqueta)
                Next
                ' adp_aux is set to the DAL instance just before use. All rows are converted
                ' first, so a conversion failure in any row stores no labels at all.
                adp_aux = dalCartas_Porte.GetInstance
                adp_aux.Inserir_Etiquetas(listEtiquetas)
            End If
        End Using

    End Sub

End Class
