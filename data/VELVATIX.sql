-- SQLite schema standing in for the Jet file VELVATIX.Mdb (read by stubs/DAO).
-- Only the two tables of its own; the PBS-shaped tables this file also holds come from PBS.sql.

CREATE TABLE "VelvatixTrans" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Address1" TEXT(40) COLLATE NOCASE,
  "Address2" TEXT(40) COLLATE NOCASE,
  "Address3" TEXT(40) COLLATE NOCASE,
  "Area" TEXT(255) COLLATE NOCASE,
  "BatchNo" TEXT(255) COLLATE NOCASE,
  "BillTo" TEXT(20) COLLATE NOCASE,
  "CustCode" TEXT(20) COLLATE NOCASE,
  "Date" DATETIME,
  "DueDate" DATETIME,
  "Enteredfrom" TEXT(255) COLLATE NOCASE,
  "GST" DOUBLE,
  "Id" TEXT(255) COLLATE NOCASE,
  "InvNo" TEXT(255) COLLATE NOCASE,
  "JrnlNo" TEXT(255) COLLATE NOCASE,
  "Name" TEXT(40) COLLATE NOCASE,
  "Paid" DOUBLE,
  "Parts" DOUBLE,
  "Pbstime" DATETIME,
  "Reference" TEXT(255) COLLATE NOCASE,
  "SalesMan" TEXT(10) COLLATE NOCASE,
  "SalesTax" DOUBLE,
  "ShiftNo" LONG,
  "SubTotal" DOUBLE,
  "TaxB" DOUBLE,
  "TaxC" DOUBLE,
  "TaxD" DOUBLE,
  "TaxE" DOUBLE,
  "TaxF" DOUBLE,
  "TaxG" DOUBLE,
  "Total" DOUBLE,
  "TrnType" TEXT(255) COLLATE NOCASE,
  "Unpaid" DOUBLE,
  "UserID" TEXT(10) COLLATE NOCASE
);
CREATE UNIQUE INDEX "VelvatixTrans.UID" ON "VelvatixTrans" ("UID");
CREATE INDEX "VelvatixTrans.ID" ON "VelvatixTrans" ("Id");

CREATE TABLE "VELVATIXInfo" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "GLSalesYN" BOOLEAN DEFAULT 0,
  "GSTIncPrice" DOUBLE,
  "NoReceiptIntegration" BOOLEAN DEFAULT 0,
  "TaxRateA" DOUBLE,
  "TaxRateB" DOUBLE,
  "TaxRateC" DOUBLE,
  "TaxRateD" DOUBLE,
  "TaxRateE" DOUBLE,
  "TaxRateF" DOUBLE,
  "TaxRateG" DOUBLE,
  "TaxRateH" DOUBLE
);
