-- Schema del database E2000: le tabelle e le colonne che F24 legge.
-- st_ElRitF24 viene riempita dal programma E2000 (stampa elenco ritenute F24).

CREATE TABLE IF NOT EXISTS st_ElRitF24 (
  NumeroStampa INT NOT NULL,
  Azienda VARCHAR(20) NOT NULL,
  MeseStampa VARCHAR(20),
  AnnoStampa VARCHAR(4),
  CodiceTributo1 VARCHAR(4),
  RitEuro1 DECIMAL(13,2) NOT NULL DEFAULT 0,
  CodiceTributo2 VARCHAR(4),
  RitEuro2 DECIMAL(13,2) NOT NULL DEFAULT 0,
  CodiceTributo3 VARCHAR(4),
  RitEuro3 DECIMAL(13,2) NOT NULL DEFAULT 0,
  CodiceTributo4 VARCHAR(4),
  RitEuro4 DECIMAL(13,2) NOT NULL DEFAULT 0,
  CodiceTributo5 VARCHAR(4),
  RitEuro5 DECIMAL(13,2) NOT NULL DEFAULT 0,
  CodiceTributo6 VARCHAR(4),
  RitEuro6 DECIMAL(13,2) NOT NULL DEFAULT 0,
  KEY (NumeroStampa, Azienda)
);

CREATE TABLE IF NOT EXISTS condominio (
  Azienda VARCHAR(20) NOT NULL PRIMARY KEY,
  Codice_Fiscale VARCHAR(16),
  Codice_Studio VARCHAR(10),
  Indirizzo VARCHAR(60),
  Citta VARCHAR(40),
  Provincia VARCHAR(2),
  Cap VARCHAR(5)
);

CREATE TABLE IF NOT EXISTS amministrazione (
  Codice_Studio VARCHAR(10) NOT NULL PRIMARY KEY,
  Codice_Fiscale VARCHAR(16),
  F24_Cognome VARCHAR(40),
  F24_Nome VARCHAR(40),
  Comune_Nascita VARCHAR(40),
  Provincia_Nascita VARCHAR(2),
  Indirizzo VARCHAR(60),
  Citta VARCHAR(40),
  Provincia VARCHAR(2),
  Cap VARCHAR(5)
);

CREATE TABLE IF NOT EXISTS mav (
  Azienda VARCHAR(20) NOT NULL,
  Esercizio VARCHAR(10),
  Iban VARCHAR(34),
  Codice_Mittente VARCHAR(5),
  Beneficiario_1 VARCHAR(60),
  Beneficiario_2 VARCHAR(60),
  KEY (Azienda)
);
