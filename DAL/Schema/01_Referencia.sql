-- Reference data: zones, postcodes, addresses, countries, states, lookups, configuration.
CREATE TABLE IF NOT EXISTS Cargos (Cargo TEXT PRIMARY KEY, Descricao TEXT);

-- Zones (bllZonas and Zonas read and write the same rows) and their prices.
CREATE TABLE IF NOT EXISTS TiposZona (TipoZona TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Zonas (Zona TEXT PRIMARY KEY, Descricao TEXT, TipoZona TEXT);
CREATE TABLE IF NOT EXISTS Zonas_Paises (Servico TEXT NOT NULL, Pais TEXT NOT NULL, Cliente TEXT NOT NULL DEFAULT '', Zona TEXT,
  PRIMARY KEY (Servico, Pais, Cliente));
CREATE TABLE IF NOT EXISTS Zonas_Precos (Servico TEXT NOT NULL, Zona TEXT NOT NULL, Cliente TEXT NOT NULL DEFAULT '', Pacote TEXT NOT NULL,
  Peso DECIMAL NOT NULL, Preco DECIMAL, PRIMARY KEY (Servico, Zona, Cliente, Pacote, Peso));
CREATE TABLE IF NOT EXISTS Zona_Preco_KG (Servico TEXT NOT NULL, Zona TEXT NOT NULL, Cliente TEXT NOT NULL DEFAULT '', Pacote TEXT NOT NULL,
  Preco DECIMAL, PRIMARY KEY (Servico, Zona, Cliente, Pacote));
CREATE TABLE IF NOT EXISTS Zona_Clientes (Servico TEXT NOT NULL, Cliente TEXT NOT NULL, Zona TEXT, PRIMARY KEY (Servico, Cliente));

-- Scans, and waybill requests (their addresses are rows of Moradas).
CREATE TABLE IF NOT EXISTS Picagens (BarCode TEXT NOT NULL CHECK (BarCode <> ''), Data DATETIME NOT NULL, Sessao TEXT, CartaPorte TEXT,
  Operador TEXT, PRIMARY KEY (BarCode, Data));
CREATE TABLE IF NOT EXISTS PedidosCartaPorte (ID GUID PRIMARY KEY, CartaPorte TEXT, Cliente TEXT, Servico TEXT, Referencia TEXT,
  Observacoes TEXT, TipoPacote TEXT, DescricaoVolumes TEXT, COD DECIMAL, PesoTotal DECIMAL, NCaixas INTEGER, Altura DECIMAL,
  Comprimento DECIMAL, Largura DECIMAL, DAC BOOLEAN, Seguro BOOLEAN, Valor_Mercadoria DECIMAL, IDMoradaRemetente GUID,
  IDMoradaDestinatario GUID, Erro TEXT, Data DATETIME);

-- Postcodes, the internal-network list, Mencad.
CREATE TABLE IF NOT EXISTS Codigos_Postais (Pais TEXT NOT NULL, Codigo_Postal TEXT NOT NULL, Localidade TEXT NOT NULL,
  PRIMARY KEY (Pais, Codigo_Postal, Localidade));
CREATE TABLE IF NOT EXISTS CodigosPostaisInternos (Prefixo TEXT NOT NULL, Sufixo TEXT NOT NULL, Filial TEXT, RotaES BOOLEAN NOT NULL DEFAULT 0,
  GeralSede BOOLEAN NOT NULL DEFAULT 0, Ativo BOOLEAN NOT NULL DEFAULT 1, PRIMARY KEY (Prefixo, Sufixo));
CREATE TABLE IF NOT EXISTS Mencad (Pais TEXT NOT NULL, Codigo_Postal TEXT NOT NULL, Descricao TEXT, PRIMARY KEY (Pais, Codigo_Postal));

-- Addresses: a client's address book, and stand-alone addresses.
CREATE TABLE IF NOT EXISTS Enderecos (ID_Endereco GUID PRIMARY KEY, Codigo TEXT, Cliente TEXT NOT NULL COLLATE NOCASE, Nome TEXT,
  Morada1 TEXT, CodigoPostal TEXT, Cidade TEXT, Pais TEXT, USA_Estado TEXT, Telefone TEXT);
CREATE TABLE IF NOT EXISTS TiposMorada (Tipo TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Moradas (Morada GUID PRIMARY KEY, Nome TEXT, Contacto TEXT, Telefone TEXT, Morada1 TEXT, Morada2 TEXT,
  CodigoPostal TEXT, Cidade TEXT, Pais TEXT, Estado TEXT, Email TEXT);

-- Countries and their states; tracking status codes (TipoIncidencia set = an incident reason).
CREATE TABLE IF NOT EXISTS Paises (Pais TEXT PRIMARY KEY COLLATE NOCASE, Nome TEXT, UE BOOLEAN NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS Paises_Estados (Pais TEXT NOT NULL COLLATE NOCASE, Estado TEXT NOT NULL, Nome TEXT, PRIMARY KEY (Pais, Estado));
CREATE TABLE IF NOT EXISTS Estados (Estado TEXT PRIMARY KEY, Descricao TEXT, PDA BOOLEAN NOT NULL DEFAULT 0,
  Interno BOOLEAN NOT NULL DEFAULT 0, TipoIncidencia INTEGER);
-- Status events (CP_Estados.ID) already notified to the client.
CREATE TABLE IF NOT EXISTS CP_Estados_Notificados (ID BIGINT PRIMARY KEY, Data DATETIME);

-- Branches (their addresses are rows of Moradas), routes, routing exchange, TalnoNix feeds.
CREATE TABLE IF NOT EXISTS Filiais (Filial TEXT PRIMARY KEY, Nome TEXT, IDMorada GUID, IDCentro GUID);
CREATE TABLE IF NOT EXISTS Rotas (Rota TEXT PRIMARY KEY, Descricao TEXT, Tipo INTEGER, Filial TEXT);
CREATE TABLE IF NOT EXISTS Transporta_Routing (Pais TEXT NOT NULL, CodigoPostal TEXT NOT NULL, Agencia TEXT, Rota TEXT,
  DataAtualizacao DATETIME, PRIMARY KEY (Pais, CodigoPostal));
CREATE TABLE IF NOT EXISTS Transporta_Tracking (CartaPorte TEXT, Estado TEXT, Data DATETIME, Observacoes TEXT);
CREATE TABLE IF NOT EXISTS EnvialiaAgencias (Agencia TEXT PRIMARY KEY, Nome TEXT, DataAtualizacao DATETIME);
CREATE TABLE IF NOT EXISTS EnvialiaCodigosPostaisAgencias (CodigoPostal TEXT NOT NULL, Agencia TEXT NOT NULL, DataAtualizacao DATETIME,
  PRIMARY KEY (CodigoPostal, Agencia));
CREATE TABLE IF NOT EXISTS TalnoNixPODs (ID GUID PRIMARY KEY, CartaPorte TEXT, Data DATETIME, Recetor TEXT);
CREATE TABLE IF NOT EXISTS TalnoNixDACs (ID GUID PRIMARY KEY, CartaPorte TEXT, Data DATETIME);

-- Fuel surcharges: one set of rates per date, with the reference diesel price.
CREATE TABLE IF NOT EXISTS TaxasCombustivelDatas (Data DATETIME PRIMARY KEY, ValorGasoleoReferencia DECIMAL, Operador TEXT);
CREATE TABLE IF NOT EXISTS TaxasCombustivel (Data DATETIME NOT NULL, Servico TEXT NOT NULL, Taxa DECIMAL, PRIMARY KEY (Data, Servico));

-- Configuration (one row per property), series, weights, VAT, service, package and recipient types.
CREATE TABLE IF NOT EXISTS Configuracao (Propriedade TEXT PRIMARY KEY, Valor TEXT);
CREATE TABLE IF NOT EXISTS Series (Serie TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Pesos (Servico TEXT NOT NULL, Pacote TEXT NOT NULL, Peso DECIMAL NOT NULL, Descricao TEXT,
  PRIMARY KEY (Servico, Pacote, Peso));
CREATE TABLE IF NOT EXISTS Regras_Iva (Codigo TEXT PRIMARY KEY, Descricao TEXT, Taxa DECIMAL);
CREATE TABLE IF NOT EXISTS Tipo_Servico (Tipo TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Tipos_Pacote (Pacote TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS TiposDestinatario (TipoDestinatario TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Servico_Pacotes (Servico TEXT NOT NULL, Pacotes TEXT NOT NULL, Ativo BOOLEAN NOT NULL DEFAULT 1,
  PRIMARY KEY (Servico, Pacotes));

-- Small lookup lists, and the operators' audit log.
CREATE TABLE IF NOT EXISTS Feriados (Data DATETIME PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS MetodosPagamento (Codigo TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Opcoes (Opcao TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS ContactoFuncoes (Funcao TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Comerciais (ID GUID PRIMARY KEY, Nome TEXT);
CREATE TABLE IF NOT EXISTS UPS_Contas (Conta TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS DataBaseFichas (Filial INTEGER PRIMARY KEY, BaseDados TEXT);
CREATE TABLE IF NOT EXISTS Logs (ID INTEGER PRIMARY KEY AUTOINCREMENT, Operador TEXT, Data DATETIME, Descricao TEXT);
