-- SQLite schema standing in for the Jet file PBSPost.Mdb (read by stubs/DAO).
-- PBSPost.Mdb is made as a copy of PBZPost.Mdb, which holds the same table.

CREATE TABLE "PostData" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "PostingData" MEMO COLLATE NOCASE,
  "PostingDate" DATETIME,
  "PostingID" TEXT(255) COLLATE NOCASE,
  "TransactionType" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "PostData.UID" ON "PostData" ("UID");
