-- Stand-in for the ERP's company database: the ERP's own tables that the add-on reads and writes (only the
-- columns it uses), created on every connect of the client stand-in where absent. Names as the ERP spells them.

-- Company settings (one row).
CREATE TABLE IF NOT EXISTS "OADM" (
  "CompnyName" varchar(100), "CompnyAddr" varchar(254), "Country" varchar(3), "LawsSet" varchar(10),
  "MainCurncy" varchar(3), "SysCurrncy" varchar(3), "DecSep" varchar(1), "ThousSep" varchar(1),
  "SumDec" integer, "PriceDec" integer, "RateDec" integer, "QtyDec" integer, "PercentDec" integer, "MeasureDec" integer,
  "DateSep" varchar(1), "MltpBrnchs" varchar(1) DEFAULT 'N');
INSERT INTO "OADM" ("CompnyName", "CompnyAddr", "Country", "LawsSet", "MainCurncy", "SysCurrncy", "DecSep", "ThousSep",
  "SumDec", "PriceDec", "RateDec", "QtyDec", "PercentDec", "MeasureDec", "DateSep", "MltpBrnchs")
  SELECT 'Stand-in Company', '100 Main Street, Seattle WA 98101', 'US', 'US', 'USD', 'USD', '.', ',', 2, 2, 4, 2, 2, 2, '/', 'N'
  WHERE NOT EXISTS (SELECT 1 FROM "OADM");

-- Users and their permissions (USR3."Permission": 'F' full, 'R' read only, 'N' none).
CREATE TABLE IF NOT EXISTS "OUSR" ("USERID" integer PRIMARY KEY, "USER_CODE" varchar(25) UNIQUE, "U_NAME" varchar(155), "SUPERUSER" varchar(1) DEFAULT 'N');
ALTER TABLE "OUSR" ADD COLUMN IF NOT EXISTS "PASSWORD" varchar(254); -- the service layer's login
INSERT INTO "OUSR" ("USERID", "USER_CODE", "U_NAME", "SUPERUSER", "PASSWORD") VALUES (1, 'manager', 'Manager', 'Y', 'manager') ON CONFLICT DO NOTHING;
CREATE TABLE IF NOT EXISTS "OUPT" ("AbsId" varchar(50) PRIMARY KEY, "Name" varchar(254), "Father" varchar(50), "Options" varchar(10), "UserSign" integer);
CREATE TABLE IF NOT EXISTS "USR3" ("UserLink" integer, "PermId" varchar(50), "Permission" varchar(1), PRIMARY KEY ("UserLink", "PermId"));

-- User tables, user fields (TypeID A/N/B/D, EditType '',%,P,Q,R,S), their valid values, user-defined objects and their child tables.
CREATE TABLE IF NOT EXISTS "OUTB" ("TableName" varchar(20) PRIMARY KEY, "Descr" varchar(100), "ObjectType" integer);
CREATE TABLE IF NOT EXISTS "CUFD" ("TableID" varchar(20), "FieldID" integer, "AliasID" varchar(50), "Descr" varchar(254), "TypeID" varchar(1),
  "EditType" varchar(1), "EditSize" integer, "Dflt" varchar(254), "NotNull" varchar(1), "RTable" varchar(20), PRIMARY KEY ("TableID", "FieldID"));
CREATE TABLE IF NOT EXISTS "UFD1" ("TableID" varchar(20), "FieldID" integer, "IndexID" integer, "FldValue" varchar(254), "Descr" varchar(254),
  PRIMARY KEY ("TableID", "FieldID", "IndexID"));
CREATE TABLE IF NOT EXISTS "OUDO" ("Code" varchar(20) PRIMARY KEY, "Name" varchar(100), "TableName" varchar(20), "ObjectType" integer,
  "CanCancel" varchar(1), "CanClose" varchar(1), "CanDefForm" varchar(1), "CanDelete" varchar(1), "CanFind" varchar(1), "CanLog" varchar(1), "CanYrTrns" varchar(1));
