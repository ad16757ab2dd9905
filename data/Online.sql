-- SQLite schema standing in for the Jet file Online.Mdb (read by stubs/DAO).

CREATE TABLE "Orders" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CustCode" TEXT(255) COLLATE NOCASE,
  "Date" DATETIME,
  "Description" TEXT(120) COLLATE NOCASE,
  "Nett" DOUBLE,
  "Ord" DOUBLE,
  "OrderNo" TEXT(255) COLLATE NOCASE,
  "PackSlip" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "Price" DOUBLE
);
CREATE UNIQUE INDEX "Orders.UID" ON "Orders" ("UID");
