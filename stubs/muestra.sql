-- Sample payments database for the SQLite stand-in of the Jet provider (stubs/OleDb.vb):
--   sqlite3 muestra.mcr < stubs/muestra.sql
-- The program reads columns by position, so their order is the one that matters.
CREATE TABLE Paises (Codigo TEXT, CodigoNumerico TEXT, Nombre TEXT, Euro BOOLEAN);
CREATE TABLE Beneficiarios (Clave INTEGER PRIMARY KEY, Referencia TEXT, Provincia TEXT,
  NIF TEXT, Nombre TEXT, Domicilio TEXT, CodigoPostal TEXT, Telefono TEXT, Email TEXT,
  Localidad TEXT, Pais TEXT);
CREATE TABLE Cuentas_Beneficiario (Id INTEGER PRIMARY KEY, Beneficiario INTEGER, Cuenta TEXT,
  Swift TEXT, Banco TEXT, Pais TEXT);

INSERT INTO Paises VALUES ('ES', '724', 'ESPANA', 1), ('FR', '250', 'FRANCIA', 1),
  ('DE', '276', 'ALEMANIA', 1), ('NL', '528', 'PAISES BAJOS', 1), ('US', '840', 'ESTADOS UNIDOS', 0);

INSERT INTO Beneficiarios VALUES
  (1, 'BEN001', 'ILE-DE-FRANCE', NULL, 'COMPAGNIE GENERALE DES EAUX DE PARIS SAS',
   '10 RUE DE RIVOLI', '75001', NULL, 'pagos@eaux.example', 'PARIS', 'FR'),
  (2, 'BEN002', 'BERLIN', NULL, 'MASCHINENBAU GMBH', 'UNTER DEN LINDEN 5', '10117', NULL,
   'info@maschinenbau.example', 'BERLIN', 'DE'),
  (3, 'BEN003', 'NEW YORK', NULL, 'ACME TRADING INC', '5TH AVENUE 100', NULL, NULL,
   'ap@acme.example', 'NEW YORK', 'US'),
  (4, NULL, 'NOORD-HOLLAND', NULL, 'HOLLANDSE HANDEL BV', 'DAMRAK 1', '1011', NULL,
   'info@handel.example', 'AMSTERDAM', 'NL'),
  (5, 'BEN005', 'MADRID', NULL, '', 'GRAN VIA 1', 'MAD01', NULL, NULL, 'MADRID', 'ES');

INSERT INTO Cuentas_Beneficiario VALUES
  (1, 1, 'FR7630006000011234567890189', 'BNPAFRPPXXX', 'BNP PARIBAS', 'FR'),
  (2, 2, 'DE89370400440532013000', 'COBADEFFXXX', 'COMMERZBANK', 'DE'),
  (3, 3, '021000021123456789', 'CHASUS33', 'CHASE', 'US'),
  (4, 4, 'DE91100000000123456789', 'ABNANL2A', 'ABN AMRO', 'NL'),
  (5, 4, 'ES9121000418450200051332', 'CAIX', 'CAIXABANK', 'ES');
