-- The lists database read by the service. Dates are DATETIME, written 'yyyy-MM-dd HH:mm:ss'.
CREATE TABLE Sanctions (UID INTEGER PRIMARY KEY, Nom TEXT, Prenom TEXT, NomSimplifie TEXT, PrenomSimplifie TEXT,
  IsPerson INTEGER, Reason TEXT, Source TEXT, LastUpdate DATETIME, Nationalite TEXT, BirthDate TEXT);
CREATE TABLE LienNomSanction (NoNom INTEGER, NoSanction INTEGER);
-- One row per name part; NomHash1 is the part's primary Metaphone3 code.
CREATE TABLE NUMM (NoNom INTEGER PRIMARY KEY, Nom TEXT, NomHash1 TEXT);
CREATE TABLE peps (ID INTEGER PRIMARY KEY, Nom TEXT, Prenom TEXT, NomSimplifie TEXT, PrenomSimplifie TEXT,
  Nationality TEXT, YearOfBirth INTEGER, Office TEXT, Country TEXT,
  DteLastUpdate DATETIME, DteLastCIA DATETIME, DteRemoved DATETIME);
CREATE TABLE LienNomPep (NoNom INTEGER, NoPep INTEGER);
CREATE TABLE Interpol (ID INTEGER PRIMARY KEY, NoInterpol INTEGER, Nom TEXT, Prenom TEXT, NomSimplifie TEXT,
  PrenomSimplifie TEXT, Country TEXT, CountryCode TEXT, YearOfBirth INTEGER, Office TEXT,
  DteLastUpdate DATETIME, DteLastCIA DATETIME, DteRemoved DATETIME);
CREATE TABLE LienNomInterpol (NoNom INTEGER, NoInterpol INTEGER);
-- Lookup tables loaded at start: Typus is NAME or COMPANY; Risk below 1 is L, 1 is M, above 1 is H.
CREATE TABLE NomsExclus (Typus TEXT, Nom TEXT);
CREATE TABLE NomsTransformes (Typus TEXT, Depart TEXT, Destination TEXT);
CREATE TABLE CaracteresRemplaces (Depart TEXT, Destination TEXT);
CREATE TABLE Pays (Code TEXT, Risk INTEGER);
