-- The tests' own lists; NUMM.NomHash1 is the Metaphone3 stand-in's primary code of each part.
INSERT INTO Sanctions VALUES
 (1, 'DUPONT', 'JEAN', 'DUPONT', 'JEAN', -1, 'Fraud', 'OFAC', '2024-01-15 00:00:00', 'FR', '1960-05-01'),
 (2, 'MOHAMMED', 'ALI', 'MOHAMMED', 'ALI', -1, 'Terrorism', 'UN', '2023-06-01 00:00:00', 'IR', NULL),
 (3, 'ACME TRADING', NULL, 'ACME TRADING', NULL, 0, 'Arms trade', 'OFAC', '2024-02-01 00:00:00', 'IR', NULL),
 (4, 'IVANOV', 'SERGEY', 'IVANOV', 'SERGEY', -1, 'Sanctions evasion', 'EU', '2022-03-01 00:00:00', 'RU', NULL),
 (5, 'AL RASHID', 'OMAR', 'AL RASHID', 'OMAR', -1, 'Smuggling', 'UN', '2024-01-01 00:00:00', 'IR', NULL),
 (6, 'MARTIN', 'PAUL', 'MARTIN', 'PAUL', -1, 'Corruption', 'OFAC', '2015-06-01 00:00:00', 'US', NULL);
INSERT INTO NUMM VALUES (1, 'DUPONT', 'TPNT'), (2, 'MOHAMMED', 'MMT'), (3, 'ACME', 'AKM'), (4, 'TRADING', 'TRTNK'),
 (5, 'IVANOV', 'AFNF'), (6, 'AL', 'AL'), (7, 'RASHID', 'RXT'), (8, 'MARTIN', 'MRTN'), (9, 'MERKEL', 'MRKL'), (10, 'ROSSI', 'RS');
INSERT INTO LienNomSanction VALUES (1, 1), (2, 2), (3, 3), (4, 3), (5, 4), (6, 5), (7, 5), (8, 6);
INSERT INTO peps VALUES
 (1, 'MERKEL', 'ANGELA', 'MERKEL', 'ANGELA', 'DE', 1954, 'Chancellor', 'DE', '2024-01-10 00:00:00', '2024-01-10 00:00:00', NULL),
 (2, 'DUPONT', 'JEAN', 'DUPONT', 'JEAN', 'FR', 1960, 'Mayor', 'FR', '2024-01-10 00:00:00', '2024-01-10 00:00:00', NULL);
INSERT INTO LienNomPep VALUES (9, 1), (1, 2);
INSERT INTO Interpol VALUES
 (1, 201912345, 'ROSSI', 'MARCO', 'ROSSI', 'MARCO', 'Italy', 'IT', 1975, 'Armed robbery', '2024-01-05 00:00:00', '2024-01-05 00:00:00', NULL);
INSERT INTO LienNomInterpol VALUES (10, 201912345);
INSERT INTO NomsExclus VALUES ('NAME', 'AL'), ('COMPANY', 'LTD');
INSERT INTO NomsTransformes VALUES ('NAME', 'MOHAMED', 'MOHAMMED');
INSERT INTO CaracteresRemplaces VALUES ('É', 'E'), ('Ü', 'UE');
INSERT INTO Pays VALUES ('FR', 0), ('DE', 0), ('CH', 0), ('IT', 0), ('TR', 1), ('RU', 1), ('IR', 2);
