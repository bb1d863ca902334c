-- Sample lists standing in for the output of the list-extraction program, which is not part of
-- this project. NUMM.NomHash1 holds the Metaphone3 stand-in's primary code of each name part.
INSERT INTO Sanctions VALUES
 (1, 'DUPONT', 'JEAN', 'DUPONT', 'JEAN', -1, 'Fraud and embezzlement', 'OFAC', '2024-01-15 00:00:00', 'FR', '1960-05-01'),
 (2, 'MOHAMMED', 'ALI', 'MOHAMMED', 'ALI', -1, 'Financing of terrorism', 'UN', '2023-06-01 00:00:00', 'IR', NULL),
 (3, 'ACME TRADING', NULL, 'ACME TRADING', NULL, 0, 'Arms trade', 'OFAC', '2024-02-01 00:00:00', 'IR', NULL),
 (4, 'IVANOV', 'SERGEY', 'IVANOV', 'SERGEY', -1, 'Sanctions evasion', 'EU', '2022-03-01 00:00:00', 'RU', '1970-01-01'),
 (5, 'NORTHWIND SHIPPING LTD', NULL, 'NORTHWIND SHIPPING LTD', NULL, 0, 'Oil embargo', 'EU', '2019-09-01 00:00:00', 'RU', NULL);
INSERT INTO NUMM VALUES (1, 'DUPONT', 'TPNT'), (2, 'JEAN', 'JN'), (3, 'MOHAMMED', 'MMT'), (4, 'ALI', 'AL'),
 (5, 'ACME', 'AKM'), (6, 'TRADING', 'TRTNK'), (7, 'IVANOV', 'AFNF'), (8, 'SERGEY', 'SRJ'),
 (9, 'NORTHWIND', 'NR0WNT'), (10, 'SHIPPING', 'XPNK'), (11, 'LTD', 'LT'), (12, 'MERKEL', 'MRKL'),
 (13, 'ANGELA', 'ANJL'), (14, 'ROSSI', 'RS'), (15, 'MARCO', 'MRK');
INSERT INTO LienNomSanction VALUES (1, 1), (2, 1), (3, 2), (4, 2), (5, 3), (6, 3), (7, 4), (8, 4), (9, 5), (10, 5), (11, 5);
INSERT INTO peps VALUES
 (1, 'MERKEL', 'ANGELA', 'MERKEL', 'ANGELA', 'DE', 1954, 'Former Chancellor', 'DE', '2024-01-10 00:00:00', '2024-01-10 00:00:00', NULL),
 (2, 'DUPONT', 'JEAN', 'DUPONT', 'JEAN', 'FR', 1960, 'Mayor', 'FR', '2024-01-10 00:00:00', '2024-01-10 00:00:00', NULL);
INSERT INTO LienNomPep VALUES (12, 1), (13, 1), (1, 2), (2, 2);
INSERT INTO Interpol VALUES
 (1, 201912345, 'ROSSI', 'MARCO', 'ROSSI', 'MARCO', 'Italy', 'IT', 1975, 'Armed robbery', '2024-01-05 00:00:00', '2024-01-05 00:00:00', NULL);
INSERT INTO LienNomInterpol VALUES (14, 201912345), (15, 201912345);
INSERT INTO NomsExclus VALUES ('NAME', 'AL'), ('NAME', 'EL'), ('NAME', 'BIN'), ('COMPANY', 'LTD'), ('COMPANY', 'SA');
INSERT INTO NomsTransformes VALUES ('NAME', 'MOHAMED', 'MOHAMMED');
INSERT INTO CaracteresRemplaces VALUES ('É', 'E'), ('È', 'E'), ('Ç', 'C'), ('Ü', 'UE'), ('Ö', 'OE'), ('Ä', 'AE');
INSERT INTO Pays VALUES ('FR', 0), ('DE', 0), ('CH', 0), ('US', 0), ('GB', 0), ('IT', 0), ('RU', 1), ('TR', 1), ('IR', 2), ('KP', 2);
