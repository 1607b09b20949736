-- Stand-in schema of the project database (.bda), a SQLite file read and written by the AQTData stand-in.
-- Element types: 12 reservoir, 20 inflow, 30 demand, 40 intake. Data types: 202 monthly inflow series,
-- 214 monthly demand total, 210 monthly intake peak, 120 monthly reservoir capacity. Mes is the calendar month.
PRAGMA user_version = 1;
CREATE TABLE Escenario (CodEscenario INTEGER PRIMARY KEY, NomEscenario TEXT, PathEscenario TEXT, ArchTopo TEXT,
  ArchAport TEXT, DatosAportacionesSimGes INTEGER);
CREATE TABLE PlayDatos (Simulacion INTEGER, Codigo INTEGER, Comandos TEXT, Descripcion TEXT, Coeficiente REAL,
  PRIMARY KEY (Simulacion, Codigo));
CREATE TABLE TAuxEscElem (CodEscenario INTEGER, CodElemento INTEGER, CodTipoElem INTEGER, NudoDestino INTEGER,
  PRIMARY KEY (CodEscenario, CodElemento));
CREATE TABLE Aportacion (CodEscenario INTEGER, CodElemento INTEGER, FuenteDatos INTEGER,
  PRIMARY KEY (CodEscenario, CodElemento));
CREATE TABLE AportacionArchivo (CodEscenario INTEGER, CodDato INTEGER, Columna INTEGER,
  PRIMARY KEY (CodEscenario, CodDato));
CREATE TABLE TAuxMensualHistor (Annio INTEGER, Mes INTEGER, Valor REAL, TipoDato INTEGER, CodElemento INTEGER,
  CodEscenario INTEGER, PRIMARY KEY (CodEscenario, CodElemento, TipoDato, Annio, Mes));
CREATE TABLE TAuxMensualMedio (Mes INTEGER, Valor REAL, TipoDato INTEGER, CodElemento INTEGER, CodEscenario INTEGER,
  PRIMARY KEY (CodEscenario, CodElemento, TipoDato, Mes));
CREATE TABLE TomaDemanda (CodEscenario INTEGER, CodElemento INTEGER, gtDotAnual REAL,
  PRIMARY KEY (CodEscenario, CodElemento));