CREATE TABLE IF NOT EXISTS "UDO1" ("Code" varchar(20), "SonNum" integer, "TableName" varchar(20), PRIMARY KEY ("Code", "SonNum"));

-- Business partners, their addresses, groups and properties.
CREATE TABLE IF NOT EXISTS "OCRD" ("CardCode" varchar(15) PRIMARY KEY, "CardName" varchar(100), "CardType" varchar(1) DEFAULT 'C',
  "GroupCode" integer, "CntctPrsn" varchar(90), "E_Mail" varchar(100), "Phone1" varchar(20), "Fax" varchar(20), "LicTradNum" varchar(32),
  "ShipToDef" varchar(50), "BillToDef" varchar(50), "ListNum" integer, "SlpCode" integer, "Currency" varchar(3), "validFor" varchar(1) DEFAULT 'Y',
  "frozenFor" varchar(1) DEFAULT 'N', "CreateDate" date, "UpdateDate" date);
CREATE TABLE IF NOT EXISTS "CRD1" ("CardCode" varchar(15), "Address" varchar(50), "AdresType" varchar(1), "LineNum" integer,
  "Street" varchar(100), "StreetNo" varchar(100), "Block" varchar(100), "Building" varchar(100), "City" varchar(100), "ZipCode" varchar(20),
  "County" varchar(100), "State" varchar(3), "Country" varchar(3), PRIMARY KEY ("CardCode", "Address", "AdresType"));
ALTER TABLE "CRD1" ADD COLUMN IF NOT EXISTS "TaxCode" varchar(8);
CREATE TABLE IF NOT EXISTS "OCRG" ("GroupCode" integer PRIMARY KEY, "GroupName" varchar(20), "GroupType" varchar(1) DEFAULT 'C');
CREATE TABLE IF NOT EXISTS "OCQG" ("GroupCode" integer PRIMARY KEY, "GroupName" varchar(20));
-- Business partners' VAT status, remarks and properties 1-12; default names of the 64 properties (OCQG).
ALTER TABLE "OCRD" ADD COLUMN IF NOT EXISTS "VatStatus" varchar(1) DEFAULT 'Y', ADD COLUMN IF NOT EXISTS "Notes" varchar(100),
  ADD COLUMN IF NOT EXISTS "QryGroup1" varchar(1) DEFAULT 'N', ADD COLUMN IF NOT EXISTS "QryGroup2" varchar(1) DEFAULT 'N',
  ADD COLUMN IF NOT EXISTS "QryGroup3" varchar(1) DEFAULT 'N', ADD COLUMN IF NOT EXISTS "QryGroup4" varchar(1) DEFAULT 'N',
  ADD COLUMN IF NOT EXISTS "QryGroup5" varchar(1) DEFAULT 'N', ADD COLUMN IF NOT EXISTS "QryGroup6" varchar(1) DEFAULT 'N',
  ADD COLUMN IF NOT EXISTS "QryGroup7" varchar(1) DEFAULT 'N', ADD COLUMN IF NOT EXISTS "QryGroup8" varchar(1) DEFAULT 'N',
  ADD COLUMN IF NOT EXISTS "QryGroup9" varchar(1) DEFAULT 'N', ADD COLUMN IF NOT EXISTS "QryGroup10" varchar(1) DEFAULT 'N',
  ADD COLUMN IF NOT EXISTS "QryGroup11" varchar(1) DEFAULT 'N', ADD COLUMN IF NOT EXISTS "QryGroup12" varchar(1) DEFAULT 'N';
INSERT INTO "OCQG" SELECT g, 'Property ' || g FROM generate_series(1, 64) g ON CONFLICT DO NOTHING;

-- Items and item groups, freight (additional expenses), price lists, sales employees, tax codes, branches, warehouses.
CREATE TABLE IF NOT EXISTS "OITM" ("ItemCode" varchar(50) PRIMARY KEY, "ItemName" varchar(200), "ItmsGrpCod" integer, "SWW" varchar(16),
  "InvntItem" varchar(1) DEFAULT 'Y', "SellItem" varchar(1) DEFAULT 'Y', "validFor" varchar(1) DEFAULT 'Y');
