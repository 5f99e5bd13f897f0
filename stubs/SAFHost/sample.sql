-- Stand-in for the host application's database, which is not rebuilt here: the sample schema and
-- data that the host stand-in (SAFHost/*.vb) creates a new database file from. Only the tables,
-- columns and links that the plug-in reads; every table has at least two rows.
-- One table per SAF type with primary key ID; field types come from the declared column types.
-- A column ID<Name> holding a record ID is a foreign key; its link <Name> is listed in SAFLinks.

-- Metadata -------------------------------------------------------------------------------------
-- Kind: R register, D document (records of the same ID in GDocument hold the document header).
CREATE TABLE SAFTypes (ID INTEGER PRIMARY KEY, Name VARCHAR(40) UNIQUE COLLATE NOCASE, Kind CHAR(1));
-- Reference links: SrcField ID<Name>, TgtField ID. Child lists: SrcField ID, TgtField ID<Parent>,
-- LinkQuery ID<Parent>=<?>. LinkAttributes: 1 relation, 4 connection, 513 list (salPropertyFromList).
CREATE TABLE SAFLinks (ID INTEGER PRIMARY KEY, SAFType VARCHAR(40) COLLATE NOCASE, Name VARCHAR(40),
    LinkObject VARCHAR(40), SrcField VARCHAR(40), TgtField VARCHAR(40), LinkAttributes INTEGER, LinkQuery VARCHAR(100));
-- User options (IDSAFUser 0: every user) and export exclusions (Category XMLExportExclusion).
CREATE TABLE SAFUserOption (ID INTEGER PRIMARY KEY, IDSAFUser INTEGER, Category VARCHAR(40), Name VARCHAR(80), OptValue VARCHAR(255));
-- Texts for ISAFServer.Translate.
CREATE TABLE SAFTexts (ID INTEGER PRIMARY KEY, Name VARCHAR(80) UNIQUE COLLATE NOCASE, Text VARCHAR(255));

-- Registers ------------------------------------------------------------------------------------
CREATE TABLE GRUnit (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME);
CREATE TABLE GRArticleCat (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME);
CREATE TABLE GRArticle (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME,
    IDGRUnit INTEGER, Price MONEY, Weight REAL, IsService BIT, Comments TEXT);
CREATE TABLE GRArticleCatRel (ID INTEGER PRIMARY KEY, IDGRArticle INTEGER, IDGRArticleCat INTEGER);
CREATE TABLE GRCompany (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME,
    RegNo VARCHAR(20), LocationAddr VARCHAR(100));
CREATE TABLE EREmployee (ID INTEGER PRIMARY KEY, Code VARCHAR(20), SurName VARCHAR(40), FirstName VARCHAR(40), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE,
    TS DATETIME, IDWRPerson INTEGER);

-- Documents ------------------------------------------------------------------------------------
CREATE TABLE GDocument (ID INTEGER PRIMARY KEY, DocGUID GUID UNIQUE COLLATE NOCASE, RefType VARCHAR(20), DocName VARCHAR(20),
    DocNo VARCHAR(20), SourceDocNo VARCHAR(40), DocDate DATETIME, TS DATETIME, IsCertified BIT);
CREATE TABLE SDInvoice (ID INTEGER PRIMARY KEY, IDPartner INTEGER, IDGRCompany INTEGER, IDOwner INTEGER, IDEREmployee INTEGER,
    TotalAmount MONEY, TotalAmountBase MONEY, Comments TEXT);
CREATE TABLE SDInvoiceRow (ID INTEGER PRIMARY KEY, IDSDInvoice INTEGER, RowNo INTEGER, IDGRArticle INTEGER, Quantity REAL, Price MONEY, Amount MONEY);

-- Reports and scripts --------------------------------------------------------------------------
CREATE TABLE GRReport (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, SAFType VARCHAR(40),
    TS DATETIME, SaveDate DATETIME, RepDescription BLOB, IDSAFScript INTEGER);
CREATE TABLE SAFScript (ID INTEGER PRIMARY KEY, Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, SAFType VARCHAR(40), TS DATETIME, Script TEXT);
CREATE TABLE SAFMOption (ID INTEGER PRIMARY KEY, Category VARCHAR(40), Name VARCHAR(60), OptValue VARCHAR(255), SAFIndex VARCHAR(40));

-- Statements -----------------------------------------------------------------------------------
CREATE TABLE BRAccountCat (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME);
CREATE TABLE BQStatement (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME);
CREATE TABLE BQStatementRow (ID INTEGER PRIMARY KEY, IDBQStatement INTEGER, RowNo INTEGER, Name VARCHAR(60), IDBRAccountCat INTEGER);

-- Trees and shortcuts --------------------------------------------------------------------------
CREATE TABLE SAFTree (ID INTEGER PRIMARY KEY, IDSAFTree INTEGER, Name VARCHAR(60), SAFIndex VARCHAR(40));
CREATE TABLE SAFShortcut (ID INTEGER PRIMARY KEY, IDSAFTree INTEGER, Name VARCHAR(60), SAFIndex VARCHAR(40), SAFType VARCHAR(40), Comments TEXT);
CREATE TABLE SAFUDefault (ID INTEGER PRIMARY KEY, IDSAFShortcut INTEGER, IDSAFUser INTEGER, XLeft REAL, XTop REAL, Width REAL, Height REAL,
    Comments TEXT, Layout TEXT);
CREATE TABLE SAFUTrees (ID INTEGER PRIMARY KEY, IDSAFTree INTEGER, IDSAFUser INTEGER, MakeFolder BIT, DelFolder BIT, MakeShortC BIT,
    DelShortC BIT, SetPrperty BIT);

-- Payroll --------------------------------------------------------------------------------------
CREATE TABLE WRPerson (ID INTEGER PRIMARY KEY, Code VARCHAR(20), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME, IDWQList INTEGER);
CREATE TABLE WQList (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME);
CREATE TABLE WRHoliday (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME, HolidayDate DATETIME);
CREATE TABLE WRFormula (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME, Formula TEXT);
CREATE TABLE WRPayAccount (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME, IDWRFormula INTEGER);
CREATE TABLE WRPayHoldback (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME);
CREATE TABLE WRPayHoldbackRel (ID INTEGER PRIMARY KEY, IDWRPayHoldback INTEGER, IDWRPayAccount INTEGER);
CREATE TABLE BRPeriod (ID INTEGER PRIMARY KEY, Code VARCHAR(20), Name VARCHAR(60), DXCode VARCHAR(40) UNIQUE COLLATE NOCASE, TS DATETIME,
    StartDate DATETIME, EndDate DATETIME);

-- Metadata rows --------------------------------------------------------------------------------
INSERT INTO SAFTypes (Name, Kind) VALUES
    ('GRUnit', 'R'), ('GRArticleCat', 'R'), ('GRArticle', 'R'), ('GRCompany', 'R'), ('EREmployee', 'R'), ('BRAccountCat', 'R'),
    ('WRPerson', 'R'), ('WQList', 'R'), ('WRHoliday', 'R'), ('WRFormula', 'R'), ('WRPayAccount', 'R'), ('WRPayHoldback', 'R'),
    ('SDInvoice', 'D'),
    ('GDocument', NULL), ('SDInvoiceRow', NULL), ('GRArticleCatRel', NULL), ('GRReport', NULL), ('SAFScript', NULL), ('SAFMOption', NULL),
    ('BQStatement', NULL), ('BQStatementRow', NULL), ('SAFTree', NULL), ('SAFShortcut', NULL), ('SAFUDefault', NULL), ('SAFUTrees', NULL),
    ('WRPayHoldbackRel', NULL), ('BRPeriod', NULL);

INSERT INTO SAFLinks (SAFType, Name, LinkObject, SrcField, TgtField, LinkAttributes, LinkQuery) VALUES
    ('GRArticle', 'GRUnit', 'GRUnit', 'IDGRUnit', 'ID', 1, NULL),
    ('GRArticle', 'GRArticleCatRel', 'GRArticleCatRel', 'ID', 'IDGRArticle', 513, 'IDGRArticle=<?>'),
    ('GRArticleCat', 'GRArticleCatRel', 'GRArticleCatRel', 'ID', 'IDGRArticleCat', 513, 'IDGRArticleCat=<?>'),
    ('GRArticleCatRel', 'GRArticle', 'GRArticle', 'IDGRArticle', 'ID', 1, NULL),
    ('GRArticleCatRel', 'GRArticleCat', 'GRArticleCat', 'IDGRArticleCat', 'ID', 1, NULL),
    ('EREmployee', 'WRPerson', 'WRPerson', 'IDWRPerson', 'ID', 1, NULL),
    ('SDInvoice', 'GDocument', 'GDocument', 'ID', 'ID', 4, NULL),
    ('SDInvoice', 'Partner', 'GRCompany', 'IDPartner', 'ID', 1, NULL),
    ('SDInvoice', 'GRCompany', 'GRCompany', 'IDGRCompany', 'ID', 1, NULL),
    ('SDInvoice', 'Owner', 'GRCompany', 'IDOwner', 'ID', 1, NULL),
    ('SDInvoice', 'EREmployee', 'EREmployee', 'IDEREmployee', 'ID', 1, NULL),
    ('SDInvoice', 'SDInvoiceRow', 'SDInvoiceRow', 'ID', 'IDSDInvoice', 513, 'IDSDInvoice=<?>'),
    ('SDInvoiceRow', 'SDInvoice', 'SDInvoice', 'IDSDInvoice', 'ID', 1, NULL),
    ('SDInvoiceRow', 'GRArticle', 'GRArticle', 'IDGRArticle', 'ID', 1, NULL),
    ('GRReport', 'SAFScript', 'SAFScript', 'IDSAFScript', 'ID', 1, NULL),
    ('BQStatement', 'BQStatementRow', 'BQStatementRow', 'ID', 'IDBQStatement', 513, 'IDBQStatement=<?>'),
    ('BQStatementRow', 'BQStatement', 'BQStatement', 'IDBQStatement', 'ID', 1, NULL),
    ('BQStatementRow', 'BRAccountCat', 'BRAccountCat', 'IDBRAccountCat', 'ID', 1, NULL),
    ('SAFTree', 'SAFTree', 'SAFTree', 'ID', 'IDSAFTree', 513, 'IDSAFTree=<?>'),
    ('SAFTree', 'SAFShortcut', 'SAFShortcut', 'ID', 'IDSAFTree', 513, 'IDSAFTree=<?>'),
    ('SAFTree', 'SAFUTrees', 'SAFUTrees', 'ID', 'IDSAFTree', 513, 'IDSAFTree=<?>'),
    ('SAFShortcut', 'SAFTree', 'SAFTree', 'IDSAFTree', 'ID', 1, NULL),
    ('WRPerson', 'WQList', 'WQList', 'IDWQList', 'ID', 1, NULL),
    ('WRPayAccount', 'WRFormula', 'WRFormula', 'IDWRFormula', 'ID', 1, NULL),
    ('WRPayHoldback', 'WRPayHoldbackRel', 'WRPayHoldbackRel', 'ID', 'IDWRPayHoldback', 513, 'IDWRPayHoldback=<?>'),
    ('WRPayHoldbackRel', 'WRPayHoldback', 'WRPayHoldback', 'IDWRPayHoldback', 'ID', 1, NULL),
    ('WRPayHoldbackRel', 'WRPayAccount', 'WRPayAccount', 'IDWRPayAccount', 'ID', 1, NULL);

INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES
    (0, 'XMLExportExclusion', 'SDInvoice.Comments', '1'),
    (0, 'XMLExportExclusion', 'EREmployee.FirstName', '0'),
    (0, 'GDocument', 'UpdateRegisterXML', '0'),
    (0, 'PDReceiptD', 'NewLotRecord', '0'),
    (1, 'PDReceiptD', 'CountCost', '0');

INSERT INTO SAFTexts (Name, Text) VALUES
    ('Err_ImportNotAllowed', 'Your licence does not allow importing documents.'),
    ('Err_MustBeUnique', 'The value must be unique'),
    ('Err_MustHaveaValue', ' must have a value.'),
    ('Mes_CancelExport', 'The export was cancelled.'),
    ('Err_XMLFileOpen', 'Cannot open the XML file:'),
    ('Err_XMLImportCodeDXCode', 'Code and export code differ; the import was stopped.'),
    ('DXCode', 'Export code'),
    ('GRArticle', 'Articles'), ('GRUnit', 'Units'), ('GRArticleCat', 'Article categories'), ('GRCompany', 'Companies'),
    ('EREmployee', 'Employees'), ('SDInvoice', 'Sales invoices'), ('GRReport', 'Reports'), ('SAFScript', 'Scripts'),
    ('BQStatement', 'Statements'), ('SAFTree', 'Folders'), ('SAFShortcut', 'Shortcuts'), ('WRPerson', 'Persons');

-- Sample data ----------------------------------------------------------------------------------
INSERT INTO GRUnit (ID, Code, Name, DXCode, TS) VALUES
    (1, 'PCS', 'Pieces', 'UNIT-PCS', '2024-01-10 09:00:00'),
    (2, 'KG', 'Kilogram', 'UNIT-KG', '2024-01-10 09:00:00'),
    (3, 'L', 'Litre', 'UNIT-L', '2024-01-10 09:00:00');
INSERT INTO GRArticleCat (ID, Code, Name, DXCode, TS) VALUES
    (1, 'TOOLS', 'Tools', 'CAT-TOOLS', '2024-01-10 09:05:00'),
    (2, 'BUILD', 'Building materials', 'CAT-BUILD', '2024-01-10 09:05:00'),
    (3, 'PAINT', 'Paints', 'CAT-PAINT', '2024-01-10 09:05:00');
INSERT INTO GRArticle (ID, Code, Name, DXCode, TS, IDGRUnit, Price, Weight, IsService, Comments) VALUES
    (1, 'HAMMER', 'Hammer', 'ART-HAMMER', '2024-01-11 10:00:00', 1, 12.50, 0.8, 0, 'Steel head'),
    (2, 'NAILS', 'Nails 50 mm', 'ART-NAILS', '2024-01-11 10:00:00', 2, 3.20, 1.0, 0, NULL),
    (3, 'PAINTW', 'White paint', 'ART-PAINTW', '2024-01-11 10:00:00', 3, 18.90, 1.3, 0, 'Water based'),
    (4, 'DELIVERY', 'Delivery', 'ART-DELIVERY', '2024-01-11 10:00:00', 1, 15.00, 0, 1, NULL);
INSERT INTO GRArticleCatRel (ID, IDGRArticle, IDGRArticleCat) VALUES
    (1, 1, 1), (2, 2, 2), (3, 2, 1), (4, 3, 3);
INSERT INTO GRCompany (ID, Code, Name, DXCode, TS, RegNo, LocationAddr) VALUES
    (1, 'ACME', 'Acme Ltd', 'COMP-ACME', '2024-01-12 08:00:00', '10000001', '1 Main Street'),
    (2, 'OWN', 'Our Company', 'COMP-OWN', '2024-01-12 08:00:00', '10000002', '5 Harbour Road'),
    (3, 'BETA', 'Beta Traders', 'COMP-BETA', '2024-01-12 08:00:00', '10000003', '9 Market Square');
INSERT INTO EREmployee (ID, Code, SurName, FirstName, DXCode, TS, IDWRPerson) VALUES
    (1, 'E1', 'Smith', 'John', 'EMP-1', '2024-01-12 08:30:00', 1),
    (2, 'E2', 'Tamm', 'Mari', 'EMP-2', '2024-01-12 08:30:00', 2);

INSERT INTO GDocument (ID, DocGUID, RefType, DocName, DocNo, SourceDocNo, DocDate, TS, IsCertified) VALUES
    (1, '{3F2504E0-4F89-11D3-9A0C-0305E82C3301}', 'SDInvoice', 'Invoice', 'INV-1', 'S-1001', '2024-03-01 00:00:00', '2024-03-01 12:00:00', 0),
    (2, '{3F2504E0-4F89-11D3-9A0C-0305E82C3302}', 'SDInvoice', 'Invoice', 'INV-2', 'S-1002', '2024-03-05 00:00:00', '2024-03-05 12:00:00', 1);
INSERT INTO SDInvoice (ID, IDPartner, IDGRCompany, IDOwner, IDEREmployee, TotalAmount, TotalAmountBase, Comments) VALUES
    (1, 1, 1, 2, 1, 41.00, 41.00, 'First order'),
    (2, 3, 3, 2, 2, 54.50, 54.50, NULL);
INSERT INTO SDInvoiceRow (ID, IDSDInvoice, RowNo, IDGRArticle, Quantity, Price, Amount) VALUES
    (1, 1, 1, 1, 2, 12.50, 25.00),
    (2, 1, 2, 2, 5, 3.20, 16.00),
    (3, 2, 1, 3, 2, 18.90, 37.80),
    (4, 2, 2, 4, 1, 15.00, 15.00);

INSERT INTO GRReport (ID, Code, Name, DXCode, SAFType, TS, SaveDate, RepDescription, IDSAFScript) VALUES
    (1, 'INVFORM', 'Invoice form', 'REP-INVFORM', 'SDInvoice', '2024-02-01 10:00:00', '2024-02-01 10:00:00', X'5246524D0100496E766F696365', 1),
    (2, 'ARTLIST', 'Article list', 'REP-ARTLIST', 'GRArticle', '2024-02-02 10:00:00', '2024-02-02 10:00:00', X'5246524D01004172746963', NULL);
INSERT INTO SAFScript (ID, Name, DXCode, SAFType, TS, Script) VALUES
    (1, 'InvoiceHelper', 'SCR-INVHELP', 'SDInvoice', '2024-02-03 10:00:00', 'Sub Main()' || char(10) || '  '' rounds invoice totals' || char(10) || 'End Sub'),
    (2, 'ArticleTools', 'SCR-ARTTOOLS', 'GRArticle', '2024-02-03 10:00:00', 'Sub Main()' || char(10) || 'End Sub');
INSERT INTO SAFMOption (ID, Category, Name, OptValue, SAFIndex) VALUES
    (1, 'SCRIPTS.Internal', 'InvoiceHelper', '1', '{6B29FC40-CA47-1067-B31D-00DD010662DA}'),
    (2, 'SCRIPTS.Internal', 'ArticleTools', '0', NULL);

INSERT INTO BRAccountCat (ID, Code, Name, DXCode, TS) VALUES
    (1, 'ASSETS', 'Assets', 'ACC-ASSETS', '2024-01-05 09:00:00'),
    (2, 'LIAB', 'Liabilities', 'ACC-LIAB', '2024-01-05 09:00:00'),
    (3, 'INCOME', 'Income', 'ACC-INCOME', '2024-01-05 09:00:00');
INSERT INTO BQStatement (ID, Code, Name, DXCode, TS) VALUES
    (1, 'BAL', 'Balance sheet', 'STM-BAL', '2024-01-06 09:00:00'),
    (2, 'PL', 'Profit and loss', 'STM-PL', '2024-01-06 09:00:00');
INSERT INTO BQStatementRow (ID, IDBQStatement, RowNo, Name, IDBRAccountCat) VALUES
    (1, 1, 1, 'Total assets', 1), (2, 1, 2, 'Total liabilities', 2), (3, 2, 1, 'Revenue', 3);

INSERT INTO SAFTree (ID, IDSAFTree, Name, SAFIndex) VALUES
    (1, NULL, 'Main', '{A0000000-0000-0000-0000-000000000001}'),
    (2, 1, 'Registers', '{A0000000-0000-0000-0000-000000000002}'),
    (3, 1, 'Documents', '{A0000000-0000-0000-0000-000000000003}');
INSERT INTO SAFShortcut (ID, IDSAFTree, Name, SAFIndex, SAFType, Comments) VALUES
    (1, 2, 'Articles', '{B0000000-0000-0000-0000-000000000001}', 'GRArticle', 'All articles'),
    (2, 3, 'Invoices', '{B0000000-0000-0000-0000-000000000002}', 'SDInvoice', 'Sales invoices' || char(13) || char(10) || 'Open (filter) ones' || char(13) || char(10));
INSERT INTO SAFUDefault (ID, IDSAFShortcut, IDSAFUser, XLeft, XTop, Width, Height, Comments, Layout) VALUES
    (1, 1, 1, 10, 10, 640, 480, 'My articles', 'Grid'),
    (2, 2, 1, 20, 20, 800, 600, NULL, 'List');
INSERT INTO SAFUTrees (ID, IDSAFTree, IDSAFUser, MakeFolder, DelFolder, MakeShortC, DelShortC, SetPrperty) VALUES
    (1, NULL, 1, 1, 1, 1, 1, 1),
    (2, 1, 1, 1, 0, 1, 0, 1);

INSERT INTO WQList (ID, Code, Name, DXCode, TS) VALUES
    (1, 'FULL', 'Full time', 'WQL-FULL', '2024-01-07 09:00:00'),
    (2, 'PART', 'Part time', 'WQL-PART', '2024-01-07 09:00:00');
INSERT INTO WRPerson (ID, Code, DXCode, TS, IDWQList) VALUES
    (1, 'P1', 'PERSON-1', '2024-01-07 10:00:00', 1),
    (2, 'P2', 'PERSON-2', '2024-01-07 10:00:00', 2);
INSERT INTO WRHoliday (ID, Code, Name, DXCode, TS, HolidayDate) VALUES
    (1, 'NY', 'New Year', 'HOL-NY', '2024-01-07 09:00:00', '2024-01-01 00:00:00'),
    (2, 'IND', 'Independence Day', 'HOL-IND', '2024-01-07 09:00:00', '2024-02-24 00:00:00');
INSERT INTO WRFormula (ID, Code, Name, DXCode, TS, Formula) VALUES
    (1, 'BASE', 'Base salary', 'FRM-BASE', '2024-01-07 09:00:00', 'Rate * Hours'),
    (2, 'BONUS', 'Bonus', 'FRM-BONUS', '2024-01-07 09:00:00', 'Base * 0.1');
INSERT INTO WRPayAccount (ID, Code, Name, DXCode, TS, IDWRFormula) VALUES
    (1, 'SAL', 'Salary', 'PAY-SAL', '2024-01-07 09:00:00', 1),
    (2, 'BON', 'Bonus', 'PAY-BON', '2024-01-07 09:00:00', 2);
INSERT INTO WRPayHoldback (ID, Code, Name, DXCode, TS) VALUES
    (1, 'TAX', 'Income tax', 'HB-TAX', '2024-01-07 09:00:00'),
    (2, 'PEN', 'Pension', 'HB-PEN', '2024-01-07 09:00:00');
INSERT INTO WRPayHoldbackRel (ID, IDWRPayHoldback, IDWRPayAccount) VALUES
    (1, 1, 1), (2, 1, 2), (3, 2, 1);
INSERT INTO BRPeriod (ID, Code, Name, DXCode, TS, StartDate, EndDate) VALUES
    (1, '2024-01', 'January 2024', 'PRD-2024-01', '2024-01-01 09:00:00', '2024-01-01 00:00:00', '2024-01-31 00:00:00'),
    (2, '2024-02', 'February 2024', 'PRD-2024-02', '2024-02-01 09:00:00', '2024-02-01 00:00:00', '2024-02-29 00:00:00');
