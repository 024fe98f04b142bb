-- Stand-in for the maker's SQL Server database, in MariaDB's dialect: the tables, views and stored procedures that stubs/Crono and src/ use.
-- Stand-in for the maker's database: users, data-flow logs and configuration values (Crono.Settings).

CREATE TABLE Utente (
    IDUtente INT AUTO_INCREMENT PRIMARY KEY,
    UserName VARCHAR(50) DEFAULT '' UNIQUE,
    Password VARCHAR(100) COLLATE utf8mb4_bin DEFAULT ''
);

CREATE TABLE LogFlusso (
    IDLogFlusso BIGINT AUTO_INCREMENT PRIMARY KEY,
    IDPV INT DEFAULT -1,
    CodTipo INT DEFAULT 0,
    Data DATETIME(3) DEFAULT '1900-01-01',
    KEY (IDPV, CodTipo, Data)
);

CREATE TABLE Configurazione (
    TipoConf INT NOT NULL,
    ValoreConf INT NOT NULL,
    Valore VARCHAR(255) DEFAULT '',
    PRIMARY KEY (TipoConf, ValoreConf)
);
-- Stand-in for the maker's database: stores, customers, tills, articles and the other master data (Crono.Anag).

CREATE TABLE PuntoVendita (
    IDPV INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '' UNIQUE,
    Descrizione VARCHAR(255) DEFAULT '',
    FLMagEsterno BOOLEAN DEFAULT 0,
    DataDisattivazione DATETIME DEFAULT '1900-01-01',
    SuffissoDDT VARCHAR(10) DEFAULT '',
    SuffissoFattAcc VARCHAR(10) DEFAULT '',
    SuffissoFattDiff VARCHAR(10) DEFAULT '',
    SuffissoNotaCredito VARCHAR(10) DEFAULT '',
    SuffissoResoMerce VARCHAR(10) DEFAULT '',
    SuffissoPreventivo VARCHAR(10) DEFAULT ''
);