CREATE TABLE IF NOT EXISTS "OITB" ("ItmsGrpCod" integer PRIMARY KEY, "ItmsGrpNam" varchar(20));
CREATE TABLE IF NOT EXISTS "OEXD" ("ExpnsCode" integer PRIMARY KEY, "ExpnsName" varchar(20));
CREATE TABLE IF NOT EXISTS "OPLN" ("ListNum" integer PRIMARY KEY, "ListName" varchar(32));
CREATE TABLE IF NOT EXISTS "ITM1" ("ItemCode" varchar(50), "PriceList" integer, "Price" numeric(19,6), PRIMARY KEY ("ItemCode", "PriceList"));
CREATE TABLE IF NOT EXISTS "OSLP" ("SlpCode" integer PRIMARY KEY, "SlpName" varchar(155));
CREATE TABLE IF NOT EXISTS "OSTC" ("Code" varchar(8) PRIMARY KEY, "Name" varchar(100), "Rate" numeric(19,6));
CREATE TABLE IF NOT EXISTS "OACT" ("AcctCode" varchar(15) PRIMARY KEY, "AcctName" varchar(100));
-- Sales tax authority types, authorities (jurisdictions) and the authorities of each sales tax code.
CREATE TABLE IF NOT EXISTS "OSTT" ("AbsId" integer PRIMARY KEY, "Name" varchar(50));
CREATE TABLE IF NOT EXISTS "OSTA" ("Code" varchar(8), "Type" integer, "Name" varchar(100), "Rate" numeric(19,6), PRIMARY KEY ("Code", "Type"));
CREATE TABLE IF NOT EXISTS "STC1" ("STCCode" varchar(8), "Line_ID" integer, "STACode" varchar(8), "STAType" integer, PRIMARY KEY ("STCCode", "Line_ID"));
-- Cost accounting dimensions (always five; the ERP starts with the first active).
CREATE TABLE IF NOT EXISTS "ODIM" ("DimCode" integer PRIMARY KEY, "DimName" varchar(20), "DimDesc" varchar(100), "DimActive" varchar(1) DEFAULT 'N');
INSERT INTO "ODIM" VALUES (1, 'Dimension 1', 'Dimension 1', 'Y'), (2, 'Dimension 2', 'Dimension 2', 'N'), (3, 'Dimension 3', 'Dimension 3', 'N'),
  (4, 'Dimension 4', 'Dimension 4', 'N'), (5, 'Dimension 5', 'Dimension 5', 'N') ON CONFLICT DO NOTHING;
CREATE TABLE IF NOT EXISTS "OBPL" ("BPLId" integer PRIMARY KEY, "BPLName" varchar(100), "Disabled" varchar(1) DEFAULT 'N', "DflWhs" varchar(8));
CREATE TABLE IF NOT EXISTS "OWHS" ("WhsCode" varchar(8) PRIMARY KEY, "WhsName" varchar(100), "Street" varchar(100), "StreetNo" varchar(100),
  "Block" varchar(100), "Building" varchar(100), "City" varchar(100), "ZipCode" varchar(20), "County" varchar(100), "State" varchar(3),
  "Country" varchar(3), "BPLid" integer);
CREATE TABLE IF NOT EXISTS "OCRY" ("Code" varchar(3) PRIMARY KEY, "Name" varchar(100));
CREATE TABLE IF NOT EXISTS "OCST" ("Code" varchar(3), "Country" varchar(3), "Name" varchar(100), PRIMARY KEY ("Code", "Country"));

