-- TelsaNix data file: the tables of the BDE tabs and a small data set.
-- The start makes a new database from it when its data file is new; so do the tests.
CREATE TABLE ObjectType (ID INTEGER PRIMARY KEY, category TEXT NOT NULL, value TEXT NOT NULL);
CREATE TABLE Silo (ID INTEGER PRIMARY KEY, weight NUMERIC NOT NULL DEFAULT 0, grainTypeID INTEGER, isInactive INTEGER NOT NULL DEFAULT 0);
CREATE TABLE Weighing (ID INTEGER PRIMARY KEY, siloID INTEGER NOT NULL, grainTypeID INTEGER, associationID INTEGER,
    weight NUMERIC NOT NULL, weighingNo TEXT NOT NULL, comment TEXT, glutenContent NUMERIC, proteinContent NUMERIC,
    moistureContent NUMERIC, fallingNumber INTEGER, seals TEXT, siloDepleted INTEGER NOT NULL DEFAULT 0);
CREATE TABLE FlourArticle (ID INTEGER PRIMARY KEY, description TEXT NOT NULL, weight NUMERIC NOT NULL DEFAULT 0, weighingNos TEXT);
CREATE TABLE Article (ID INTEGER PRIMARY KEY, articleNo TEXT NOT NULL, description TEXT NOT NULL, weight NUMERIC NOT NULL DEFAULT 0,
    stock NUMERIC NOT NULL DEFAULT 0, isLotNumberArticle INTEGER NOT NULL DEFAULT 0);
CREATE TABLE StockRotation (ID INTEGER PRIMARY KEY, articleID INTEGER NOT NULL, amount NUMERIC NOT NULL, rotationTypeID INTEGER);
CREATE TABLE ArticleTrackingNumber (ID INTEGER PRIMARY KEY, articleID INTEGER NOT NULL, amount NUMERIC NOT NULL,
    trackingNumber TEXT NOT NULL, expirationDate TEXT);
CREATE TABLE WeighingArticleLotNumber (ID INTEGER PRIMARY KEY, weighingID INTEGER NOT NULL, articleLotNumberID INTEGER NOT NULL);

INSERT INTO ObjectType (ID, category, value) VALUES
    (1, 'GrainType', 'Weizen'), (2, 'GrainType', 'Dinkel'), (3, 'GrainType', 'Roggen'), (4, 'GrainType', 'Hafer'),
    (5, 'Association', 'Bioland'), (6, 'Association', 'Demeter'), (7, 'Association', 'Naturland'),
    (8, 'StockRotationType', 'IncomingIntoProduction');

INSERT INTO Silo (ID, weight, grainTypeID, isInactive) VALUES
    (1, 12000, 1, 0), (2, 8000, 2, 0), (3, 3000, 4, 0), (4, 0, NULL, 0), (5, 0, NULL, 0), (6, 0, NULL, 0),
    (7, 0, NULL, 0), (8, 0, NULL, 0), (9, 0, NULL, 0), (10, 0, NULL, 0), (11, 0, NULL, 0), (12, 0, NULL, 1);

INSERT INTO Weighing (ID, siloID, grainTypeID, associationID, weight, weighingNo, glutenContent, proteinContent, moistureContent, fallingNumber, seals) VALUES
    (1, 1, 1, 5, 7000, 'W-1001', 28.5, 12.1, 13.2, 310, 'Bioland'),
    (2, 1, 1, 6, 5000, 'W-1002', 27.0, 11.8, 13.8, 290, 'Demeter'),
    (3, 2, 2, 6, 8000, 'W-1003', NULL, 13.0, 12.9, NULL, 'Demeter,EU-Bio'),
    (4, 3, 4, 7, 3000, 'W-1004', NULL, NULL, 14.0, NULL, NULL);

INSERT INTO FlourArticle (ID, description, weight, weighingNos) VALUES
    (1, 'Weizenmehl 550', 4000, 'W-1001, W-1002'),
    (2, 'Dinkel Vollkorn', 3000, 'W-1003'),
    (3, 'Haferflocken', 1500, 'W-1004'),
    (4, 'Roggenmehl 1150', 0, 'W-0999');

INSERT INTO Article (ID, articleNo, description, weight, stock, isLotNumberArticle) VALUES
    (1, '1001', 'Weizenmehl 550 1 kg', 1, 0, 1),
    (2, '1002', 'Weizenmehl 550 25 kg', 25, 0, 1),
    (3, '2001', 'Dinkel Vollkornmehl 1 kg', 1, 0, 1),
    (4, '3001', 'Haferflocken 500 g', 0.5, 0, 1),
    (5, '9001', 'Mehlsack 25 kg', 0, 200, 0);
