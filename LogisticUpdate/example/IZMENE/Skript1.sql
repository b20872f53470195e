DELETE CTPosebneOznake WHERE TarifniBroj = '0101'
|
INSERT INTO CTPosebneOznake (TarifniBroj, Oznaka, TipOznake) VALUES ('0101', 1, 1)