-- Document numbering series ("ObjectCode" = the document's object type, e.g. '13' invoices).
CREATE TABLE IF NOT EXISTS "NNM1" ("Series" integer PRIMARY KEY, "SeriesName" varchar(8), "ObjectCode" varchar(20), "NextNumber" integer,
  "Locked" varchar(1) DEFAULT 'N');
INSERT INTO "NNM1" VALUES (1, 'Primary', '23', 1, 'N'), (2, 'Primary', '17', 1, 'N'), (3, 'Primary', '15', 1, 'N'), (4, 'Primary', '16', 1, 'N'),
  (5, 'Primary', '13', 1, 'N'), (6, 'Primary', '14', 1, 'N'), (7, 'Primary', '203', 1, 'N'), (8, 'Primary', '234000031', 1, 'N'),
  (9, 'Primary', '112', 1, 'N') ON CONFLICT DO NOTHING;

-- Sales documents: quotations OQUT, orders ORDR, deliveries ODLN, returns ORDN, invoices OINV, credit notes ORIN,
-- down payments ODPI, return requests ORRR and drafts ODRF; each with lines (…1), freight (…3) and addresses (…12).
DO $$
DECLARE k text;
BEGIN
  FOREACH k IN ARRAY ARRAY['QUT', 'RDR', 'DLN', 'RDN', 'INV', 'RIN', 'DPI', 'RRR', 'DRF'] LOOP
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I ('
      '"DocEntry" integer PRIMARY KEY, "DocNum" integer, "ObjType" varchar(20), "DocType" varchar(1) DEFAULT ''I'', "Series" integer, '
      '"CardCode" varchar(15), "CardName" varchar(100), "NumAtCard" varchar(100), "CntctCode" integer, "SlpCode" integer, "DocCur" varchar(3), '
      '"DocDate" date, "DocDueDate" date, "TaxDate" date, "DocStatus" varchar(1) DEFAULT ''O'', "Canceled" varchar(1) DEFAULT ''N'', '
      '"Printed" varchar(1) DEFAULT ''N'', "DocTotal" numeric(19,6) DEFAULT 0, "VatSum" numeric(19,6) DEFAULT 0, "DiscPrcnt" numeric(19,6) DEFAULT 0, '
      '"DiscSum" numeric(19,6) DEFAULT 0, "TotalExpns" numeric(19,6) DEFAULT 0, "PaidToDate" numeric(19,6) DEFAULT 0, '
      '"Installmnt" integer DEFAULT 1, "VATFirst" varchar(1) DEFAULT ''N'', "ShipToCode" varchar(50), "PayToCode" varchar(50), '
      '"Address" varchar(254), "Address2" varchar(254), "BPLId" integer, "BPLName" varchar(100), "Comments" varchar(254), '
      '"UserSign" integer, "CreateDate" date, "UpdateDate" date)', 'O' || k);
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I ('
      '"DocEntry" integer, "LineNum" integer, "VisOrder" integer, "ObjType" varchar(20), "ItemCode" varchar(50), "Dscription" varchar(200), '
      '"Quantity" numeric(19,6) DEFAULT 0, "Price" numeric(19,6) DEFAULT 0, "PriceBefDi" numeric(19,6) DEFAULT 0, "DiscPrcnt" numeric(19,6) DEFAULT 0, '
      '"LineTotal" numeric(19,6) DEFAULT 0, "VatSum" numeric(19,6) DEFAULT 0, "VatPrcnt" numeric(19,6) DEFAULT 0, "TaxCode" varchar(8), '
      '"TaxStatus" varchar(1) DEFAULT ''Y'', "WhsCode" varchar(8), "ShipToCode" varchar(50), "LineStatus" varchar(1) DEFAULT ''O'', '
      '"BaseType" integer DEFAULT -1, "BaseEntry" integer, "BaseLine" integer, "TargetType" integer DEFAULT -1, "TrgetEntry" integer, '
      '"OpenQty" numeric(19,6) DEFAULT 0, PRIMARY KEY ("DocEntry", "LineNum"))', k || '1');
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I ('
      '"DocEntry" integer, "LineNum" integer, "ObjType" varchar(20), "ExpnsCode" integer, "LineTotal" numeric(19,6) DEFAULT 0, '
      '"VatSum" numeric(19,6) DEFAULT 0, "TaxCode" varchar(8), "TaxStatus" varchar(1) DEFAULT ''Y'', PRIMARY KEY ("DocEntry", "LineNum"))', k || '3');
    -- the lines' tax jurisdiction amounts (…4)
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I ("DocEntry" integer, "LineNum" integer, "StaCode" varchar(8), "StaType" integer, '
      '"TaxRate" numeric(19,6) DEFAULT 0, "TaxSum" numeric(19,6) DEFAULT 0)', k || '4');
    EXECUTE format('CREATE TABLE IF NOT EXISTS %I ('
      '"DocEntry" integer PRIMARY KEY, "ObjectType" varchar(20), '
      '"StreetS" varchar(100), "StreetNoS" varchar(100), "BlockS" varchar(100), "BuildingS" varchar(100), "CityS" varchar(100), '
      '"ZipCodeS" varchar(20), "CountyS" varchar(100), "StateS" varchar(3), "CountryS" varchar(3), '
      '"StreetB" varchar(100), "StreetNoB" varchar(100), "BlockB" varchar(100), "BuildingB" varchar(100), "CityB" varchar(100), '
      '"ZipCodeB" varchar(20), "CountyB" varchar(100), "StateB" varchar(3), "CountryB" varchar(3))', k || '12');
  END LOOP;
END $$;
-- The A/R invoices' installments (the client's installments form 65021).
CREATE TABLE IF NOT EXISTS "INV6" ("DocEntry" integer, "InstlmntID" integer, "InsPrcnt" numeric(19,6) DEFAULT 0, "InsTotal" numeric(19,6) DEFAULT 0,
  PRIMARY KEY ("DocEntry", "InstlmntID"));

