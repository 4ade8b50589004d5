-- Analyses and parameters with external codes for 006_IZISUPU (GLU -> GLUK, HB+WBC -> panel KKS1, CRP -> CRP1 by its own code)
DELETE FROM AnalizaHemPar WHERE Analiza IN ('GLUK','KKS1','CRP1');
DELETE FROM HemPar WHERE HemPar IN ('GLU1','HGB1','WBC1');
DELETE FROM Analiza WHERE Analiza IN ('GLUK','KKS1','CRP1');
INSERT INTO Analiza(Analiza,Naziv,EksSifra,Status) VALUES ('GLUK','Glukoza','','A'),('KKS1','Krvna slika','','A'),('CRP1','CRP','CRP','A');
INSERT INTO HemPar(HemPar,Naziv,EksSifra,Status) VALUES ('GLU1','Glukoza','GLU','A'),('HGB1','Hemoglobin','HB','A'),('WBC1','Leukociti','WBC','A');
INSERT INTO AnalizaHemPar(Analiza,HemPar,RBr,Status) VALUES ('GLUK','GLU1',1,'A'),('KKS1','HGB1',1,'A'),('KKS1','WBC1',2,'A');
