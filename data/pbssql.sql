-- SQLite schema standing in for the Jet file pbssql.Mdb (read by stubs/DAO).
-- Also the template pbzsql.mdb, which the code copies to pbssql.mdb before filling these tables.

CREATE TABLE "tmpProduct" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "area" TEXT(255) COLLATE NOCASE,
  "bkordqty" DOUBLE,
  "bkordval" DOUBLE,
  "custordqty" DOUBLE,
  "custordval" DOUBLE,
  "instkqty" DOUBLE,
  "jcordqty" DOUBLE,
  "jcordval" DOUBLE,
  "maxlvlqty" DOUBLE,
  "minlvlqty" DOUBLE,
  "part" TEXT(255) COLLATE NOCASE,
  "pftvally" DOUBLE,
  "pftvalmtd" DOUBLE,
  "pftvalytd" DOUBLE,
  "purqtyly" DOUBLE,
  "purqtymtd" DOUBLE,
  "purqtyytd" DOUBLE,
  "purvally" DOUBLE,
  "purvalmtd" DOUBLE,
  "purvalytd" DOUBLE,
  "salqtyly" DOUBLE,
  "salqtymtd" DOUBLE,
  "salqtyytd" DOUBLE,
  "salvally" DOUBLE,
  "salvalmtd" DOUBLE,
  "salvalytd" DOUBLE,
  "suppordqty" DOUBLE,
  "suppordval" DOUBLE,
  "useqtyly" DOUBLE,
  "useqtymtd" DOUBLE,
  "useqtyytd" DOUBLE
);
CREATE UNIQUE INDEX "tmpProduct.UID" ON "tmpProduct" ("UID");

CREATE TABLE "tmpCustomer" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "120days" DOUBLE,
  "current" DOUBLE,
  "custcode" TEXT(255) COLLATE NOCASE,
  "future" DOUBLE,
  "ninetydays" DOUBLE,
  "pftvally" DOUBLE,
  "pftvalmtd" DOUBLE,
  "pftvalytd" DOUBLE,
  "recly" DOUBLE,
  "recmtd" DOUBLE,
  "recytd" DOUBLE,
  "salvally" DOUBLE,
  "salvalmtd" DOUBLE,
  "salvalytd" DOUBLE,
  "sixtydays" DOUBLE,
  "thirtydays" DOUBLE,
  "total" DOUBLE,
  "transly" DOUBLE,
  "transmtd" DOUBLE,
  "transytd" DOUBLE
);
CREATE UNIQUE INDEX "tmpCustomer.UID" ON "tmpCustomer" ("UID");

CREATE TABLE "tmpSupplier" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "120days" DOUBLE,
  "current" DOUBLE,
  "fobvally" DOUBLE,
  "fobvalmtd" DOUBLE,
  "fobvalytd" DOUBLE,
  "future" DOUBLE,
  "ninetydays" DOUBLE,
  "paidly" DOUBLE,
  "paidmtd" DOUBLE,
  "paidytd" DOUBLE,
  "purvally" DOUBLE,
  "purvalmtd" DOUBLE,
  "purvalytd" DOUBLE,
  "sixtydays" DOUBLE,
  "SuppCode" TEXT(255) COLLATE NOCASE,
  "thirtydays" DOUBLE,
  "total" DOUBLE
);
CREATE UNIQUE INDEX "tmpSupplier.UID" ON "tmpSupplier" ("UID");
