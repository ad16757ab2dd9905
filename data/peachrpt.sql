-- SQLite schema standing in for the Jet file peachrpt.Mdb (read by stubs/DAO).

CREATE TABLE "MyRpt" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "RptColumns" MEMO COLLATE NOCASE,
  "RptName" TEXT(255) COLLATE NOCASE,
  "rptType" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "MyRpt.UID" ON "MyRpt" ("UID");
