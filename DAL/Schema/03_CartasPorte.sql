-- Waybills: the waybills themselves, their packages, status events, labels, change log, UPS accounts and zones.
CREATE TABLE IF NOT EXISTS Cartas_Porte (
    ID GUID PRIMARY KEY, Serie TEXT NOT NULL, Carta_Porte INTEGER NOT NULL, CartaPorte TEXT, Data DATETIME,
    Cliente TEXT, Utilizador TEXT, Estado TEXT, Tipo TEXT, Servico TEXT, ServicoFaturacao TEXT,
    Empresa_Externa TEXT, Num_Carta_Porte_Ext TEXT, Servico_Ext TEXT, FilialDestino TEXT, ReferenciaCliente TEXT,
    Tipo_Pacote TEXT, Total_Pacotes INTEGER, Total_Kgs DECIMAL, PesoTaxavel DECIMAL, FatorVolumetrico DECIMAL,
    NomeRemetente TEXT, De TEXT, Morada1Remetente TEXT, Morada2Remetente TEXT, CodigoPostalRemetente TEXT,
    CidadeRemetente TEXT, PaisRemetente TEXT, USA_EstadoRemetente TEXT, TelefoneRemetente TEXT, EmailRemetente TEXT,
    Tipo_Destinatario TEXT, NomeDestinatario TEXT, Para TEXT, Morada1Destinatario TEXT, Morada2Destinatario TEXT,
    CodigoPostalDestinatario TEXT, CidadeDestinatario TEXT, PaisDestinatario TEXT, USA_EstadoDestinatario TEXT,
    TelefoneDestinatario TEXT, EmailDestinatario TEXT, EmailQuantumView TEXT, AccessPointID TEXT, AccessPointMoradaID GUID,
    PagamentoPortes INTEGER, ContaTerceiros TEXT, ContaTerceirosCodigoPostal TEXT, ContaTerceirosPais TEXT,
    PagamentoDespesasAlfandegarias INTEGER, PagamentoDespesasAlfandegariasConta TEXT,
    PagamentoDespesasAlfandegariasCodigoPostal TEXT, PagamentoDespesasAlfandegariasPais TEXT,
    Contra_Reembolso BOOLEAN, Valor DECIMAL, CobrancaDinheiro BOOLEAN, Pedido_Documento BOOLEAN, Pedido_Documento_Observacoes TEXT,
    Seguro BOOLEAN, Valor_Mercadoria DECIMAL, Tipo_Mercadoria_Seguro TEXT, Descricao_Mercadoria_Seguro TEXT, Estado_Seguro TEXT,
    Validacao_Seguro_Operador TEXT, Data_Validacao_Seguro DATETIME, EntregaSabado BOOLEAN, Recolha_Entrega BOOLEAN,
    Recolha_Pacotes INTEGER, Recolha_Exportada BOOLEAN, N_Recolha TEXT, CartaPorteRecolha BOOLEAN, Data_Recolha DATETIME,
    DataRecolhaFinal DATETIME, DataRecolhaInicial2 DATETIME, DataRecolhaFinal2 DATETIME, DataEntregaInicial DATETIME,
    DataEntregaFinal DATETIME, Taxa_Combustivel DECIMAL, TalnoNixAccountCode TEXT, CTTExpressoAuthenticationID GUID,
    CTTExpressoClientId TEXT, CTTExpressoContractId TEXT, CTTExpressoUserId INTEGER, AgenciaEnvialia TEXT,
    CodigoClienteEnvialia TEXT, AgenciaTipsa TEXT, CodigoClienteTipsa TEXT,
    UNIQUE (Serie, Carta_Porte));
CREATE TABLE IF NOT EXISTS CP_Pacotes (
    Carta_Porte INTEGER NOT NULL, Serie TEXT NOT NULL, Id_Pacote INTEGER NOT NULL, Descricao TEXT, Tipo_Pacote TEXT,
    Peso DECIMAL, PesoV DECIMAL, Altura DECIMAL, Largura DECIMAL, Comprimento DECIMAL, BarCode TEXT,
    PRIMARY KEY (Serie, Carta_Porte, Id_Pacote));
-- Status events of a waybill (one row per state change).
CREATE TABLE IF NOT EXISTS CP_Estados (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, Carta_Porte INTEGER NOT NULL, Serie TEXT NOT NULL, Estado TEXT, Data DATETIME,
    Observacoes TEXT, Operador TEXT, Validacao TEXT);
-- Packages documented with a carrier that keeps no number of its own (Ontime, SV).
CREATE TABLE IF NOT EXISTS CP_Pacotes_Documentados (
    Serie TEXT NOT NULL, Carta_Porte INTEGER NOT NULL, Id_Pacote INTEGER NOT NULL, Empresa TEXT NOT NULL, Data DATETIME,
    PRIMARY KEY (Serie, Carta_Porte, Id_Pacote, Empresa));
CREATE TABLE IF NOT EXISTS Etiquetas (
    Carta_Porte GUID NOT NULL, Pacote INTEGER NOT NULL, Etiqueta TEXT, Carta_Porte_Ext TEXT, Tipo INTEGER);
-- Change log of a waybill.
CREATE TABLE IF NOT EXISTS CartaPorteLog (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, CartaPorte GUID, Serie TEXT, Carta_Porte INTEGER, Data DATETIME,
    Operador TEXT, Descricao TEXT);
CREATE TABLE IF NOT EXISTS ContasUPS (Conta TEXT NOT NULL, CodigoPostal TEXT NOT NULL, Pais TEXT NOT NULL, PRIMARY KEY (Conta, CodigoPostal, Pais));
-- UPS extended delivery areas: a postcode range of a country, optionally one city.
CREATE TABLE IF NOT EXISTS ZonasExtendidasUPS (Pais TEXT NOT NULL, CodigoPostalInicial TEXT NOT NULL, CodigoPostalFinal TEXT NOT NULL, Cidade TEXT);
