-- What billing, follow-up, scans, deliveries, COD/DAC, insurance and PODs add to a waybill.
-- Follow-up notes and flags of a waybill (CartaPorte = Cartas_Porte.ID).
CREATE TABLE IF NOT EXISTS CP_Seguimento (CartaPorte GUID PRIMARY KEY, Observacoes TEXT, ErroFaturacao BOOLEAN NOT NULL DEFAULT 0,
  ErroFaturacaoVerificado BOOLEAN NOT NULL DEFAULT 0, AcompanhamentoManual BOOLEAN NOT NULL DEFAULT 0, EnvioUrgente BOOLEAN NOT NULL DEFAULT 0,
  Operador TEXT, Data DATETIME);
-- Waybills and pickups (ID of either) already billed, or exported to a partner.
CREATE TABLE IF NOT EXISTS CP_Faturacao (ID GUID PRIMARY KEY, Data DATETIME);
CREATE TABLE IF NOT EXISTS CP_Exportacoes (ID GUID PRIMARY KEY, Data DATETIME);
-- Manual price of a waybill and the e-mails recorded about its change.
CREATE TABLE IF NOT EXISTS CP_PrecoManual (CartaPorte GUID PRIMARY KEY, Valor DECIMAL, ValorFornecedor DECIMAL, ValorTaxaCombustivel DECIMAL,
  Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS CP_EmailsPrecoManual (ID GUID PRIMARY KEY, CartaPorte TEXT, PrecoManual DECIMAL, PrecoManualFornecedor DECIMAL,
  PrecoManualTaxaCombustivel DECIMAL, NomeOperador TEXT, Data DATETIME);
-- Extra-charge types and the extra charges of a waybill.
CREATE TABLE IF NOT EXISTS Extras (Extra TEXT PRIMARY KEY, Descricao TEXT, Valor DECIMAL);
CREATE TABLE IF NOT EXISTS CP_Extras (CartaPorte GUID NOT NULL, Extra TEXT NOT NULL, Descricao TEXT, Valor DECIMAL, ValorFornecedor DECIMAL,
  TaxaCombustivel TEXT, Operador TEXT, Data DATETIME);
-- Billing-alert types and the alerts raised on waybills (handled, then approved by the administration).
CREATE TABLE IF NOT EXISTS AlertasFaturacao (Alerta INTEGER PRIMARY KEY, Descricao TEXT);
CREATE TABLE IF NOT EXISTS CP_AlertasFaturacao (ID GUID PRIMARY KEY, CartaPorte GUID NOT NULL, Alerta INTEGER, Observacoes TEXT,
  OperadorAlerta TEXT, Data DATETIME, Operador TEXT, DataTratamento DATETIME, OperadorAprovacao TEXT, DataAprovacao DATETIME);
-- Barcode scans and measured packages.
CREATE TABLE IF NOT EXISTS CP_Picagens (ID INTEGER PRIMARY KEY AUTOINCREMENT, BarCode TEXT NOT NULL, Operador TEXT, Data DATETIME);
CREATE TABLE IF NOT EXISTS CP_AuditoriaVolumes (ID INTEGER PRIMARY KEY AUTOINCREMENT, BarCode TEXT NOT NULL, Peso DECIMAL, Altura DECIMAL,
  Largura DECIMAL, Comprimento DECIMAL, Operador TEXT, Data DATETIME);
-- A courier's deliveries (one row per waybill, courier and day) and their results.
CREATE TABLE IF NOT EXISTS CP_Entregas (CartaPorte TEXT NOT NULL, Estafeta TEXT NOT NULL COLLATE NOCASE, Data DATETIME NOT NULL,
  Entregue BOOLEAN NOT NULL DEFAULT 0, Observacoes TEXT);
-- Cash on delivery and signed-document returns (the waybill's Contra_Reembolso / Pedido_Documento): who added it, the batch it was sent to the client in (Envio), the signature.
CREATE TABLE IF NOT EXISTS CP_CODs (Serie TEXT NOT NULL, Carta_Porte INTEGER NOT NULL, Operador TEXT, Data DATETIME,
  Envio GUID, DataEnvio DATETIME, Assinado BOOLEAN NOT NULL DEFAULT 0, Observacoes TEXT, PRIMARY KEY (Serie, Carta_Porte));
CREATE TABLE IF NOT EXISTS CP_DACs (Serie TEXT NOT NULL, Carta_Porte INTEGER NOT NULL, Operador TEXT, Data DATETIME, Envio GUID,
  DataEnvio DATETIME, Assinado BOOLEAN NOT NULL DEFAULT 0, URL TEXT, Observacoes TEXT, DataAlteracao DATETIME, PRIMARY KEY (Serie, Carta_Porte));
CREATE TABLE IF NOT EXISTS CP_CODs_Emails (ID GUID NOT NULL, Serie TEXT NOT NULL, Carta_Porte INTEGER NOT NULL, Cliente TEXT, Data DATETIME);
-- Insurance accepted on a waybill (ValorSeguroCobrar only when set by hand) and its registration with the insurer.
CREATE TABLE IF NOT EXISTS CP_Seguros (Serie TEXT NOT NULL, Carta_Porte INTEGER NOT NULL, ValorSeguro DECIMAL, ValorSeguroCobrar DECIMAL,
  Operador TEXT, Data DATETIME, DataRegisto DATETIME, PRIMARY KEY (Serie, Carta_Porte));
-- Proofs of delivery.
CREATE TABLE IF NOT EXISTS CP_PODs (ID GUID PRIMARY KEY, Serie TEXT NOT NULL, Carta_Porte INTEGER NOT NULL, Assinatura TEXT, URL TEXT, Data DATETIME);
-- The last status event (CP_Estados.ID) of a waybill notified to the client; cancellation requests of clients.
CREATE TABLE IF NOT EXISTS CP_Notificacoes (CartaPorte GUID PRIMARY KEY, UltimoEstado BIGINT, Data DATETIME);
CREATE TABLE IF NOT EXISTS CP_PedidosAnulacao (CartaPorte GUID NOT NULL, Cliente TEXT, Data DATETIME);
-- Warnings shown when a waybill is created: extras for a service/package/destination, and Redur destinations.
CREATE TABLE IF NOT EXISTS AvisosExtras (Servico TEXT, TipoPacote TEXT, Pais TEXT NOT NULL, CodigoPostalInicial TEXT, CodigoPostalFinal TEXT, Aviso TEXT);
CREATE TABLE IF NOT EXISTS AvisosRedur (Pais TEXT NOT NULL, CodigoPostalInicial TEXT, CodigoPostalFinal TEXT, Aviso TEXT);
