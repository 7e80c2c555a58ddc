-- Users, clients, entities, services, companies.
CREATE TABLE IF NOT EXISTS Utilizadores (Username TEXT PRIMARY KEY COLLATE NOCASE, Password TEXT, Nome TEXT, Cargo TEXT, Filial TEXT,
  Ativo BOOLEAN NOT NULL DEFAULT 1, Entidade GUID, NIF TEXT, Contacto TEXT, Telefone TEXT, Morada TEXT, Pais TEXT, Codigo_Postal TEXT,
  Localidade TEXT, Email TEXT, Particular BOOLEAN, Notas TEXT, HoraLimiteRecolha DATETIME, FichaValidada DATETIME, Conta_Faturacao TEXT,
  FaturacaoConsolidada BOOLEAN, EnvioMassivo BOOLEAN, AcessoNegadoCE BOOLEAN, UPS_Conta TEXT, UPS_User TEXT, UPS_Pass TEXT,
  ContaTerceiros TEXT, PagamentoPortes INTEGER, PagamentoDespesasAlfandegarias INTEGER, PagamentoDespesasAlfandegariasConta TEXT,
  AgenciaEnvialia TEXT, CodigoClienteEnvialia TEXT, AgenciaTipsa TEXT, CodigoClienteTipsa TEXT, TalnoNixConta TEXT, CTTExpressoConta TEXT,
  CTTExpressoCentro TEXT, EmailQuantumView TEXT, ConverterInterno BOOLEAN, ConverterNacional BOOLEAN, ConverterEspanha BOOLEAN,
  BloquearAlteracaoServico BOOLEAN, Desconto_Taxa_Combustivel DECIMAL, Desconto_Contra_Reembolso_Nacional DECIMAL,
  Desconto_Contra_Reembolso_Internacional DECIMAL, Desconto_Seguro_Nacional DECIMAL, Desconto_Seguro_Internacional DECIMAL,
  SeguroNacionalData DATETIME, SeguroInternacionalData DATETIME, ContaSuspensa BOOLEAN, MotivoSuspensao TEXT,
  LogisticaModeloEmailValidacaoPackingList TEXT, EmailsValidacaoPackingList TEXT);
CREATE TABLE IF NOT EXISTS Utilizadores_DiasRecolha (Utilizador TEXT NOT NULL COLLATE NOCASE, Dia INTEGER NOT NULL, DataInicial DATETIME,
  DataFinal DATETIME, DataInicial2 DATETIME, DataFinal2 DATETIME);