CREATE TABLE Nazione (
    IDNazione INT AUTO_INCREMENT PRIMARY KEY,
    Sigla VARCHAR(5) DEFAULT '' UNIQUE,
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE ClienteFatturazione (
    IDClienteFatt INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    RagioneSociale VARCHAR(255) DEFAULT '',
    PartitaIVA VARCHAR(20) DEFAULT '',
    CodiceFiscale VARCHAR(20) DEFAULT '',
    FatturaPA_CodTipo INT DEFAULT 0,
    FatturaPA_IDNazione INT DEFAULT -1,
    FatturaPA_Codice VARCHAR(10) DEFAULT '',
    FatturaPA_IndirizzoPEC VARCHAR(255) DEFAULT '',
    FatturaPA_EsigibilitaIVA INT DEFAULT 0,
    CodTipoStampaDDT INT DEFAULT 0,
    KEY (Codice), KEY (PartitaIVA), KEY (CodiceFiscale)
);

CREATE TABLE ClienteFatturazione_Destinazioni (
    IDClienteFattDest INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    IDClienteFatt INT DEFAULT -1,
    RagioneSociale VARCHAR(255) DEFAULT '',
    Indirizzo VARCHAR(255) DEFAULT '',
    CAP VARCHAR(10) DEFAULT '',
    Localita VARCHAR(100) DEFAULT '',
    Provincia VARCHAR(5) DEFAULT '',
    IDNazione INT DEFAULT -1,
    KEY (IDClienteFatt)
);

-- Crono.Contabilita, here so that the documents of parts 3x may refer to it.
CREATE TABLE ClienteFatturazione_SchemaPagamento (
    IDSchemaPagClienteFatt INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(255) DEFAULT '',
    FLDefault BOOLEAN DEFAULT 0
);

CREATE TABLE InfoComune (
    IDInfoComune INT AUTO_INCREMENT PRIMARY KEY,
    CodTipo SMALLINT DEFAULT 0,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(255) DEFAULT ''
);

CREATE TABLE AliquotaIVA (
    IDAliquotaIVA INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(10) DEFAULT '',
    Aliquota DECIMAL(5,2) DEFAULT 0,
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE UnitaMisura (
    IDUnitaMisura INT AUTO_INCREMENT PRIMARY KEY,
    Sigla VARCHAR(10) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT '',
    FLDefault BOOLEAN DEFAULT 0
);

CREATE TABLE RegCassa (
    IDRegCassa INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    IDPV INT DEFAULT -1,
    Descrizione VARCHAR(100) DEFAULT '',
    UNIQUE KEY (IDPV, Codice)
);

CREATE TABLE OperatoreRegCassa (
    IDOperatoreRegCassa INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    IDPV INT DEFAULT -1,
    Descrizione VARCHAR(100) DEFAULT '',
    UNIQUE KEY (IDPV, Codice)
);

CREATE TABLE RepartiCassa (
    IDRepartoCassa INT AUTO_INCREMENT PRIMARY KEY,
    Codice INT DEFAULT 0 UNIQUE,
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE ClusterPrezzi (
    IDClusterPrezzi INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT '',
    FLDefault BOOLEAN DEFAULT 0
);

CREATE TABLE Categoria (
    IDCategoria INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT '',
    IDRepartoCassa INT DEFAULT -1
);

CREATE TABLE CircuitoCashless (
    IDCircuitoCashless INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE ContoCorrente (
    IDContoCorrente INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT '',
    IBAN VARCHAR(34) DEFAULT ''
);

CREATE TABLE PrioritaOrdini (
    IDPrioritaOrdini INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE Agente (
    IDAgente INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE Produttore (
    IDProduttore INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE GruppoArticoli (
    IDGruppoArticoli INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE Fornitore (
    IDFornitore INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE Classe (
    IDClasse INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE SottoClasse (
    IDSottoClasse INT AUTO_INCREMENT PRIMARY KEY,
    IDClasse INT DEFAULT -1,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE Articolo (
    IDArt INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(50) DEFAULT '' UNIQUE,
    Descrizione VARCHAR(255) DEFAULT '',
    IDUnitaMisura INT DEFAULT -1,
    IDAliquotaIVA INT DEFAULT -1,
    IDProduttore INT DEFAULT -1,
    IDGruppoArticoli INT DEFAULT -1,
    IDFornitore INT DEFAULT -1,
    IDCategoria INT DEFAULT -1,
    IDClasse INT DEFAULT -1,
    IDSottoClasse INT DEFAULT -1,
    IDRepartoCassa INT DEFAULT -1,
    IDRepartoProd INT DEFAULT -1,
    FLArtGiacPV_Preferito BOOLEAN DEFAULT 0
);

CREATE VIEW viewArticolo AS
SELECT a.*, COALESCE(um.Sigla, '') AS SiglaUM, COALESCE(iva.Aliquota, 0) AS AliquotaIVA, COALESCE(iva.Codice, '') AS CodAliquotaIVA
FROM Articolo a
LEFT JOIN UnitaMisura um ON um.IDUnitaMisura = a.IDUnitaMisura
LEFT JOIN AliquotaIVA iva ON iva.IDAliquotaIVA = a.IDAliquotaIVA;

CREATE TABLE Articolo_PuntoVendita (
    IDArt INT NOT NULL,
    IDPV INT NOT NULL,
    QtaGiacenza DECIMAL(18,4) DEFAULT 0,
    QtaMisuraGiacenza DECIMAL(18,4) DEFAULT 0,
    PRIMARY KEY (IDArt, IDPV)
);

CREATE VIEW viewArticolo_PuntoVendita_Contatori AS
SELECT IDArt, IDPV, QtaGiacenza, QtaMisuraGiacenza FROM Articolo_PuntoVendita;

CREATE TABLE Articolo_CodiciCassa (
    CodVend VARCHAR(50) NOT NULL PRIMARY KEY,
    IDArt INT DEFAULT -1,
    KEY (IDArt)
);

CREATE TABLE Articolo_PrezzoVendCluster (
    IDArt INT NOT NULL,
    IDClusterPrezzi INT NOT NULL,
    Prezzo DECIMAL(18,4) DEFAULT 0,
    PRIMARY KEY (IDArt, IDClusterPrezzi)
);

CREATE TABLE Articolo_PuntoVendita_HoReCa (
    IDArt INT NOT NULL,
    IDPV INT NOT NULL,
    Prezzo DECIMAL(18,4) DEFAULT 0,
    FLAttivo BOOLEAN DEFAULT 1,
    PRIMARY KEY (IDArt, IDPV)
);

CREATE TABLE Articolo_PuntoVendita_HoReCaArtComposto (
    IDArt INT NOT NULL,
    IDPV INT NOT NULL,
    IDArtComponente INT NOT NULL,
    Quantita DECIMAL(18,4) DEFAULT 0,
    PRIMARY KEY (IDArt, IDPV, IDArtComponente)
);

CREATE TABLE Articolo_StoricoLotti (
    IDLotto INT AUTO_INCREMENT PRIMARY KEY,
    IDArt INT DEFAULT -1,
    Lotto VARCHAR(50) DEFAULT '',
    DataScadenza DATETIME DEFAULT '1900-01-01',
    KEY (IDArt)
);

CREATE TABLE AssortimentoArt (
    IDAssortimentoArt INT NOT NULL,
    IDArt INT NOT NULL,
    Descrizione VARCHAR(100) DEFAULT '',
    PRIMARY KEY (IDAssortimentoArt, IDArt)
);

-- The stock of the articles @IDs (a comma list, in that order) at each store IDPVn that is not -1:
-- one row per article, columns QtaGiacenzaPVn and QtaMisuraGiacenzaPVn.
DELIMITER $$
CREATE PROCEDURE uspArticoliGiacenzePuntiVenditaWS(IDPV1 INT, IDPV2 INT, IDPV3 INT, IDPV4 INT, IDPV5 INT, IDPV6 INT, IDPV7 INT, IDPV8 INT, IDPV9 INT, IDPV10 INT, IDPV11 INT, IDPV12 INT, IDPV13 INT, IDPV14 INT, IDPV15 INT, IDPV16 INT, IDPV17 INT, IDPV18 INT, IDPV19 INT, IDPV20 INT, IDPV21 INT, IDPV22 INT, IDPV23 INT, IDPV24 INT, IDPV25 INT, IDPV26 INT, IDPV27 INT, IDPV28 INT, IDPV29 INT, IDPV30 INT, IDs TEXT)
BEGIN
    DECLARE i INT DEFAULT 1;
    DECLARE pv INT;
    DECLARE Colonne TEXT DEFAULT '';
    WHILE i <= 30 DO
        SET pv = ELT(i, IDPV1, IDPV2, IDPV3, IDPV4, IDPV5, IDPV6, IDPV7, IDPV8, IDPV9, IDPV10, IDPV11, IDPV12, IDPV13, IDPV14, IDPV15, IDPV16, IDPV17, IDPV18, IDPV19, IDPV20, IDPV21, IDPV22, IDPV23, IDPV24, IDPV25, IDPV26, IDPV27, IDPV28, IDPV29, IDPV30);
        IF pv <> -1 THEN
            SET Colonne = CONCAT(Colonne,
                ', COALESCE(SUM(CASE WHEN g.IDPV = ', pv, ' THEN g.QtaGiacenza END), 0) AS QtaGiacenzaPV', i,
                ', COALESCE(SUM(CASE WHEN g.IDPV = ', pv, ' THEN g.QtaMisuraGiacenza END), 0) AS QtaMisuraGiacenzaPV', i);
        END IF;
        SET i = i + 1;
    END WHILE;
    SET @Elenco = COALESCE(IDs, '');
    SET @SQL = CONCAT('SELECT a.IDArt, a.Codice, a.Descrizione', Colonne,
        ' FROM Articolo a LEFT JOIN Articolo_PuntoVendita g ON g.IDArt = a.IDArt',
        ' WHERE FIND_IN_SET(a.IDArt, ?) > 0 GROUP BY a.IDArt, a.Codice, a.Descrizione ORDER BY FIND_IN_SET(a.IDArt, ?)');
    PREPARE Comando FROM @SQL;
    EXECUTE Comando USING @Elenco, @Elenco;
    DEALLOCATE PREPARE Comando;
END$$
DELIMITER ;
-- Stand-in for the maker's database: sales documents (headers, rows, VAT summaries, customer-order fulfilment).

-- CodTipo: DocVendTestata_Tipo (8 = customer order); CodStato: DocVendTestata_Stato; FatturaPA_CodStato: 1 = to transmit.
CREATE TABLE DocVendTestata (
    IDDocVendTestata BIGINT AUTO_INCREMENT PRIMARY KEY,
    WSID VARCHAR(100) DEFAULT '',
    Numero BIGINT DEFAULT 0,
    Suffisso VARCHAR(20) DEFAULT '',
    Data DATETIME DEFAULT '1900-01-01',
    DataConsegna DATETIME DEFAULT '1900-01-01',
    CodTipo INT DEFAULT 1,
    CodStato INT DEFAULT 0,
    IDPV INT DEFAULT -1,
    IDPVRitiro INT DEFAULT -1,
    IDClienteFatt INT DEFAULT -1,
    IDClienteFattDest INT DEFAULT -1,
    IDSchemaPagClienteFatt INT DEFAULT -1,
    Cliente_FatturaPA_CodTipo INT DEFAULT 0,
    Cliente_FatturaPA_IDNazione INT DEFAULT -1,
    Cliente_FatturaPA_Codice VARCHAR(10) DEFAULT '',
    Cliente_FatturaPA_IndirizzoPEC VARCHAR(255) DEFAULT '',
    Cliente_FatturaPA_CodEsigibilitaIVA INT DEFAULT 0,
    ValCostiScontiSubTot DECIMAL(18,2) DEFAULT 0,
    SpeseTrasportoPerc DECIMAL(18,4) DEFAULT 0,
    SpeseTrasportoVal DECIMAL(18,2) DEFAULT 0,
    SpeseTrasportoIVA DECIMAL(18,2) DEFAULT 0,
    SpeseTrasportoCodIVA VARCHAR(10) DEFAULT '',
    FatturaPA_CodStato INT DEFAULT 0,
    TimeStampCol DATETIME(3) NOT NULL DEFAULT CURRENT_TIMESTAMP(3) ON UPDATE CURRENT_TIMESTAMP(3),
    INDEX IX_DocVendTestata_WSID (WSID),
    INDEX IX_DocVendTestata_Numero (CodTipo, IDPV, Numero)
);

CREATE VIEW viewDocVendTestata AS
SELECT t.*, COALESCE(pv.Codice, '') AS CodPV, COALESCE(pr.Codice, '') AS CodPVRitiro,
       COALESCE(cf.Codice, '') AS CodClienteFatt, COALESCE(cf.RagioneSociale, '') AS RagioneSociale
FROM DocVendTestata t
LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN PuntoVendita pr ON pr.IDPV = t.IDPVRitiro
LEFT JOIN ClienteFatturazione cf ON cf.IDClienteFatt = t.IDClienteFatt;

-- CodTipo: DocVendRiga_Tipo; FLEvaso/CodOmaggio hold the fields Evaso/TipoOmaggio.
CREATE TABLE DocVendRighe (
    IDDocVendTestata BIGINT NOT NULL,
    NumRiga INT NOT NULL,
    CodTipo INT DEFAULT 0,
    IDArt INT DEFAULT -1,
    CodArt VARCHAR(50) DEFAULT '',
    CodTipoVendArt INT DEFAULT 0,
    IDLotto INT DEFAULT -1,
    Lotto VARCHAR(50) DEFAULT '',
    CodTipoLotto INT DEFAULT 0,
    DataLotto DATETIME DEFAULT '1900-01-01',
    DataScadenzaLotto DATETIME DEFAULT '1900-01-01',
    Descrizione VARCHAR(255) DEFAULT '',
    AliquotaIVA DECIMAL(18,2) DEFAULT 0,
    CodAliquotaIVA VARCHAR(10) DEFAULT '',
    Prezzo DECIMAL(18,4) DEFAULT 0,
    ScontoVal DECIMAL(18,4) DEFAULT 0,
    ScontoPerc VARCHAR(50) DEFAULT '',
    CostoAggVal DECIMAL(18,4) DEFAULT 0,
    CostoAggPerc DECIMAL(18,4) DEFAULT 0,
    PrezzoNetto DECIMAL(18,4) DEFAULT 0,
    PezziImballo INT DEFAULT 0,
    IDUnitaMisura INT DEFAULT -1,
    Quantita INT DEFAULT 0,
    QtaMisura DECIMAL(18,4) DEFAULT 0,
    Imponibile DECIMAL(18,4) DEFAULT 0,
    Imposta DECIMAL(18,4) DEFAULT 0,
    IDScontrino BIGINT DEFAULT -1,
    IDDocVendTestataRif BIGINT DEFAULT -1,
    NumRigaRif INT DEFAULT -1,
    ArtCompostoNumRigaRif INT DEFAULT -1,
    Nota VARCHAR(1000) DEFAULT '',
    QuantitaEvasa INT DEFAULT 0,
    QtaMisuraEvasa DECIMAL(18,4) DEFAULT 0,
    FLEvaso BOOLEAN DEFAULT 0,
    CodOmaggio INT DEFAULT 0,
    ValVentilazione DECIMAL(18,4) DEFAULT 0,
    TimeStampCol DATETIME(3) NOT NULL DEFAULT CURRENT_TIMESTAMP(3) ON UPDATE CURRENT_TIMESTAMP(3),
    PRIMARY KEY (IDDocVendTestata, NumRiga),
    INDEX IX_DocVendRighe_Rif (IDDocVendTestataRif, NumRigaRif),
    INDEX IX_DocVendRighe_Scontrino (IDScontrino)
);

-- CodArt: the code of the article that IDArt names, else the one stored.
CREATE VIEW viewDocVendRighe AS
SELECT r.IDDocVendTestata, r.NumRiga, r.CodTipo, r.IDArt, COALESCE(a.Codice, r.CodArt) AS CodArt, r.CodTipoVendArt, r.IDLotto, r.Lotto,
       r.CodTipoLotto, r.DataLotto, r.DataScadenzaLotto, r.Descrizione, r.AliquotaIVA, r.CodAliquotaIVA, r.Prezzo, r.ScontoVal, r.ScontoPerc,
       r.CostoAggVal, r.CostoAggPerc, r.PrezzoNetto, r.PezziImballo, r.IDUnitaMisura, r.Quantita, r.QtaMisura, r.Imponibile, r.Imposta,
       r.IDScontrino, r.IDDocVendTestataRif, r.NumRigaRif, r.ArtCompostoNumRigaRif, r.Nota, r.QuantitaEvasa, r.QtaMisuraEvasa, r.FLEvaso,
       r.CodOmaggio, r.ValVentilazione, r.TimeStampCol, COALESCE(u.Sigla, '') AS SiglaUnitaMisura
FROM DocVendRighe r LEFT JOIN Articolo a ON a.IDArt = r.IDArt LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = r.IDUnitaMisura;

CREATE TABLE DocVendRiepilogoIVA (
    IDDocVendTestata BIGINT NOT NULL,
    IDAliquotaIVA INT NOT NULL,
    Imponibile DECIMAL(18,2) DEFAULT 0,
    Imposta DECIMAL(18,2) DEFAULT 0,
    PRIMARY KEY (IDDocVendTestata, IDAliquotaIVA)
);

CREATE VIEW viewDocVendRiepilogoIVA AS
SELECT r.*, COALESCE(a.Codice, '') AS CodAliquotaIVA, COALESCE(a.Aliquota, 0) AS Aliquota, COALESCE(a.Descrizione, '') AS DescrAliquotaIVA
FROM DocVendRiepilogoIVA r LEFT JOIN AliquotaIVA a ON a.IDAliquotaIVA = r.IDAliquotaIVA;

-- The rows of the customer orders (DocVendTestata.CodTipo 8) with what is fulfilled; description rows (CodTipo 1) left out.
CREATE VIEW viewOrdiniClienteEvasioneArticoli AS
SELECT r.IDDocVendTestata, r.NumRiga, t.Numero, t.Suffisso, t.Data, t.CodStato, t.IDPV, COALESCE(pv.Codice, '') AS CodPV,
       t.IDClienteFatt, COALESCE(cf.Codice, '') AS CodClienteFatt, COALESCE(cf.RagioneSociale, '') AS RagioneSociale,
       r.CodTipo, r.IDArt, r.CodArt, r.Descrizione, r.IDUnitaMisura, COALESCE(u.Sigla, '') AS SiglaUnitaMisura,
       r.Prezzo, r.PrezzoNetto, r.Imponibile, r.Quantita, r.QtaMisura, r.QuantitaEvasa, r.QtaMisuraEvasa,
       r.Quantita - r.QuantitaEvasa AS QuantitaDaEvadere, r.QtaMisura - r.QtaMisuraEvasa AS QtaMisuraDaEvadere,
       r.FLEvaso, r.Nota, r.TimeStampCol
FROM DocVendRighe r
JOIN DocVendTestata t ON t.IDDocVendTestata = r.IDDocVendTestata
LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN ClienteFatturazione cf ON cf.IDClienteFatt = t.IDClienteFatt
LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = r.IDUnitaMisura
WHERE t.CodTipo = 8 AND r.CodTipo <> 1;

-- The rows of a document as the simplified list gives them (every stored row is valid).
DELIMITER $$
CREATE PROCEDURE uspGetElencoSemplificatoDocVendRige(IN IDDocVendTestata BIGINT)
BEGIN
    SELECT r.NumRiga, r.CodTipo, 1 AS FLValida, r.IDArt, COALESCE(a.Codice, r.CodArt) AS CodArt, '' AS CodArtCassa, r.Descrizione, r.AliquotaIVA, r.CodAliquotaIVA,
           r.Prezzo, COALESCE(u.Sigla, '') AS SiglaUM, r.Quantita, r.QtaMisura, r.Imponibile, r.Imposta, r.IDScontrino,
           r.ArtCompostoNumRigaRif, r.CodOmaggio
    FROM DocVendRighe r LEFT JOIN Articolo a ON a.IDArt = r.IDArt LEFT JOIN UnitaMisura u ON u.IDUnitaMisura = r.IDUnitaMisura
    WHERE r.IDDocVendTestata = IDDocVendTestata
    ORDER BY r.NumRiga;
END$$
DELIMITER ;
-- Stand-in for the maker's database: goods transfers, receipts, cash control and e-drawers (Crono.Doc).

CREATE TABLE DocTrasfMerciTestata (
    IDDocTrasfMerciTestata BIGINT AUTO_INCREMENT PRIMARY KEY,
    WSID VARCHAR(50) NOT NULL DEFAULT '',
    Numero BIGINT NOT NULL DEFAULT 0,
    Data DATETIME NOT NULL DEFAULT '1900-01-01',
    IDPVSorg INT NOT NULL DEFAULT -1,
    IDPVDest INT NOT NULL DEFAULT -1,
    Nota VARCHAR(1000) NOT NULL DEFAULT '',
    TimeStampCol DATETIME(3) NOT NULL DEFAULT CURRENT_TIMESTAMP(3) ON UPDATE CURRENT_TIMESTAMP(3),
    KEY (WSID),
    KEY (IDPVSorg, Data)
);

CREATE VIEW viewDocTrasfMerciTestata AS
SELECT t.*, COALESCE(s.Codice, '') AS CodPVSorg, COALESCE(d.Codice, '') AS CodPVDest
FROM DocTrasfMerciTestata t
LEFT JOIN PuntoVendita s ON s.IDPV = t.IDPVSorg
LEFT JOIN PuntoVendita d ON d.IDPV = t.IDPVDest;

CREATE TABLE DocTrasfMerciRighe (
    IDDocTrasfMerciTestata BIGINT NOT NULL,
    NumRiga INT NOT NULL,
    CodTipo INT NOT NULL DEFAULT 0,
    IDArt INT NOT NULL DEFAULT -1,
    CodArt VARCHAR(50) NOT NULL DEFAULT '',
    IDLotto INT NOT NULL DEFAULT -1,
    Descrizione VARCHAR(255) NOT NULL DEFAULT '',
    AliquotaIVA DECIMAL(5,2) NOT NULL DEFAULT 0,
    Costo DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDUnitaMisura INT NOT NULL DEFAULT -1,
    SiglaUM VARCHAR(10) NOT NULL DEFAULT '',
    Quantita DECIMAL(18,4) NOT NULL DEFAULT 0,
    QtaMisura DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDDocVendTestataRif BIGINT NOT NULL DEFAULT -1,
    NumRigaRif INT NOT NULL DEFAULT -1,
    Nota VARCHAR(1000) NOT NULL DEFAULT '',
    TimeStampCol DATETIME(3) NOT NULL DEFAULT CURRENT_TIMESTAMP(3) ON UPDATE CURRENT_TIMESTAMP(3),
    PRIMARY KEY (IDDocTrasfMerciTestata, NumRiga)
);

CREATE VIEW viewDocTrasfMerciRighe AS
SELECT r.*, r.SiglaUM AS SiglaUnitaMisura FROM DocTrasfMerciRighe r;

CREATE TABLE Scontrino (
    IDScontrino BIGINT AUTO_INCREMENT PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT -1,
    IDRegCassa INT NOT NULL DEFAULT -1,
    IDOperatoreRegCassa INT NOT NULL DEFAULT -1,
    NumTransazione INT NOT NULL DEFAULT 0,
    Inizio DATETIME(3) NOT NULL DEFAULT '1900-01-01',
    Fine DATETIME(3) NOT NULL DEFAULT '1900-01-01',
    Totale DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDTesseraFid INT NOT NULL DEFAULT -1,
    TimeStampCol DATETIME(3) NOT NULL DEFAULT CURRENT_TIMESTAMP(3) ON UPDATE CURRENT_TIMESTAMP(3),
    KEY (IDPV, IDRegCassa, NumTransazione)
);

CREATE VIEW viewScontrino AS
SELECT s.*, COALESCE(pv.Codice, '') AS CodPV, COALESCE(rc.Codice, '') AS CodRegCassa, COALESCE(op.Codice, '') AS CodOperatoreRegCassa
FROM Scontrino s
LEFT JOIN PuntoVendita pv ON pv.IDPV = s.IDPV
LEFT JOIN RegCassa rc ON rc.IDRegCassa = s.IDRegCassa
LEFT JOIN OperatoreRegCassa op ON op.IDOperatoreRegCassa = s.IDOperatoreRegCassa;

CREATE TABLE ScontrinoDettaglio (
    IDScontrino BIGINT NOT NULL,
    NumRiga INT NOT NULL,
    CodTipo INT NOT NULL DEFAULT 0,
    CodStato INT NOT NULL DEFAULT 0,
    Codice VARCHAR(50) NOT NULL DEFAULT '',
    Descrizione VARCHAR(255) NOT NULL DEFAULT '',
    Importo DECIMAL(18,4) NOT NULL DEFAULT 0,
    AliquotaIVA DECIMAL(5,2) NOT NULL DEFAULT 0,
    Quantita INT NOT NULL DEFAULT 0,
    Peso DECIMAL(18,4) NOT NULL DEFAULT 0,
    IDRepartoCassa INT NOT NULL DEFAULT -1,
    IDRepStatPV INT NOT NULL DEFAULT -1,
    CodTipoInput INT NOT NULL DEFAULT 0,
    CodTipoPrezzo INT NOT NULL DEFAULT 0,
    CodTipoOfferta INT NOT NULL DEFAULT 0,
    IsOffertaFid BOOLEAN NOT NULL DEFAULT 0,
    Punti INT NOT NULL DEFAULT 0,
    IDRaccoltaFid INT NOT NULL DEFAULT -1,
    FLFidelityImported BOOLEAN NOT NULL DEFAULT 0,
    InfoDC VARCHAR(1000) NOT NULL DEFAULT '',
    PRIMARY KEY (IDScontrino, NumRiga)
);

CREATE TABLE InfoCtrlIncasso (
    IDInfoCtrlIncasso BIGINT AUTO_INCREMENT PRIMARY KEY,
    IDPV INT NOT NULL DEFAULT -1,
    IDRegCassa INT NOT NULL DEFAULT -1,
    Data DATETIME NOT NULL DEFAULT '1900-01-01',
    Corrispettivo DECIMAL(18,2) NOT NULL DEFAULT 0,
    SaldoCassaIniziale DECIMAL(18,2) NOT NULL DEFAULT 0,
    VersamentiBanca DECIMAL(18,2) NOT NULL DEFAULT 0,
    UsciteCassa DECIMAL(18,2) NOT NULL DEFAULT 0,
    FLInfoVerificate BOOLEAN NOT NULL DEFAULT 0,
    LogModifiche TEXT NOT NULL DEFAULT '',
    Nota VARCHAR(1000) NOT NULL DEFAULT '',
    UNIQUE KEY (IDPV, IDRegCassa, Data)
);

CREATE TABLE InfoCtrlIncasso_AliquoteIVA (
    IDInfoCtrlIncasso BIGINT NOT NULL,
    Aliquota DECIMAL(5,2) NOT NULL,
    Importo DECIMAL(18,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (IDInfoCtrlIncasso, Aliquota)
);

CREATE VIEW viewInfoCtrlIncasso_AliquoteIVA AS
SELECT a.Aliquota, a.Importo, i.*
FROM InfoCtrlIncasso_AliquoteIVA a JOIN InfoCtrlIncasso i ON i.IDInfoCtrlIncasso = a.IDInfoCtrlIncasso;

CREATE TABLE InfoCtrlIncasso_CircuitiCashless (
    IDInfoCtrlIncasso BIGINT NOT NULL,
    IDCircuitoCashless INT NOT NULL,
    Importo DECIMAL(18,2) NOT NULL DEFAULT 0,
    PRIMARY KEY (IDInfoCtrlIncasso, IDCircuitoCashless)
);

CREATE VIEW viewInfoCtrlIncasso_CircuitiCashless AS
SELECT c.IDCircuitoCashless, c.Importo, COALESCE(cc.Descrizione, '') AS DescrCircuitoCashless, i.*
FROM InfoCtrlIncasso_CircuitiCashless c
JOIN InfoCtrlIncasso i ON i.IDInfoCtrlIncasso = c.IDInfoCtrlIncasso
LEFT JOIN CircuitoCashless cc ON cc.IDCircuitoCashless = c.IDCircuitoCashless;

-- Sales invoices (immediate, accompanying, deferred) made from receipts, per store, till of the receipt, day and rate,
-- beside the cash-control record of that store, till and day.
CREATE VIEW viewInfoCtrlIncasso_AliquotaIVAFattScontrino AS
SELECT f.Aliquota, f.Importo, f.NumFattMin, f.NumFattMax, i.*
FROM InfoCtrlIncasso i
JOIN (SELECT t.IDPV, s.IDRegCassa, CAST(t.Data AS DATE) AS Data, r.AliquotaIVA AS Aliquota, SUM(r.Imponibile + r.Imposta) AS Importo,
             MIN(t.Numero) AS NumFattMin, MAX(t.Numero) AS NumFattMax
      FROM DocVendTestata t
      JOIN DocVendRighe r ON r.IDDocVendTestata = t.IDDocVendTestata
      JOIN Scontrino s ON s.IDScontrino = r.IDScontrino
      WHERE r.IDScontrino <> -1 AND t.CodTipo IN (2, 3, 4)
      GROUP BY t.IDPV, s.IDRegCassa, CAST(t.Data AS DATE), r.AliquotaIVA) f
  ON f.IDPV = i.IDPV AND f.IDRegCassa = i.IDRegCassa AND f.Data = i.Data;

CREATE TABLE EDrawer (
    IDEDrawer INT AUTO_INCREMENT PRIMARY KEY,
    Codice INT NOT NULL DEFAULT 0,
    Descrizione VARCHAR(255) NOT NULL DEFAULT '',
    IDPV INT NOT NULL DEFAULT -1,
    IDRegCassa INT NOT NULL DEFAULT -1
);

CREATE TABLE EDrawerTransaction (
    IDEDrawerTransaction BIGINT AUTO_INCREMENT PRIMARY KEY,
    IDEDrawer INT NOT NULL DEFAULT -1,
    IDPV INT NOT NULL DEFAULT -1,
    Data DATETIME NOT NULL DEFAULT '1900-01-01',
    CodTipo INT NOT NULL DEFAULT 0,
    Importo DECIMAL(18,2) NOT NULL DEFAULT 0,
    IDScontrino BIGINT NOT NULL DEFAULT -1
);
-- Stand-in for the maker's database: payments and due dates of billing customers (Crono.Contabilita; the payment schemes are in 20-anag.sql).

CREATE TABLE ClienteFatturazione_ScadenzaPagamento (
    IDScadenzaPagClienteFatt BIGINT AUTO_INCREMENT PRIMARY KEY,
    IDClienteFatt INT DEFAULT -1,
    IDDoc BIGINT DEFAULT -1,
    FLDocRifat BOOLEAN DEFAULT 0,
    DataScadenza DATETIME DEFAULT '1900-01-01',
    Importo DECIMAL(18,2) DEFAULT 0,
    KEY (IDDoc)
);

CREATE TABLE ClienteFatturazione_Pagamento (
    IDPagamentoClienteFatt BIGINT AUTO_INCREMENT PRIMARY KEY,
    IDClienteFatt INT DEFAULT -1,
    IDContoCorrente INT DEFAULT -1,
    Data DATETIME DEFAULT '1900-01-01',
    Importo DECIMAL(18,2) DEFAULT 0,
    Descrizione VARCHAR(255) DEFAULT ''
);

CREATE TABLE ClienteFatturazione_PagamentoScadenza (
    IDPagamentoClienteFatt BIGINT NOT NULL,
    IDScadenzaPagClienteFatt BIGINT NOT NULL,
    Importo DECIMAL(18,2) DEFAULT 0,
    PRIMARY KEY (IDPagamentoClienteFatt, IDScadenzaPagClienteFatt)
);
-- Stand-in for the maker's database: the reports on customer orders (by delivery date) and on fidelity cards (holders' data
-- stored with AES_ENCRYPT and the pass phrase; spend = receipt totals). Comma lists; an empty Magazzino list means all.

CREATE TABLE RepartoProd (
    IDRepartoProd INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE VIEW viewRptArticoliOrdinati AS
SELECT t.DataConsegna, t.CodStato, t.IDPV, COALESCE(pv.Codice, '') AS CodPV, t.IDClienteFatt, COALESCE(cf.RagioneSociale, '') AS RagioneSociale,
       COALESCE(a.IDRepartoProd, -1) AS IDRepartoProd, COALESCE(rp.Descrizione, '') AS DescrRepartoProd, r.IDArt, COALESCE(a.Codice, r.CodArt) AS CodArt, COALESCE(a.Descrizione, r.Descrizione) AS Descrizione,
       r.Quantita, r.QtaMisura
FROM DocVendTestata t
JOIN DocVendRighe r ON r.IDDocVendTestata = t.IDDocVendTestata
LEFT JOIN Articolo a ON a.IDArt = r.IDArt
LEFT JOIN RepartoProd rp ON rp.IDRepartoProd = a.IDRepartoProd
LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN ClienteFatturazione cf ON cf.IDClienteFatt = t.IDClienteFatt
WHERE t.CodTipo = 8 AND r.IDArt <> -1;

CREATE TABLE RaccoltaFid (
    IDRaccoltaFid INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(20) DEFAULT '',
    Descrizione VARCHAR(100) DEFAULT ''
);

CREATE TABLE ClienteFid (
    IDClienteFid INT AUTO_INCREMENT PRIMARY KEY,
    Cognome VARBINARY(512),
    Nome VARBINARY(512),
    Email VARBINARY(512)
);

CREATE TABLE TesseraFid (
    IDTesseraFid INT AUTO_INCREMENT PRIMARY KEY,
    Codice VARCHAR(30) DEFAULT '' UNIQUE,
    IDClienteFid INT DEFAULT -1
);

DELIMITER $$
CREATE PROCEDURE uspRptArticoliOrdinati(DataConsInizio DATE, DataConsFine DATE, IDRepartiProd TEXT)
BEGIN
    SELECT IDRepartoProd, DescrRepartoProd, IDArt, CodArt, Descrizione, SUM(Quantita) AS Quantita, SUM(QtaMisura) AS QtaMisura
    FROM viewRptArticoliOrdinati
    WHERE CAST(DataConsegna AS DATE) BETWEEN DataConsInizio AND DataConsFine
      AND (IFNULL(IDRepartiProd, '') = '' OR FIND_IN_SET(IDRepartoProd, IDRepartiProd))
    GROUP BY IDRepartoProd, DescrRepartoProd, IDArt, CodArt, Descrizione
    ORDER BY DescrRepartoProd, CodArt;
END$$

CREATE PROCEDURE uspRptArticoliOrdinatiPV(IDPuntiVendita TEXT, DataConsInizio DATE, DataConsFine DATE, CodStato TEXT)
BEGIN
    SELECT IDPV, CodPV, IDArt, CodArt, Descrizione, SUM(Quantita) AS Quantita, SUM(QtaMisura) AS QtaMisura
    FROM viewRptArticoliOrdinati v
    WHERE CAST(DataConsegna AS DATE) BETWEEN DataConsInizio AND DataConsFine
      AND (IFNULL(IDPuntiVendita, '') = '' OR FIND_IN_SET(v.IDPV, IDPuntiVendita))
      AND (IFNULL(CodStato, '') = '' OR FIND_IN_SET(v.CodStato, CodStato))
    GROUP BY IDPV, CodPV, IDArt, CodArt, Descrizione
    ORDER BY CodPV, CodArt;
END$$

CREATE PROCEDURE uspRptArticoliOrdinatiPVCliente(IDPuntiVendita TEXT, DataConsInizio DATE, DataConsFine DATE, CodStato TEXT)
BEGIN
    SELECT IDPV, CodPV, IDClienteFatt, RagioneSociale, IDArt, CodArt, Descrizione, SUM(Quantita) AS Quantita, SUM(QtaMisura) AS QtaMisura
    FROM viewRptArticoliOrdinati v
    WHERE CAST(DataConsegna AS DATE) BETWEEN DataConsInizio AND DataConsFine
      AND (IFNULL(IDPuntiVendita, '') = '' OR FIND_IN_SET(v.IDPV, IDPuntiVendita))
      AND (IFNULL(CodStato, '') = '' OR FIND_IN_SET(v.CodStato, CodStato))
    GROUP BY IDPV, CodPV, IDClienteFatt, RagioneSociale, IDArt, CodArt, Descrizione
    ORDER BY CodPV, RagioneSociale, CodArt;
END$$

CREATE PROCEDURE uspRptArticoliOrdinatiPVRepProdCliente(IDPuntiVendita TEXT, IDRepartiProd TEXT, DataConsInizio DATE, DataConsFine DATE, CodStato TEXT)
BEGIN
    SELECT IDPV, CodPV, IDRepartoProd, DescrRepartoProd, IDClienteFatt, RagioneSociale, IDArt, CodArt, Descrizione,
           SUM(Quantita) AS Quantita, SUM(QtaMisura) AS QtaMisura
    FROM viewRptArticoliOrdinati v
    WHERE CAST(DataConsegna AS DATE) BETWEEN DataConsInizio AND DataConsFine
      AND (IFNULL(IDPuntiVendita, '') = '' OR FIND_IN_SET(v.IDPV, IDPuntiVendita))
      AND (IFNULL(IDRepartiProd, '') = '' OR FIND_IN_SET(v.IDRepartoProd, IDRepartiProd))
      AND (IFNULL(CodStato, '') = '' OR FIND_IN_SET(v.CodStato, CodStato))
    GROUP BY IDPV, CodPV, IDRepartoProd, DescrRepartoProd, IDClienteFatt, RagioneSociale, IDArt, CodArt, Descrizione
    ORDER BY CodPV, DescrRepartoProd, RagioneSociale, CodArt;
END$$

CREATE PROCEDURE uspRptEstrattoContoTesseraRaccolta(CodTessera VARCHAR(30), IDRaccoltaFid INT, PassPhrase VARCHAR(255))
BEGIN
    SELECT tf.Codice AS CodTessera, CAST(AES_DECRYPT(c.Cognome, PassPhrase) AS CHAR) AS Cognome, CAST(AES_DECRYPT(c.Nome, PassPhrase) AS CHAR) AS Nome,
           s.IDScontrino, COALESCE(pv.Codice, '') AS CodPV, s.NumTransazione, s.Inizio AS Data, s.Totale, SUM(d.Punti) AS Punti,
           SUM(SUM(d.Punti)) OVER (ORDER BY s.Inizio, s.IDScontrino) AS PuntiProgressivi
    FROM TesseraFid tf
    JOIN Scontrino s ON s.IDTesseraFid = tf.IDTesseraFid
    JOIN ScontrinoDettaglio d ON d.IDScontrino = s.IDScontrino AND d.IDRaccoltaFid = IDRaccoltaFid AND d.CodStato = 1
    LEFT JOIN ClienteFid c ON c.IDClienteFid = tf.IDClienteFid
    LEFT JOIN PuntoVendita pv ON pv.IDPV = s.IDPV
    WHERE tf.Codice = CodTessera
    GROUP BY s.IDScontrino
    ORDER BY s.Inizio, s.IDScontrino;
END$$

CREATE PROCEDURE uspRptFidelityClientiCrescitaFlessione(IDPuntiVendita TEXT, DataInizio1 DATE, DataFine1 DATE, DataInizio2 DATE, DataFine2 DATE, PassPhrase VARCHAR(255))
BEGIN
    SELECT c.IDClienteFid, CAST(AES_DECRYPT(c.Cognome, PassPhrase) AS CHAR) AS Cognome, CAST(AES_DECRYPT(c.Nome, PassPhrase) AS CHAR) AS Nome,
           CAST(AES_DECRYPT(c.Email, PassPhrase) AS CHAR) AS Email, x.Spesa1, x.Spesa2, x.Spesa2 - x.Spesa1 AS Variazione,
           ROUND(100 * (x.Spesa2 - x.Spesa1) / NULLIF(x.Spesa1, 0), 2) AS VariazionePerc
    FROM (SELECT tf.IDClienteFid,
                 SUM(CASE WHEN CAST(s.Inizio AS DATE) BETWEEN DataInizio1 AND DataFine1 THEN s.Totale ELSE 0 END) AS Spesa1,
                 SUM(CASE WHEN CAST(s.Inizio AS DATE) BETWEEN DataInizio2 AND DataFine2 THEN s.Totale ELSE 0 END) AS Spesa2
          FROM Scontrino s JOIN TesseraFid tf ON tf.IDTesseraFid = s.IDTesseraFid
          WHERE FIND_IN_SET(s.IDPV, IDPuntiVendita)
            AND ((CAST(s.Inizio AS DATE) BETWEEN DataInizio1 AND DataFine1) OR (CAST(s.Inizio AS DATE) BETWEEN DataInizio2 AND DataFine2))
          GROUP BY tf.IDClienteFid) x
    JOIN ClienteFid c ON c.IDClienteFid = x.IDClienteFid
    ORDER BY Variazione, c.IDClienteFid;
END$$

CREATE PROCEDURE uspRptFidelityClientiAttiviPeriodo(IDPuntiVendita TEXT, DataInizio DATE, DataFine DATE, ValSpesaMin DECIMAL(18,4), ValSpesaMax DECIMAL(18,4), PassPhrase VARCHAR(255))
BEGIN
    SELECT c.IDClienteFid, CAST(AES_DECRYPT(c.Cognome, PassPhrase) AS CHAR) AS Cognome, CAST(AES_DECRYPT(c.Nome, PassPhrase) AS CHAR) AS Nome,
           CAST(AES_DECRYPT(c.Email, PassPhrase) AS CHAR) AS Email, x.NumScontrini, x.Spesa
    FROM (SELECT tf.IDClienteFid, COUNT(*) AS NumScontrini, SUM(s.Totale) AS Spesa
          FROM Scontrino s JOIN TesseraFid tf ON tf.IDTesseraFid = s.IDTesseraFid
          WHERE FIND_IN_SET(s.IDPV, IDPuntiVendita) AND CAST(s.Inizio AS DATE) BETWEEN DataInizio AND DataFine
          GROUP BY tf.IDClienteFid) x
    JOIN ClienteFid c ON c.IDClienteFid = x.IDClienteFid
    WHERE x.Spesa BETWEEN ValSpesaMin AND ValSpesaMax
    ORDER BY x.Spesa DESC, c.IDClienteFid;
END$$
DELIMITER ;
