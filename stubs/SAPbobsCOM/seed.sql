-- Stand-in for the Business One DI API: what a new company database holds the first time it is
-- opened. Chart of accounts, business partners with their debitor account, VAT groups with their
-- tax account, numbering series, and the journal entry tables.
CREATE TABLE OACT (AcctCode TEXT PRIMARY KEY, AcctName TEXT);
CREATE TABLE OCRD (CardCode TEXT PRIMARY KEY, CardName TEXT, CardType TEXT, DebPayAcct TEXT);
CREATE TABLE OVTG (Code TEXT PRIMARY KEY, Name TEXT, Account TEXT);
CREATE TABLE NNM1 (Series INTEGER PRIMARY KEY, ObjectCode TEXT, SeriesName TEXT, NextNumber INTEGER);
CREATE TABLE OJDT (TransId INTEGER PRIMARY KEY, Series INTEGER, Number INTEGER, RefDate TEXT,
                   DueDate TEXT, TaxDate TEXT, Memo TEXT, Ref1 TEXT, Ref2 TEXT);
CREATE TABLE JDT1 (TransId INTEGER, Line_ID INTEGER, Account TEXT, ShortName TEXT, Debit REAL,
                   Credit REAL, PRIMARY KEY (TransId, Line_ID));

INSERT INTO OACT VALUES ('1001', 'Cassa'), ('1002', 'Banca'), ('1301', 'Crediti verso clienti'),
    ('1401', 'IVA a credito'), ('2201', 'Debiti verso fornitori'), ('2401', 'IVA a debito'),
    ('4001', 'Ricavi vendite'), ('5001', 'Acquisti merci'), ('9999', 'Bilancio di apertura');
INSERT INTO OCRD VALUES ('C0001', 'Rossi SpA', 'C', '1301'), ('C0002', 'Bianchi Srl', 'C', '1301'),
    ('F0001', 'Verdi Srl', 'S', '2201');
INSERT INTO OVTG VALUES ('V22', 'IVA 22% vendite', '2401'), ('A22', 'IVA 22% acquisti', '1401');
INSERT INTO NNM1 VALUES (1, '30', 'Primario', 1), (2, '30', 'PN_SIV1', 1), (3, '30', 'SALDI', 1);
