-- Seed script of the SQL Server stand-in: the part of the XL database that the program and the
-- XL API stand-in use, run on a data file attached under the schema name CDN.
CREATE TABLE CDN.Firma (Frm_GidFirma INTEGER, Frm_GidNumer INTEGER, Frm_NIP TEXT, Frm_Nazwa1 TEXT);
INSERT INTO CDN.Firma VALUES (449892, 1, '123-456-32-18', 'GarlaTo');

CREATE TABLE CDN.Bazy (Baz_Nazwa TEXT, Baz_NazwaBazy TEXT, Baz_Nieaktywna INTEGER);
INSERT INTO CDN.Bazy VALUES ('GarlaTo', 'ERPXL_GarlaTo', 0);
INSERT INTO CDN.Bazy VALUES ('Druga', 'ERPXL_Druga', 0);
INSERT INTO CDN.Bazy VALUES ('Archiwum', 'ERPXL_Archiwum', 1);

CREATE TABLE CDN.KntKarty (Knt_GIDNumer INTEGER PRIMARY KEY, Knt_GIDTyp INTEGER DEFAULT 32,
    Knt_GIDFirma INTEGER, Knt_Akronim TEXT UNIQUE, Knt_Nazwa1 TEXT, Knt_Nazwa2 TEXT, Knt_Nazwa3 TEXT,
    Knt_Nip TEXT, Knt_KodP TEXT, Knt_Miasto TEXT, Knt_Ulica TEXT,
    Knt_LimitTerminowy INTEGER, Knt_MaxLimitWart TEXT, Knt_MaxDniPoTerminie INTEGER);
INSERT INTO CDN.KntKarty (Knt_GIDFirma, Knt_Akronim, Knt_Nazwa1, Knt_Nip) VALUES (449892, '!INCYDENTALNY', 'Kontrahent incydentalny', '');
INSERT INTO CDN.KntKarty (Knt_GIDFirma, Knt_Akronim, Knt_Nazwa1, Knt_Nip, Knt_KodP, Knt_Miasto, Knt_Ulica)
    VALUES (449892, 'KOWALSKI', 'Jan Kowalski Handel', '5260001246', '00-950', 'Warszawa', 'ul. Prosta 1');

-- The XL API stand-in's own tables: VAT register documents (Dok_Stan 0 = in the buffer, 1 = closed)
-- and their lines (Elem_Rodzaj 'VAT' from XLDodajVAT, 'TOWAR' from XLDodajPozycje).
CREATE TABLE CDN.XLDokumenty (Dok_Id INTEGER PRIMARY KEY, Dok_Typ INTEGER, Dok_ZwrTyp INTEGER,
    Dok_Korekta INTEGER, Dok_Rejestr TEXT, Dok_Akronim TEXT, Dok_Data INTEGER, Dok_DataSpr INTEGER,
    Dok_DataVat INTEGER, Dok_RokVAT INTEGER, Dok_MiesiacVAT INTEGER, Dok_DokumentObcy TEXT,
    Dok_Forma INTEGER, Dok_Opis TEXT, Dok_Stan INTEGER DEFAULT 0);
CREATE TABLE CDN.XLDokElem (Elem_Id INTEGER PRIMARY KEY, Elem_DokId INTEGER, Elem_Rodzaj TEXT,
    Elem_TowarNazwa TEXT, Elem_Ilosc REAL, Elem_Cena REAL, Elem_Wartosc REAL, Elem_WartoscVat REAL,
    Elem_StawkaPod INTEGER, Elem_TypKorekty INTEGER, Elem_DeklRok INTEGER, Elem_DeklMiesiac INTEGER);