-- Payment terms (OCRD."GroupNum"), consolidating business partners (OCRD."FatherCard", "FatherType": 'D' delivery,
-- 'P' payment consolidation) and the A/R reserve invoice flag ("isIns") of the sales documents.
CREATE TABLE IF NOT EXISTS "OCTG" ("GroupNum" integer PRIMARY KEY, "PymntGroup" varchar(100), "ExtraDays" integer DEFAULT 0);
ALTER TABLE "OCRD" ADD COLUMN IF NOT EXISTS "GroupNum" integer, ADD COLUMN IF NOT EXISTS "FatherCard" varchar(15),
  ADD COLUMN IF NOT EXISTS "FatherType" varchar(1);
DO $$
DECLARE k text;
BEGIN
  FOREACH k IN ARRAY ARRAY['QUT', 'RDR', 'DLN', 'RDN', 'INV', 'RIN', 'DPI', 'RRR', 'DRF'] LOOP
    EXECUTE format('ALTER TABLE %I ADD COLUMN IF NOT EXISTS "isIns" varchar(1) DEFAULT ''N''', 'O' || k);
  END LOOP;
END $$;

-- Incoming payments (ORCT) and the documents each pays (RCT2: "DocNum" the payment's DocEntry, "DocEntry" and
-- "InvType" the paid document); employees (OHEM, the documents' "OwnerCode"); the documents' "DataSource"
-- ('I' entered in the client, 'O' through the DI API, …).
CREATE TABLE IF NOT EXISTS "ORCT" ("DocEntry" integer PRIMARY KEY, "DocNum" integer, "DocDate" date, "CardCode" varchar(15),
  "DocTotal" numeric(19,6) DEFAULT 0, "Canceled" varchar(1) DEFAULT 'N');
CREATE TABLE IF NOT EXISTS "RCT2" ("DocNum" integer, "InvoiceId" integer, "DocEntry" integer, "InvType" varchar(20),
  "SumApplied" numeric(19,6) DEFAULT 0, PRIMARY KEY ("DocNum", "InvoiceId"));
CREATE TABLE IF NOT EXISTS "OHEM" ("empID" integer PRIMARY KEY, "firstName" varchar(50), "lastName" varchar(50));
DO $$
DECLARE k text;
BEGIN
  FOREACH k IN ARRAY ARRAY['QUT', 'RDR', 'DLN', 'RDN', 'INV', 'RIN', 'DPI', 'RRR', 'DRF'] LOOP
    EXECUTE format('ALTER TABLE %I ADD COLUMN IF NOT EXISTS "OwnerCode" integer, ADD COLUMN IF NOT EXISTS "DataSource" varchar(1) DEFAULT ''I''', 'O' || k);
  END LOOP;
END $$;
