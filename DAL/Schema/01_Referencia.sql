-- Reference data: zones, postcodes, addresses, countries, states, lookups, configuration.
CREATE TABLE IF NOT EXISTS Cargos (Cargo TEXT PRIMARY KEY, Descricao TEXT);
