-- Logistics and operations: boxes, packing lists, dispatch orders, pickups, vehicles, complaints,
-- scan sessions, background tasks, SMS, export requests and sales meetings.
CREATE TABLE IF NOT EXISTS Posicoes_Logisticas (Posicao_Logistica TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Caixas (
    Caixa GUID PRIMARY KEY, Cliente TEXT, Localizador TEXT, PackingList TEXT, PedidoCliente TEXT, Barcode TEXT,
    Posicao_Logistica TEXT, Data DATETIME, DataPicagem DATETIME, Pedido_Expedicao GUID, Carta_Porte TEXT, DataSaida DATETIME);
CREATE TABLE IF NOT EXISTS PackingLists (
    PackingList TEXT PRIMARY KEY, Cliente TEXT, Data DATETIME, Entrada BOOLEAN NOT NULL DEFAULT 0,
    Fechada BOOLEAN NOT NULL DEFAULT 0, BarcodeFecho TEXT, DataFecho DATETIME, DataEnvio DATETIME);
-- Goods-in lines of a packing list: the boxes the client announces.
CREATE TABLE IF NOT EXISTS EntradasCaixa (
    Linha INTEGER PRIMARY KEY AUTOINCREMENT, PackingList TEXT, Localizador TEXT, PedidoCliente TEXT, NCaixas INTEGER,
    Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS BarCodesPedidoCliente (Cliente TEXT, Barcode TEXT, PedidoCliente TEXT, PRIMARY KEY (Cliente, Barcode));
CREATE TABLE IF NOT EXISTS LogisticaModelos (Modelo INTEGER PRIMARY KEY, Tipo INTEGER, Nome TEXT);
CREATE TABLE IF NOT EXISTS Pedidos_Expedicao (
    Pedido_Expedicao GUID PRIMARY KEY, Numero BIGINT, Cliente TEXT, Referencia TEXT, Empresa TEXT, Servico TEXT,
    Estado INTEGER, Data DATETIME, Observacoes TEXT, Operador TEXT, DataFinalizacao DATETIME, DataEnvio DATETIME);
CREATE TABLE IF NOT EXISTS Pedidos_Expedicao_Localizadores (Pedido_Expedicao GUID, Localizador TEXT, NCaixas INTEGER, Picadas INTEGER);
CREATE TABLE IF NOT EXISTS Pedidos_Expedicao_Estados (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, Pedido_Expedicao GUID, Estado INTEGER, Data DATETIME, Operador TEXT, DataEnvio DATETIME);
-- Addresses of dispatch orders and pickups (Dono = their key, Papel = which address).
CREATE TABLE IF NOT EXISTS MoradasLogistica (
    Dono GUID, Papel TEXT, Nome TEXT, Contacto TEXT, Morada1 TEXT, Morada2 TEXT, CodigoPostal TEXT, Cidade TEXT, Pais TEXT, Estado TEXT, Telefone TEXT,
    Email TEXT, PRIMARY KEY (Dono, Papel));
CREATE TABLE IF NOT EXISTS Recolhas (
    ID GUID PRIMARY KEY, Numero TEXT UNIQUE, Estado INTEGER, Tipo INTEGER, Cliente TEXT, Filial TEXT, Empresa TEXT,
    DataRecolhaPedida DATETIME, RecolhaExt TEXT, ServicoMarcado TEXT, NCaixasMarcadas INTEGER, Carta_Porte TEXT,
    Estafeta TEXT, Rota TEXT, Lida BOOLEAN NOT NULL DEFAULT 0, DataLeitura DATETIME, OperadorLeitura TEXT, Operador TEXT,
    Observacoes TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS RecolhasVolumes (Recolha GUID, Tipo TEXT, Descricao TEXT, Peso DECIMAL, Volumes INTEGER);
CREATE TABLE IF NOT EXISTS RecolhasTiposVolume (Tipo TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS RecolhasHistorico (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, Recolha GUID, Data DATETIME, Operador TEXT, Estado INTEGER, Estafeta TEXT, Motivo TEXT);
-- The default courier of a route, used for new pickups of that route.
CREATE TABLE IF NOT EXISTS RecolhasRotasEstafetas (Rota TEXT PRIMARY KEY, Estafeta TEXT, Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS Viaturas (Matricula TEXT PRIMARY KEY, Descricao TEXT, Filial TEXT, Operacional BOOLEAN NOT NULL DEFAULT 1);
CREATE TABLE IF NOT EXISTS ViaturasAbastecimentos (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, Viatura TEXT, Operador TEXT, Data DATETIME, KMs INTEGER, Valor DECIMAL,
    Litros DECIMAL, ValorAdBlue DECIMAL, LitrosAdBlue DECIMAL, Posto INTEGER);
CREATE TABLE IF NOT EXISTS PostosAbastecimento (Posto INTEGER PRIMARY KEY, Nome TEXT);
CREATE TABLE IF NOT EXISTS ViaturasUso (ID INTEGER PRIMARY KEY AUTOINCREMENT, Viatura TEXT, Operador TEXT, Data DATETIME, KMs INTEGER);
CREATE TABLE IF NOT EXISTS ViaturasTiposManutencao (Tipo TEXT PRIMARY KEY);
CREATE TABLE IF NOT EXISTS Reclamacoes (
    ID GUID PRIMARY KEY, Numero BIGINT, Carta_Porte TEXT, Data DATETIME, TipoId TEXT, TipoEmbalagemId TEXT, Descricao TEXT,
    Operador TEXT, Fechada BOOLEAN NOT NULL DEFAULT 0, DataFecho DATETIME, ObservacoesFecho TEXT, OperadorFecho TEXT);
CREATE TABLE IF NOT EXISTS TiposReclamacao (Tipo INTEGER PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS ReclamacoesAnexos (
    Anexo INTEGER PRIMARY KEY AUTOINCREMENT, Reclamacao GUID, Numero BIGINT, Nome TEXT, Caminho TEXT, Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS SessoesPicagem (
    Sessao TEXT PRIMARY KEY, Empresa TEXT, Filial TEXT, Operador TEXT, Data DATETIME, Fechada BOOLEAN NOT NULL DEFAULT 0, DataFecho DATETIME);
CREATE TABLE IF NOT EXISTS SessoesPicagemLeituras (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, Sessao TEXT, CartaPorte TEXT, BarCode TEXT, Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS SessoesPicagemCaixas (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, Sessao TEXT, CartaPorte TEXT, Barcode TEXT, Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS SessoesPicagemErros (
    ID INTEGER PRIMARY KEY AUTOINCREMENT, Sessao TEXT, Barcode TEXT, Erro TEXT, Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS Tasks (
    ID GUID PRIMARY KEY, Tipo TEXT, Parametros TEXT, Schedule GUID, DataAgendada DATETIME, DataInicio DATETIME,
    DataFim DATETIME, Sucesso BOOLEAN NOT NULL DEFAULT 0, Resultado TEXT, Arquivada BOOLEAN NOT NULL DEFAULT 0, Operador TEXT);
CREATE TABLE IF NOT EXISTS TransTalkTipos (Tipo TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS TalkSchedules (
    ID GUID PRIMARY KEY, Tipo TEXT, Descricao TEXT, Parametros TEXT, IntervaloMinutos INTEGER, ProximaExecucao DATETIME,
    Ativo BOOLEAN NOT NULL DEFAULT 1, Operador TEXT);
-- Outgoing SMS, kept for whatever sends them: there is no gateway here, so nothing marks one as delivered.
CREATE TABLE IF NOT EXISTS SmsEnviar (ID INTEGER PRIMARY KEY AUTOINCREMENT, Telefone TEXT, Mensagem TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS PedidosExportacao (
    Pedido BIGINT PRIMARY KEY, Modelo INTEGER, Empresa TEXT, Operador TEXT, Data DATETIME, DataEnvio DATETIME, Erros TEXT);
CREATE TABLE IF NOT EXISTS PedidosExportacaoCartas (Pedido BIGINT, CartaPorte TEXT);
CREATE TABLE IF NOT EXISTS Reunioes (
    ID GUID PRIMARY KEY, Entidade GUID, Comercial GUID, Data DATETIME, Tipo TEXT, Metodo TEXT, Observacoes TEXT, Operador TEXT);
CREATE TABLE IF NOT EXISTS ReunioesTipos (Tipo TEXT PRIMARY KEY);
CREATE TABLE IF NOT EXISTS ReunioesMetodos (Metodo TEXT PRIMARY KEY);