CREATE TABLE IF NOT EXISTS Utilizadores_Permissoes (Utilizador TEXT NOT NULL COLLATE NOCASE, Permissao INTEGER NOT NULL);
CREATE TABLE IF NOT EXISTS Utilizadores_ContasTerceiros (Utilizador TEXT NOT NULL COLLATE NOCASE, Conta TEXT, CodigoPostal TEXT, Pais TEXT);
CREATE TABLE IF NOT EXISTS Utilizadores_Log (Utilizador TEXT, Operacao TEXT, Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS PermissoesSistema (Permissao INTEGER PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS Logins (Utilizador TEXT, Aplicacao TEXT, Versao TEXT, Massivo BOOLEAN, Data DATETIME);
CREATE TABLE IF NOT EXISTS Tabelas_Email_Log (Cliente TEXT, Emails TEXT, Servicos TEXT, Operador TEXT, ID_Documento GUID, Data DATETIME);
CREATE TABLE IF NOT EXISTS Tabelas_Email_Historico (ID GUID PRIMARY KEY, Documento BLOB, Operador TEXT, Cliente TEXT, Emails TEXT,
  Servicos TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS TermosEAlertas (Versao TEXT PRIMARY KEY, Tipo TEXT NOT NULL, Texto TEXT, Data DATETIME, Ativo BOOLEAN NOT NULL DEFAULT 1);
CREATE TABLE IF NOT EXISTS TermosEAlertas_Aceites (Cliente TEXT NOT NULL COLLATE NOCASE, Versao TEXT NOT NULL, Confirmado TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS Inqueritos_Respostas (Cliente TEXT NOT NULL COLLATE NOCASE, Resposta TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS AvisosAreaEstendida (Pais TEXT, CodigoPostalInicial TEXT, CodigoPostalFinal TEXT, Localidade TEXT, Aviso TEXT);
CREATE TABLE IF NOT EXISTS Registo_Clientes (ID TEXT PRIMARY KEY, Nome TEXT, NIF TEXT, Contacto TEXT, Telefone TEXT, Email TEXT, Morada TEXT,
  Codigo_Postal TEXT, Localidade TEXT, Pais TEXT, Particular BOOLEAN, Data DATETIME, Convertido BOOLEAN NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS Entidades (ID GUID PRIMARY KEY, Codigo TEXT, Tipo INTEGER, Nome TEXT, NIF TEXT, Particular BOOLEAN, Filial TEXT,
  AreaNegocio TEXT, Situacao TEXT, MetodoEntrada TEXT, Comercial GUID, Cliente TEXT, Ativo BOOLEAN NOT NULL DEFAULT 1, VIP BOOLEAN,
  EnvioFaturaAutomaticaEmails TEXT, Notas TEXT, Operador TEXT, DataCriacao DATETIME);
CREATE TABLE IF NOT EXISTS Entidades_ContasExternas (Entidade GUID PRIMARY KEY, UPSUser TEXT, UPSPass TEXT, EnvialiaCodigoCliente TEXT,
  UPSPagamentoPortes INTEGER, UPSPagamentoPortesConta TEXT, UPSPagamentoDespesasAlfandegarias INTEGER, UPSPagamentoDespesasAlfandegariasConta TEXT);
CREATE TABLE IF NOT EXISTS Entidades_DiasRecolha (Entidade GUID NOT NULL, Dia INTEGER NOT NULL, DataInicial DATETIME, DataFinal DATETIME,
  DataInicial2 DATETIME, DataFinal2 DATETIME);
CREATE TABLE IF NOT EXISTS Entidades_Moradas (ID GUID PRIMARY KEY, Entidade GUID NOT NULL, Tipo TEXT, Descricao TEXT, Nome TEXT, Contacto TEXT,
  Telefone TEXT, Email TEXT, Morada1 TEXT, Morada2 TEXT, CodigoPostal TEXT, Cidade TEXT, Pais TEXT);
CREATE TABLE IF NOT EXISTS Entidades_Anexos (ID GUID PRIMARY KEY, Entidade GUID NOT NULL, Nome TEXT, Caminho TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS Entidades_PedidosConversao (Entidade GUID NOT NULL, Operador TEXT, Data DATETIME, Convertido BOOLEAN NOT NULL DEFAULT 0);
CREATE TABLE IF NOT EXISTS MetodosEntrada (Codigo TEXT PRIMARY KEY, Descricao TEXT);

CREATE TABLE IF NOT EXISTS Empresas (Empresa TEXT PRIMARY KEY COLLATE NOCASE, Nome TEXT, Ativo BOOLEAN NOT NULL DEFAULT 1, Seguimento BOOLEAN);
CREATE TABLE IF NOT EXISTS Empresa_Servicos (Empresa TEXT NOT NULL COLLATE NOCASE, Servico TEXT NOT NULL COLLATE NOCASE, Descricao TEXT,
  Seguimento BOOLEAN, PRIMARY KEY (Empresa, Servico));
CREATE TABLE IF NOT EXISTS Servicos (Servico TEXT PRIMARY KEY COLLATE NOCASE, Descricao TEXT, Empresa TEXT, Empresa_Servico TEXT,
  ServicoInterno TEXT, ContaUPS TEXT, ModoFaturacao TEXT, Ativo BOOLEAN NOT NULL DEFAULT 1, Entrega_Sabado BOOLEAN, Cobranca BOOLEAN,
  CobrancaDinheiro BOOLEAN, DAC BOOLEAN, Seguro BOOLEAN, Recolha_Entrega BOOLEAN, AgendamentoEntrega BOOLEAN, AgendamentoRecolha BOOLEAN,
  ForcaMedidas BOOLEAN, Etiqueta BOOLEAN, Taxas BOOLEAN, N_Volumes_MAX INTEGER, Conversao DECIMAL, Peso_Max DECIMAL, Volumetria_MAX DECIMAL,
  Largura_MAX DECIMAL, Comprimento_MAX DECIMAL, Altura_MAX DECIMAL, PerimetroFormulaCalculo INTEGER, Perimetro DECIMAL, PerimetroMAX DECIMAL,
  Peso_Max_CP DECIMAL, Volumetria_Max_CP DECIMAL);
CREATE TABLE IF NOT EXISTS ModosFaturacao (ModoFaturacao TEXT PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS CustosAdicionais (CustoAdicional TEXT PRIMARY KEY, Descricao TEXT, Valor DECIMAL, ValorKg DECIMAL);
CREATE TABLE IF NOT EXISTS Servicos_Pacotes (ServicoPacote INTEGER PRIMARY KEY AUTOINCREMENT, Servico TEXT NOT NULL, Pacote TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS Servicos_Pacotes_Pesos (ServicoPacote INTEGER NOT NULL, Peso DECIMAL NOT NULL);
CREATE TABLE IF NOT EXISTS Servicos_Zonas (ServicoZona INTEGER PRIMARY KEY AUTOINCREMENT, Servico TEXT NOT NULL, Zona TEXT NOT NULL, Tipo TEXT);
CREATE TABLE IF NOT EXISTS Servicos_Zonas_Paises (ServicoZona INTEGER NOT NULL, Pais TEXT NOT NULL, CodigoPostalInicial TEXT, CodigoPostalFinal TEXT);
CREATE TABLE IF NOT EXISTS Volumetria (Servico TEXT NOT NULL COLLATE NOCASE, Cliente TEXT COLLATE NOCASE, Valor DECIMAL NOT NULL);
CREATE TABLE IF NOT EXISTS UPS_Contas_Volumetria (Servico TEXT NOT NULL COLLATE NOCASE, Conta TEXT NOT NULL, Valor DECIMAL NOT NULL);
CREATE TABLE IF NOT EXISTS UPS_Contas_Conversao (PaisOrigem TEXT, PaisDestino TEXT, Servico TEXT, PesoMinimo DECIMAL, PesoMaximo DECIMAL, Conta TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS UPS_CodigosPostaisIC (Pais TEXT NOT NULL, CodigoPostalInicial TEXT NOT NULL, CodigoPostalFinal TEXT NOT NULL);

-- A client's (Clientes_*) or an entity's (Entidades_*, Cliente = entity code) price table per service.
CREATE TABLE IF NOT EXISTS Clientes_Servicos (Cliente TEXT NOT NULL COLLATE NOCASE, Servico TEXT NOT NULL COLLATE NOCASE, Ativo BOOLEAN NOT NULL DEFAULT 1,
  Desconto DECIMAL, TaxaCombustivel DECIMAL, Data DATETIME, Operador TEXT, PRIMARY KEY (Cliente, Servico));
CREATE TABLE IF NOT EXISTS Clientes_CustosAdicionais (Cliente TEXT NOT NULL COLLATE NOCASE, Servico TEXT NOT NULL COLLATE NOCASE,
  CustoAdicional TEXT NOT NULL, Valor DECIMAL, ValorKg DECIMAL, PRIMARY KEY (Cliente, Servico, CustoAdicional));
CREATE TABLE IF NOT EXISTS Clientes_TiposVolumesExtras (Cliente TEXT NOT NULL COLLATE NOCASE, Servico TEXT NOT NULL COLLATE NOCASE, Pacote TEXT NOT NULL, Valor DECIMAL,
  PRIMARY KEY (Cliente, Servico, Pacote));
CREATE TABLE IF NOT EXISTS Entidades_Servicos (Cliente TEXT NOT NULL, Servico TEXT NOT NULL, Ativo BOOLEAN NOT NULL DEFAULT 1, Desconto DECIMAL,
  TaxaCombustivel DECIMAL, Data DATETIME, Operador TEXT, PRIMARY KEY (Cliente, Servico));
CREATE TABLE IF NOT EXISTS Entidades_Precos (Cliente TEXT NOT NULL, Servico TEXT NOT NULL, Zona TEXT, Pacote TEXT, Peso DECIMAL, Preco DECIMAL);
CREATE TABLE IF NOT EXISTS Entidades_Precos_KG (Cliente TEXT NOT NULL, Servico TEXT NOT NULL, Zona TEXT, Pacote TEXT, Preco DECIMAL);
CREATE TABLE IF NOT EXISTS Entidades_CustosAdicionais (Cliente TEXT NOT NULL, Servico TEXT NOT NULL, CustoAdicional TEXT NOT NULL, Valor DECIMAL, ValorKg DECIMAL,
  PRIMARY KEY (Cliente, Servico, CustoAdicional));
CREATE TABLE IF NOT EXISTS Entidades_TiposVolumesExtras (Cliente TEXT NOT NULL, Servico TEXT NOT NULL, Pacote TEXT NOT NULL, Valor DECIMAL,
  PRIMARY KEY (Cliente, Servico, Pacote));
CREATE TABLE IF NOT EXISTS Tabelas_Historico (Cliente TEXT, Servico TEXT, Operacao TEXT, Operador TEXT, Data DATETIME);

CREATE TABLE IF NOT EXISTS ContasEnvialia (Conta TEXT PRIMARY KEY, Agencia TEXT, CodigoCliente TEXT, Password TEXT);
CREATE TABLE IF NOT EXISTS ContasTalnoNix (Conta TEXT PRIMARY KEY, AccountCode TEXT, Utilizador TEXT, Password TEXT);
CREATE TABLE IF NOT EXISTS ContasCTTExpresso (Conta TEXT PRIMARY KEY COLLATE NOCASE, AuthenticationID GUID, ClientId TEXT, ContractId TEXT, UserID INTEGER);
CREATE TABLE IF NOT EXISTS CentrosCTTExpresso (Centro TEXT PRIMARY KEY COLLATE NOCASE, Nome TEXT, Morada TEXT);
