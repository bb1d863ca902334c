INSERT INTO Pays VALUES ('FR', 0), ('DE', 0), ('CH', 0), ('US', 0), ('RU', 1), ('IR', 2);
