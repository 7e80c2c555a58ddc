-- Counters behind every "next number" (dalBase.ProximoValor).
CREATE TABLE IF NOT EXISTS Contadores (Nome TEXT PRIMARY KEY, Valor BIGINT NOT NULL);
