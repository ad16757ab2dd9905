-- SQLite schema standing in for the Jet file PBSRef.Mdb (read by stubs/DAO).
-- VELVATIXRef.Mdb holds the same tables.

CREATE TABLE "RefPart" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Barcode" TEXT(255) COLLATE NOCASE,
  "Brand" TEXT(255) COLLATE NOCASE,
  "Category" TEXT(255) COLLATE NOCASE,
  "Cost" DOUBLE,
  "CurrCost" DOUBLE,
  "Desc" TEXT(255) COLLATE NOCASE,
  "Descr" TEXT(255) COLLATE NOCASE,
  "Group" TEXT(255) COLLATE NOCASE,
  "GrpCode" TEXT(255) COLLATE NOCASE,
  "Hits" LONG,
  "InStkQty" DOUBLE,
  "mfgcode" TEXT(255) COLLATE NOCASE,
  "oem" TEXT(255) COLLATE NOCASE,
  "PackSize" DOUBLE,
  "PackUnit" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "PictureFile" TEXT(255) COLLATE NOCASE,
  "Price1" DOUBLE,
  "PriceA" DOUBLE,
  "PriceB" DOUBLE,
  "RefPart" TEXT(255) COLLATE NOCASE,
  "ReportGroup" TEXT(255) COLLATE NOCASE,
  "SKU" TEXT(255) COLLATE NOCASE,
  "Status" TEXT(255) COLLATE NOCASE,
  "SubCategory" TEXT(255) COLLATE NOCASE,
  "subgroup" TEXT(255) COLLATE NOCASE,
  "superseded" TEXT(255) COLLATE NOCASE,
  "suppcode" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "RefPart.UID" ON "RefPart" ("UID");
CREATE INDEX "RefPart.Part" ON "RefPart" ("Part");
CREATE INDEX "RefPart.BarCode" ON "RefPart" ("Barcode");
CREATE INDEX "RefPart.OEM" ON "RefPart" ("oem");

CREATE TABLE "WHStock" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "BRI" DOUBLE,
  "MEL" DOUBLE,
  "PER" DOUBLE,
  "Total" DOUBLE,
  "SKU" TEXT(255) COLLATE NOCASE -- index SKU, DraleRex.ProductRefStatus.vb:139
);
CREATE UNIQUE INDEX "WHStock.UID" ON "WHStock" ("UID");
CREATE INDEX "WHStock.SKU" ON "WHStock" ("SKU");
