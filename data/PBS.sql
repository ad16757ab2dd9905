-- SQLite schema standing in for the Jet file PBS.Mdb (read by stubs/DAO).

CREATE TABLE "Info" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Address1" TEXT(255) COLLATE NOCASE,
  "Address2" TEXT(255) COLLATE NOCASE,
  "Address3" TEXT(255) COLLATE NOCASE,
  "AirSea" BOOLEAN,
  "AutoKit" BOOLEAN,
  "BarcodeNo" LONG,
  "BaseCost" BOOLEAN,
  "BOSystem" BOOLEAN,
  "COSupply" BOOLEAN,
  "CreditNo" LONG,
  "CsgnWH" TEXT(255) COLLATE NOCASE,
  "CsgnYN" BOOLEAN,
  "CutYN" BOOLEAN,
  "Fax" TEXT(255) COLLATE NOCASE,
  "GLYN" BOOLEAN,
  "internet" TEXT(255) COLLATE NOCASE,
  "InvoiceNo" LONG,
  "JobNo" LONG,
  "JrnlNo" LONG,
  "KitFromCsgn" BOOLEAN,
  "LastDate" DATETIME,
  "LayByWks" LONG,
  "Name" TEXT(255) COLLATE NOCASE,
  "NextCust" LONG,
  "PackSlipNo" LONG,
  "PbsDate" DATETIME,
  "PeriodNo" LONG,
  "Phone" TEXT(255) COLLATE NOCASE,
  "PriceLvl" BOOLEAN,
  "PriceLvl2" BOOLEAN,
  "pricesupp" DOUBLE,
  "PrntRetail" BOOLEAN,
  "QtyPrice" BOOLEAN,
  "QuoteNo" LONG,
  "Recbatchno" LONG,
  "RefFile" BOOLEAN,
  "RfcNo" LONG,
  "ROBelow" BOOLEAN,
  "ROBkOrd" BOOLEAN,
  "ROCustOrd" BOOLEAN,
  "RoundTo" DOUBLE,
  "ShiftNo" LONG,
  "SuppOrdNo" LONG,
  "tradnote1" TEXT(255) COLLATE NOCASE,
  "tradnote2" TEXT(255) COLLATE NOCASE,
  "tradnote3" TEXT(255) COLLATE NOCASE,
  "tradnote4" TEXT(255) COLLATE NOCASE,
  "TransferNo" LONG,
  "VelvatixDate" TEXT(255) COLLATE NOCASE,
  "YearEndMth" LONG,
  "YearNo" LONG
);

CREATE TABLE "PBSInfo" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "90cRoundFrom" DOUBLE,
  "abn" TEXT(255) COLLATE NOCASE,
  "ActivePartsOnly" BOOLEAN,
  "CodefieldasPart" BOOLEAN,
  "CurrentCostAsBase" BOOLEAN,
  "CustomerPart" BOOLEAN,
  "DisableCOPricing" BOOLEAN,
  "emailInvoicelayout" TEXT(255) COLLATE NOCASE,
  "EnforceInvoiceSalesperson" BOOLEAN,
  "GIJCActiveTracking" BOOLEAN,
  "GIReduceSO" BOOLEAN,
  "GLCashBasis" BOOLEAN,
  "GLImportGI" BOOLEAN,
  "GLSalesYN" BOOLEAN,
  "GroupDiscount" BOOLEAN,
  "GSTIncPrice" BOOLEAN,
  "IndustryStyle" TEXT(255) COLLATE NOCASE,
  "KitCheckStockLvl" BOOLEAN,
  "MarkupHigherOnly" BOOLEAN,
  "MultiPlvl" BOOLEAN,
  "NoReceiptIntegration" BOOLEAN,
  "PackConversion" BOOLEAN,
  "PictureDB" TEXT(255) COLLATE NOCASE,
  "Pos" BOOLEAN,
  "POSOrders" BOOLEAN,
  "PriceasCust3" TEXT(255) COLLATE NOCASE,
  "PriceasCust4" TEXT(255) COLLATE NOCASE,
  "PriceasCust5" TEXT(255) COLLATE NOCASE,
  "PriceasCust6" TEXT(255) COLLATE NOCASE,
  "PriceasRetail" TEXT(255) COLLATE NOCASE,
  "PriceasTrade" TEXT(255) COLLATE NOCASE,
  "PriceBySupplier" BOOLEAN,
  "PriceDecimal" BOOLEAN,
  "ReceiptSM" BOOLEAN,
  "RefPriceB" BOOLEAN,
  "RONegative" BOOLEAN,
  "RoundPrice2" BOOLEAN,
  "ROUnitQty" BOOLEAN,
  "soemailfile" TEXT(255) COLLATE NOCASE,
  "SupressKitTrn" BOOLEAN,
  "TaxRateA" DOUBLE,
  "TaxRateB" DOUBLE,
  "TaxRateC" DOUBLE,
  "TaxRateD" DOUBLE,
  "TaxRateE" DOUBLE,
  "TaxRateF" DOUBLE,
  "TaxRateG" DOUBLE,
  "TaxRateH" DOUBLE,
  "MarkupCurrentCost" BOOLEAN, -- joined SELECT, frmMain.aspx.vb:287
  "POSFreightIncGST" BOOLEAN -- joined SELECT, qualenia.3.vb:36
);

CREATE TABLE "BusInfo" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Activated999" BOOLEAN,
  "AveVehicleCosts" BOOLEAN,
  "BranchTransferFreight" BOOLEAN,
  "CsgnInvoiceNumbers" BOOLEAN,
  "CsgnLocalCosts" BOOLEAN,
  "CsgnTfrCO" BOOLEAN,
  "CurrCostOnlyPrefSupp" BOOLEAN,
  "DiscountReducesProfit" BOOLEAN,
  "FixedPriceUsePriceLvl" BOOLEAN,
  "GITrackSerialNumbers" BOOLEAN,
  "IECOZero" BOOLEAN,
  "KitBuildPrompt" BOOLEAN,
  "LastPostingUID" LONG,
  "LastUID" LONG,
  "MultiSupplierGI" BOOLEAN,
  "PartListNo" LONG,
  "POSRounding" BOOLEAN,
  "Prefix" TEXT(255) COLLATE NOCASE,
  "ReCostItem" BOOLEAN,
  "RewardPointsperDollar" DOUBLE,
  "ROMinLvlRequired" BOOLEAN,
  "SalesIncludeUsage" BOOLEAN,
  "ShowSODate" BOOLEAN,
  "SyncLocationQty" BOOLEAN,
  "TIUsage" BOOLEAN,
  "TrackSerialNumbers" BOOLEAN,
  "UseLowestPriceAS" BOOLEAN,
  "EmailHost" TEXT(255) COLLATE NOCASE, -- joined SELECT, DraleRex.18.asmx.vb:32
  "EmailUserID" TEXT(255) COLLATE NOCASE, -- joined SELECT, DraleRex.18.asmx.vb:32
  "EmailPassword" TEXT(255) COLLATE NOCASE, -- joined SELECT, DraleRex.18.asmx.vb:32
  "EmailFrom" TEXT(255) COLLATE NOCASE, -- joined SELECT, DraleRex.18.asmx.vb:32
  "EmailName" TEXT(255) COLLATE NOCASE, -- joined SELECT, DraleRex.18.asmx.vb:32
  "EmailBCC" TEXT(255) COLLATE NOCASE, -- joined SELECT, DraleRex.18.asmx.vb:32
  "BOMonths" LONG, -- joined SELECT, GenerateStatistics.10.vb:37
  "COMonths" LONG, -- joined SELECT, GenerateStatistics.10.vb:37
  "SOMonths" LONG, -- joined SELECT, GenerateStatistics.10.vb:37
  "ConsolidateMinMax" BOOLEAN, -- joined SELECT, GenerateStatistics.6.vb:46
  "LastGenerated" DATETIME -- joined SELECT, GenerateStatistics.2.vb:33
);

CREATE TABLE "GLInfo" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CustCtrl" TEXT(255) COLLATE NOCASE,
  "DiscAllCtrl" TEXT(255) COLLATE NOCASE,
  "DiscRecCtrl" TEXT(255) COLLATE NOCASE,
  "GLDate" DATETIME,
  "SalesCtrl" TEXT(255) COLLATE NOCASE -- joined SELECT, qualenia.3.vb:36
);

CREATE TABLE "Product" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Active" BOOLEAN,
  "Air" BOOLEAN,
  "AllocQty" DOUBLE,
  "AllocVal" DOUBLE,
  "ave12Month" DOUBLE,
  "Ave3Month" DOUBLE,
  "ave6Month" DOUBLE,
  "ave9Month" DOUBLE,
  "AveCost" DOUBLE,
  "AveSale" DOUBLE,
  "BarCode" TEXT(255) COLLATE NOCASE,
  "BatchNo" TEXT(255) COLLATE NOCASE,
  "BkOrdQty" DOUBLE,
  "BkOrdVal" DOUBLE,
  "Brand" TEXT(255) COLLATE NOCASE,
  "Category" TEXT(255) COLLATE NOCASE,
  "ClosingQty" DOUBLE,
  "ClosingVal" DOUBLE,
  "Codefield" TEXT(20) COLLATE NOCASE,
  "CommitQty" DOUBLE,
  "CreateDate" DATETIME,
  "CurrCost" DOUBLE,
  "CustOrdQty" DOUBLE,
  "CustOrdVal" DOUBLE,
  "Deposit" TEXT(255) COLLATE NOCASE,
  "Descr" TEXT(60) COLLATE NOCASE,
  "Duty" TEXT(255) COLLATE NOCASE,
  "FixPrice" BOOLEAN,
  "FPurDate" DATETIME,
  "FSaleDate" DATETIME,
  "Future1" DOUBLE,
  "Future2" DOUBLE,
  "FwdGIQty" DOUBLE,
  "FwdGIVal" DOUBLE,
  "FwdIEQty" DOUBLE,
  "FwdIEVal" DOUBLE,
  "GIQty" DOUBLE,
  "GIVal" DOUBLE,
  "GrpCode" TEXT(255) COLLATE NOCASE,
  "IEQty" DOUBLE,
  "IEVal" DOUBLE,
  "InStkQty" DOUBLE,
  "InStkVal" DOUBLE,
  "JCOrdQty" DOUBLE,
  "JCOrdVal" DOUBLE,
  "KitManual" BOOLEAN,
  "KTQty" DOUBLE,
  "KTVal" DOUBLE,
  "labline1" TEXT(255) COLLATE NOCASE,
  "LastCost" DOUBLE,
  "LastGIInvoice" TEXT(20) COLLATE NOCASE,
  "LastModified" DATETIME,
  "LastSupp" TEXT(255) COLLATE NOCASE,
  "LocalQty" DOUBLE,
  "LocalVal" DOUBLE,
  "Location" TEXT(255) COLLATE NOCASE,
  "LPurDate" DATETIME,
  "LSaleDate" DATETIME,
  "Markup" TEXT(255) COLLATE NOCASE,
  "MaxLvlQty" DOUBLE,
  "MaxLvlVal" DOUBLE,
  "MinLvlQty" DOUBLE,
  "MinLvlVal" DOUBLE,
  "Notes" TEXT(255) COLLATE NOCASE,
  "OEM" TEXT(255) COLLATE NOCASE,
  "oldPrice1" DOUBLE,
  "OldPrice2" DOUBLE,
  "OldPrice3" DOUBLE,
  "OldPrice4" DOUBLE,
  "OldPrice5" DOUBLE,
  "OldPrice6" DOUBLE,
  "OpeningQty" DOUBLE,
  "OpeningVal" DOUBLE,
  "openqty" DOUBLE,
  "openval" DOUBLE,
  "PackSize" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "PftPcLY" DOUBLE,
  "PftPcMtd" DOUBLE,
  "PftPcYtd" DOUBLE,
  "PftValLY" DOUBLE,
  "PftValMtd" DOUBLE,
  "PftValYtd" DOUBLE,
  "PictureFile" TEXT(255) COLLATE NOCASE,
  "PQty1" DOUBLE,
  "PQty2" DOUBLE,
  "PQty3" DOUBLE,
  "PQty4" DOUBLE,
  "PQty5" DOUBLE,
  "PQty6" DOUBLE,
  "PrefSupp" TEXT(255) COLLATE NOCASE,
  "PrefSupp2" TEXT(255) COLLATE NOCASE,
  "Price1" DOUBLE,
  "Price2" DOUBLE,
  "Price3" DOUBLE,
  "Price4" DOUBLE,
  "Price5" DOUBLE,
  "Price6" DOUBLE,
  "PriceLvl" TEXT(255) COLLATE NOCASE,
  "PriceUpdated" DATETIME,
  "ProFinDate" DATETIME,
  "Promo1" DOUBLE,
  "Promo2" DOUBLE,
  "Promo3" DOUBLE,
  "Promo4" DOUBLE,
  "Promo5" DOUBLE,
  "Promo6" DOUBLE,
  "ProstDate" DATETIME,
  "PurQtyLy" DOUBLE,
  "PurQtyMtd" DOUBLE,
  "PurQtyYtd" DOUBLE,
  "PurValLy" DOUBLE,
  "PurValMtd" DOUBLE,
  "PurValYtd" DOUBLE,
  "RefPart" TEXT(255) COLLATE NOCASE,
  "ROManual" BOOLEAN,
  "SalQtyLY" DOUBLE,
  "SalQtyMtd" DOUBLE,
  "SalQtyYtd" DOUBLE,
  "SalValLY" DOUBLE,
  "SalValMtd" DOUBLE,
  "SalValYtd" DOUBLE,
  "Sea" BOOLEAN,
  "SOTrnMtd" DOUBLE,
  "SOTrnYtd" DOUBLE,
  "STQty" DOUBLE,
  "STUpdated" DATETIME,
  "STVal" DOUBLE,
  "SubGroup" TEXT(255) COLLATE NOCASE,
  "SuppCode" TEXT(255) COLLATE NOCASE,
  "SuppOrdDate" DATETIME,
  "SuppOrdQty" DOUBLE,
  "SuppOrdVal" DOUBLE,
  "Tag" TEXT(255) COLLATE NOCASE,
  "TaxCode" TEXT(255) COLLATE NOCASE,
  "TIQty" DOUBLE,
  "TIVal" DOUBLE,
  "UnitQty" TEXT(255) COLLATE NOCASE,
  "UnitSale" TEXT(255) COLLATE NOCASE,
  "UseQtyLY" DOUBLE,
  "UseQtyMtd" DOUBLE,
  "UseQtyYtd" DOUBLE,
  "Volume" DOUBLE,
  "Weight" DOUBLE,
  "ZeroStock" BOOLEAN,
  "CompressedPart" TEXT(255) COLLATE NOCASE, -- index CompressedPart, DraleRex.2.asmx.vb:169
  "PriceList" BOOLEAN -- qualenia.4.vb:44
);
CREATE UNIQUE INDEX "Product.UID" ON "Product" ("UID");
CREATE INDEX "Product.Part" ON "Product" ("Part");
CREATE INDEX "Product.BarCode" ON "Product" ("BarCode");
CREATE INDEX "Product.CompressedPart" ON "Product" ("CompressedPart");
CREATE INDEX "Product.OEM" ON "Product" ("OEM");

CREATE TABLE "ProdCsgn" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Area" TEXT(255) COLLATE NOCASE,
  "ave12month" DOUBLE,
  "ave3month" DOUBLE,
  "ave6month" DOUBLE,
  "ave9month" DOUBLE,
  "AveCost" DOUBLE,
  "AveSale" DOUBLE,
  "BkOrdQty" DOUBLE,
  "BkOrdVal" DOUBLE,
  "CurrCost" DOUBLE,
  "CustOrdQty" DOUBLE,
  "CustOrdVal" DOUBLE,
  "FPurDate" DATETIME,
  "FSaleDate" DATETIME,
  "InStkQty" DOUBLE,
  "InStkVal" DOUBLE,
  "JCOrdQty" DOUBLE,
  "JCOrdVal" DOUBLE,
  "LastCost" DOUBLE,
  "LocalQty" DOUBLE,
  "LocalVal" DOUBLE,
  "Location" TEXT(255) COLLATE NOCASE,
  "LPurDate" DATETIME,
  "LSaleDate" DATETIME,
  "MaxLvlQty" DOUBLE,
  "maxlvlval" DOUBLE,
  "MinLvlQty" DOUBLE,
  "minlvlval" DOUBLE,
  "openqty" DOUBLE,
  "openval" DOUBLE,
  "Part" TEXT(255) COLLATE NOCASE,
  "pftpcly" DOUBLE,
  "pftpcmtd" DOUBLE,
  "pftpcytd" DOUBLE,
  "pftvally" DOUBLE,
  "PftValMtd" DOUBLE,
  "PftValYtd" DOUBLE,
  "purqtyly" DOUBLE,
  "PurQtyMtd" DOUBLE,
  "PurQtyYtd" DOUBLE,
  "purvally" DOUBLE,
  "PurValMtd" DOUBLE,
  "PurValYtd" DOUBLE,
  "SalQtyLY" DOUBLE,
  "salqtym1" DOUBLE,
  "salqtym2" DOUBLE,
  "salqtym3" DOUBLE,
  "SalQtyMtd" DOUBLE,
  "SalQtyYtd" DOUBLE,
  "salvally" DOUBLE,
  "SalValMtd" DOUBLE,
  "SalValYtd" DOUBLE,
  "STUpdated" DATETIME,
  "supporddate" DATETIME,
  "SuppOrdQty" DOUBLE,
  "SuppOrdVal" DOUBLE,
  "USalQtyYtd" DOUBLE,
  "UseQtyLY" DOUBLE,
  "UseQtyMtd" DOUBLE,
  "UseQtyYtd" DOUBLE
);
CREATE UNIQUE INDEX "ProdCsgn.UID" ON "ProdCsgn" ("UID");
CREATE INDEX "ProdCsgn.Part" ON "ProdCsgn" ("Part", "Area");

CREATE TABLE "ProdAlt" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "active" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "refprice" DOUBLE,
  "SuppBCode" TEXT(255) COLLATE NOCASE,
  "suppchoice" TEXT(255) COLLATE NOCASE,
  "SuppCode" TEXT(20) COLLATE NOCASE,
  "SuppCost" DOUBLE,
  "suppdate" DATETIME,
  "SuppFOB" DOUBLE,
  "suppfutcost" DOUBLE,
  "suppfutdate" DATETIME,
  "suppinv" TEXT(20) COLLATE NOCASE,
  "SuppPart" TEXT(20) COLLATE NOCASE,
  "SuppProd" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "ProdAlt.UID" ON "ProdAlt" ("UID");
CREATE INDEX "ProdAlt.ProdSupp" ON "ProdAlt" ("SuppProd", "SuppCode");
CREATE INDEX "ProdAlt.SupPart" ON "ProdAlt" ("SuppPart");
CREATE INDEX "ProdAlt.SuppBCode" ON "ProdAlt" ("SuppBCode");

CREATE TABLE "ProdGrph" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "instkqty" DOUBLE,
  "instkval" DOUBLE,
  "month" LONG,
  "Part" TEXT(255) COLLATE NOCASE,
  "profitval" DOUBLE,
  "PurchQty" DOUBLE,
  "PurchVal" DOUBLE,
  "salesqty" DOUBLE,
  "salesval" DOUBLE,
  "UsageQty" DOUBLE,
  "year" LONG
);
CREATE UNIQUE INDEX "ProdGrph.UID" ON "ProdGrph" ("UID");
CREATE INDEX "ProdGrph.Part" ON "ProdGrph" ("Part", "year", "month");

CREATE TABLE "CsgnGrph" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Area" TEXT(255) COLLATE NOCASE,
  "instkqty" DOUBLE,
  "instkval" DOUBLE,
  "month" LONG,
  "Part" TEXT(255) COLLATE NOCASE,
  "profitval" DOUBLE,
  "PurchQty" DOUBLE,
  "PurchVal" DOUBLE,
  "SalesQty" DOUBLE,
  "salesval" DOUBLE,
  "UsageQty" DOUBLE,
  "year" LONG
);
CREATE UNIQUE INDEX "CsgnGrph.UID" ON "CsgnGrph" ("UID");
CREATE INDEX "CsgnGrph.Part" ON "CsgnGrph" ("Part", "Area", "year", "month");

CREATE TABLE "ProdLcn" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CsgnArea" TEXT(255) COLLATE NOCASE,
  "InStkQty" DOUBLE,
  "LastUpdated" DATETIME,
  "Location" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "ProdLcn.UID" ON "ProdLcn" ("UID");
CREATE INDEX "ProdLcn.Part" ON "ProdLcn" ("Part", "CsgnArea", "Location");

CREATE TABLE "ProdStat" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "p1" DOUBLE,
  "p10" DOUBLE,
  "p11" DOUBLE,
  "p12" DOUBLE,
  "p13" DOUBLE,
  "p14" DOUBLE,
  "p15" DOUBLE,
  "p16" DOUBLE,
  "p17" DOUBLE,
  "p18" DOUBLE,
  "p19" DOUBLE,
  "p2" DOUBLE,
  "p20" DOUBLE,
  "p21" DOUBLE,
  "p22" DOUBLE,
  "p23" DOUBLE,
  "p24" DOUBLE,
  "p3" DOUBLE,
  "p4" DOUBLE,
  "p5" DOUBLE,
  "p6" DOUBLE,
  "p7" DOUBLE,
  "p8" DOUBLE,
  "p9" DOUBLE,
  "part" TEXT(255) COLLATE NOCASE,
  "s1" DOUBLE,
  "s10" DOUBLE,
  "s11" DOUBLE,
  "s12" DOUBLE,
  "s13" DOUBLE,
  "s14" DOUBLE,
  "s15" DOUBLE,
  "s16" DOUBLE,
  "s17" DOUBLE,
  "s18" DOUBLE,
  "s19" DOUBLE,
  "s2" DOUBLE,
  "s20" DOUBLE,
  "s21" DOUBLE,
  "s22" DOUBLE,
  "s23" DOUBLE,
  "s24" DOUBLE,
  "s3" DOUBLE,
  "s4" DOUBLE,
  "s5" DOUBLE,
  "s6" DOUBLE,
  "s7" DOUBLE,
  "s8" DOUBLE,
  "s9" DOUBLE,
  "u1" DOUBLE,
  "u10" DOUBLE,
  "u11" DOUBLE,
  "u12" DOUBLE,
  "u13" DOUBLE,
  "u14" DOUBLE,
  "u15" DOUBLE,
  "u16" DOUBLE,
  "u17" DOUBLE,
  "u18" DOUBLE,
  "u19" DOUBLE,
  "u2" DOUBLE,
  "u20" DOUBLE,
  "u21" DOUBLE,
  "u22" DOUBLE,
  "u23" DOUBLE,
  "u24" DOUBLE,
  "u3" DOUBLE,
  "u4" DOUBLE,
  "u5" DOUBLE,
  "u6" DOUBLE,
  "u7" DOUBLE,
  "u8" DOUBLE,
  "u9" DOUBLE,
  "x1" DOUBLE,
  "x10" DOUBLE,
  "x11" DOUBLE,
  "x12" DOUBLE,
  "x13" DOUBLE,
  "x14" DOUBLE,
  "x15" DOUBLE,
  "x16" DOUBLE,
  "x17" DOUBLE,
  "x18" DOUBLE,
  "x19" DOUBLE,
  "x2" DOUBLE,
  "x20" DOUBLE,
  "x21" DOUBLE,
  "x22" DOUBLE,
  "x23" DOUBLE,
  "x24" DOUBLE,
  "x3" DOUBLE,
  "x4" DOUBLE,
  "x5" DOUBLE,
  "x6" DOUBLE,
  "x7" DOUBLE,
  "x8" DOUBLE,
  "x9" DOUBLE
);
CREATE UNIQUE INDEX "ProdStat.UID" ON "ProdStat" ("UID");
CREATE INDEX "ProdStat.Part" ON "ProdStat" ("part");

CREATE TABLE "CsgnStat" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "area" TEXT(255) COLLATE NOCASE,
  "p1" DOUBLE,
  "p10" DOUBLE,
  "p11" DOUBLE,
  "p12" DOUBLE,
  "p13" DOUBLE,
  "p14" DOUBLE,
  "p15" DOUBLE,
  "p16" DOUBLE,
  "p17" DOUBLE,
  "p18" DOUBLE,
  "p19" DOUBLE,
  "p2" DOUBLE,
  "p20" DOUBLE,
  "p21" DOUBLE,
  "p22" DOUBLE,
  "p23" DOUBLE,
  "p24" DOUBLE,
  "p3" DOUBLE,
  "p4" DOUBLE,
  "p5" DOUBLE,
  "p6" DOUBLE,
  "p7" DOUBLE,
  "p8" DOUBLE,
  "p9" DOUBLE,
  "part" TEXT(255) COLLATE NOCASE,
  "s1" DOUBLE,
  "s10" DOUBLE,
  "s11" DOUBLE,
  "s12" DOUBLE,
  "s13" DOUBLE,
  "s14" DOUBLE,
  "s15" DOUBLE,
  "s16" DOUBLE,
  "s17" DOUBLE,
  "s18" DOUBLE,
  "s19" DOUBLE,
  "s2" DOUBLE,
  "s20" DOUBLE,
  "s21" DOUBLE,
  "s22" DOUBLE,
  "s23" DOUBLE,
  "s24" DOUBLE,
  "s3" DOUBLE,
  "s4" DOUBLE,
  "s5" DOUBLE,
  "s6" DOUBLE,
  "s7" DOUBLE,
  "s8" DOUBLE,
  "s9" DOUBLE,
  "u1" DOUBLE,
  "u10" DOUBLE,
  "u11" DOUBLE,
  "u12" DOUBLE,
  "u13" DOUBLE,
  "u14" DOUBLE,
  "u15" DOUBLE,
  "u16" DOUBLE,
  "u17" DOUBLE,
  "u18" DOUBLE,
  "u19" DOUBLE,
  "u2" DOUBLE,
  "u20" DOUBLE,
  "u21" DOUBLE,
  "u22" DOUBLE,
  "u23" DOUBLE,
  "u24" DOUBLE,
  "u3" DOUBLE,
  "u4" DOUBLE,
  "u5" DOUBLE,
  "u6" DOUBLE,
  "u7" DOUBLE,
  "u8" DOUBLE,
  "u9" DOUBLE,
  "x1" DOUBLE,
  "x10" DOUBLE,
  "x11" DOUBLE,
  "x12" DOUBLE,
  "x13" DOUBLE,
  "x14" DOUBLE,
  "x15" DOUBLE,
  "x16" DOUBLE,
  "x17" DOUBLE,
  "x18" DOUBLE,
  "x19" DOUBLE,
  "x2" DOUBLE,
  "x20" DOUBLE,
  "x21" DOUBLE,
  "x22" DOUBLE,
  "x23" DOUBLE,
  "x24" DOUBLE,
  "x3" DOUBLE,
  "x4" DOUBLE,
  "x5" DOUBLE,
  "x6" DOUBLE,
  "x7" DOUBLE,
  "x8" DOUBLE,
  "x9" DOUBLE
);
CREATE UNIQUE INDEX "CsgnStat.UID" ON "CsgnStat" ("UID");
CREATE INDEX "CsgnStat.Part" ON "CsgnStat" ("part", "area");

CREATE TABLE "ProdSpec" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Specs" MEMO COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE -- index Part, DraleRex.3.asmx.vb:354
);
CREATE UNIQUE INDEX "ProdSpec.UID" ON "ProdSpec" ("UID");
CREATE INDEX "ProdSpec.Part" ON "ProdSpec" ("Part");

CREATE TABLE "ProdPict" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Part" TEXT(255) COLLATE NOCASE,
  "picture" LONGBINARY
);
CREATE UNIQUE INDEX "ProdPict.UID" ON "ProdPict" ("UID");

CREATE TABLE "Catalog" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Features" MEMO COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "PictureFile" TEXT(255) COLLATE NOCASE,
  "Catalog" TEXT(255) COLLATE NOCASE, -- DraleRex.14.asmx.vb:75
  "SubCatalog" TEXT(255) COLLATE NOCASE -- DraleRex.14.asmx.vb:76
);
CREATE UNIQUE INDEX "Catalog.UID" ON "Catalog" ("UID");
CREATE INDEX "Catalog.Part" ON "Catalog" ("Part");

CREATE TABLE "Kit" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "KitCode" TEXT(255) COLLATE NOCASE,
  "KitPart" TEXT(255) COLLATE NOCASE,
  "KitQty" DOUBLE
);
CREATE UNIQUE INDEX "Kit.UID" ON "Kit" ("UID");
CREATE INDEX "Kit.KitCode" ON "Kit" ("KitCode");

CREATE TABLE "Customer" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "120days" DOUBLE,
  "ABN" TEXT(20) COLLATE NOCASE,
  "AcctNo" TEXT(20) COLLATE NOCASE,
  "Active" BOOLEAN,
  "ActualNinetyDays" DOUBLE,
  "Address1" TEXT(255) COLLATE NOCASE,
  "Address2" TEXT(255) COLLATE NOCASE,
  "Address3" TEXT(255) COLLATE NOCASE,
  "Area" TEXT(255) COLLATE NOCASE,
  "Bank" TEXT(30) COLLATE NOCASE,
  "BatchNo" TEXT(255) COLLATE NOCASE,
  "Billto" TEXT(255) COLLATE NOCASE,
  "Branch" TEXT(30) COLLATE NOCASE,
  "BSBNo" TEXT(10) COLLATE NOCASE,
  "Commrate" DOUBLE,
  "Courier" TEXT(255) COLLATE NOCASE,
  "Current" DOUBLE,
  "custcode" TEXT(255) COLLATE NOCASE,
  "CustomerType" TEXT(255) COLLATE NOCASE,
  "Cycle" LONG,
  "DelAd1" TEXT(255) COLLATE NOCASE,
  "DelAd2" TEXT(255) COLLATE NOCASE,
  "DelAd3" TEXT(255) COLLATE NOCASE,
  "DelPcode" TEXT(255) COLLATE NOCASE,
  "Drawer" TEXT(40) COLLATE NOCASE,
  "Fax" TEXT(255) COLLATE NOCASE,
  "FSale" DATETIME,
  "Future" DOUBLE,
  "GLCode" TEXT(255) COLLATE NOCASE,
  "GSTExempt" BOOLEAN,
  "ID" TEXT(255) COLLATE NOCASE,
  "Internet" TEXT(255) COLLATE NOCASE,
  "LastModified" DATETIME,
  "LastPdAmt" DOUBLE,
  "LastPdDate" DATETIME,
  "LastRODate" DOUBLE,
  "LastROInvoice" DOUBLE,
  "LoyaltyPoints" LONG,
  "LSale" DATETIME,
  "MktCode" TEXT(255) COLLATE NOCASE,
  "Mobile" TEXT(255) COLLATE NOCASE,
  "Name" TEXT(255) COLLATE NOCASE,
  "NinetyDays" DOUBLE,
  "NoPromo" BOOLEAN,
  "openbal" DOUBLE,
  "OverRideF8" BOOLEAN,
  "PCode" TEXT(255) COLLATE NOCASE,
  "PftPCLY" DOUBLE,
  "PftPcMtd" DOUBLE,
  "PftPcYtd" DOUBLE,
  "PftValLY" DOUBLE,
  "PftValMtd" DOUBLE,
  "PftValYtd" DOUBLE,
  "Phone" TEXT(255) COLLATE NOCASE,
  "PriceAs" TEXT(255) COLLATE NOCASE,
  "PriceAs2" TEXT(255) COLLATE NOCASE,
  "PriceLastInvoiced" BOOLEAN,
  "PriceLvl" TEXT(255) COLLATE NOCASE,
  "Rebate" DOUBLE,
  "recly" DOUBLE,
  "RecMtd" DOUBLE,
  "RecYtd" DOUBLE,
  "Rewards" BOOLEAN,
  "RptCode" TEXT(255) COLLATE NOCASE,
  "Salesman" TEXT(255) COLLATE NOCASE,
  "SalValLY" DOUBLE,
  "SalValMtd" DOUBLE,
  "SalValYtd" DOUBLE,
  "SixtyDays" DOUBLE,
  "Terms" TEXT(255) COLLATE NOCASE,
  "ThirtyDays" DOUBLE,
  "total" DOUBLE,
  "transly" DOUBLE,
  "TransMtd" DOUBLE,
  "TransYtd" DOUBLE
);
CREATE UNIQUE INDEX "Customer.UID" ON "Customer" ("UID");
CREATE INDEX "Customer.CustCode" ON "Customer" ("custcode");

CREATE TABLE "CustPrce" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "barcode" TEXT(255) COLLATE NOCASE,
  "CustCode" TEXT(255) COLLATE NOCASE,
  "CustPart" TEXT(255) COLLATE NOCASE,
  "Disc" TEXT(255) COLLATE NOCASE,
  "EndDate" DATETIME,
  "Group" TEXT(255) COLLATE NOCASE,
  "GrpPrice" DOUBLE,
  "note" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "Price" DOUBLE,
  "QtyPrice" DOUBLE,
  "RefPrice" TEXT(255) COLLATE NOCASE,
  "StartDate" DATETIME,
  "SubGroup" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "CustPrce.UID" ON "CustPrce" ("UID");
CREATE INDEX "CustPrce.CustGrp" ON "CustPrce" ("CustCode", "Group", "SubGroup");
CREATE INDEX "CustPrce.CustomerPart" ON "CustPrce" ("CustCode", "CustPart");

CREATE TABLE "CustGrph" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "balance" DOUBLE,
  "CustCode" TEXT(255) COLLATE NOCASE,
  "month" LONG,
  "profitval" DOUBLE,
  "rcptval" DOUBLE,
  "salesval" DOUBLE,
  "trans" DOUBLE,
  "year" LONG
);
CREATE UNIQUE INDEX "CustGrph.UID" ON "CustGrph" ("UID");
CREATE INDEX "CustGrph.CustCode" ON "CustGrph" ("CustCode", "year", "month");

CREATE TABLE "CustStat" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CustCode" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "CustStat.UID" ON "CustStat" ("UID");

CREATE TABLE "CustMkt" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CustCode" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "CustMkt.UID" ON "CustMkt" ("UID");

CREATE TABLE "Collect" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "collaction" TEXT(255) COLLATE NOCASE,
  "collcust" TEXT(255) COLLATE NOCASE,
  "colldate" DATETIME,
  "colldone" TEXT(255) COLLATE NOCASE,
  "collnote" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "Collect.UID" ON "Collect" ("UID");

CREATE TABLE "Contacts" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Address1" TEXT(255) COLLATE NOCASE,
  "Address2" TEXT(255) COLLATE NOCASE,
  "Address3" TEXT(255) COLLATE NOCASE,
  "Contact" TEXT(255) COLLATE NOCASE,
  "CustCode" TEXT(255) COLLATE NOCASE,
  "Email" TEXT(255) COLLATE NOCASE,
  "Fax" TEXT(255) COLLATE NOCASE,
  "Mobile" TEXT(255) COLLATE NOCASE,
  "Name" TEXT(255) COLLATE NOCASE,
  "Notes" TEXT(255) COLLATE NOCASE,
  "Phone1" TEXT(255) COLLATE NOCASE,
  "Phone2" TEXT(255) COLLATE NOCASE,
  "suppcode" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "Contacts.UID" ON "Contacts" ("UID");

CREATE TABLE "Vehicle" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Billto" TEXT(255) COLLATE NOCASE,
  "Make" TEXT(255) COLLATE NOCASE,
  "Model" TEXT(255) COLLATE NOCASE,
  "Rego" TEXT(255) COLLATE NOCASE,
  "StockID" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "Vehicle.UID" ON "Vehicle" ("UID");
CREATE INDEX "Vehicle.Rego" ON "Vehicle" ("Rego");

CREATE TABLE "Supplier" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "120days" DOUBLE,
  "Account" TEXT(255) COLLATE NOCASE,
  "AcctNo" TEXT(255) COLLATE NOCASE,
  "address1" TEXT(255) COLLATE NOCASE,
  "address2" TEXT(255) COLLATE NOCASE,
  "address3" TEXT(255) COLLATE NOCASE,
  "area" TEXT(255) COLLATE NOCASE,
  "Averaging" DOUBLE,
  "BatchNo" TEXT(255) COLLATE NOCASE,
  "Billto" TEXT(255) COLLATE NOCASE,
  "BSBNo" TEXT(255) COLLATE NOCASE,
  "Current" DOUBLE,
  "Fax" TEXT(255) COLLATE NOCASE,
  "fobvally" DOUBLE,
  "FOBValMtd" DOUBLE,
  "FOBValYtd" DOUBLE,
  "Future" DOUBLE,
  "GL30Days" DOUBLE,
  "GL60Days" DOUBLE,
  "GL90Days" DOUBLE,
  "GLCurrent" DOUBLE,
  "GLInvFuture" DOUBLE,
  "GLTotal" DOUBLE,
  "KitMfg" BOOLEAN,
  "LastChqNo" TEXT(20) COLLATE NOCASE,
  "LastModified" DATETIME,
  "LastPdAmt" DOUBLE,
  "LastPdDate" DATETIME,
  "LastRODate" DATETIME,
  "LastROInvoice" DOUBLE,
  "MaxSea" DOUBLE,
  "MaxStk" DOUBLE,
  "MinSea" DOUBLE,
  "MinStk" DOUBLE,
  "name" TEXT(255) COLLATE NOCASE,
  "NinetyDays" DOUBLE,
  "NoGL" BOOLEAN,
  "openbal" DOUBLE,
  "paidly" DOUBLE,
  "PaidMtd" DOUBLE,
  "PaidYtd" DOUBLE,
  "Phone" TEXT(255) COLLATE NOCASE,
  "purvally" DOUBLE,
  "PurValMtd" DOUBLE,
  "PurValYtd" DOUBLE,
  "rptcode" TEXT(255) COLLATE NOCASE,
  "SixtyDays" DOUBLE,
  "status" TEXT(255) COLLATE NOCASE,
  "suppcode" TEXT(255) COLLATE NOCASE,
  "ThirtyDays" DOUBLE,
  "Total" DOUBLE
);
CREATE UNIQUE INDEX "Supplier.UID" ON "Supplier" ("UID");
CREATE INDEX "Supplier.SuppCode" ON "Supplier" ("suppcode");

CREATE TABLE "SuppGrph" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "balance" DOUBLE,
  "month" LONG,
  "paidval" DOUBLE,
  "purchfob" DOUBLE,
  "purchval" DOUBLE,
  "SuppCode" TEXT(255) COLLATE NOCASE,
  "year" LONG
);
CREATE UNIQUE INDEX "SuppGrph.UID" ON "SuppGrph" ("UID");
CREATE INDEX "SuppGrph.SuppCode" ON "SuppGrph" ("SuppCode", "year", "month");

CREATE TABLE "PbsTrans" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "ABN" TEXT(20) COLLATE NOCASE,
  "Address1" TEXT(40) COLLATE NOCASE,
  "Address2" TEXT(40) COLLATE NOCASE,
  "Address3" TEXT(40) COLLATE NOCASE,
  "AgentCost" DOUBLE,
  "Apply0" DOUBLE,
  "Apply30" DOUBLE,
  "Apply60" DOUBLE,
  "Apply90" DOUBLE,
  "Area" TEXT(255) COLLATE NOCASE,
  "Arrival" TEXT(20) COLLATE NOCASE,
  "Bank" TEXT(30) COLLATE NOCASE,
  "BatchID" TEXT(20) COLLATE NOCASE,
  "BatchNo" LONG,
  "BillTo" TEXT(20) COLLATE NOCASE,
  "Branch" TEXT(30) COLLATE NOCASE,
  "Cartons" TEXT(10) COLLATE NOCASE,
  "CashDiscAmount" DOUBLE,
  "CashDiscRate" DOUBLE,
  "Change" DOUBLE,
  "CheckedBy" TEXT(10) COLLATE NOCASE,
  "ChequeNo" TEXT(20) COLLATE NOCASE,
  "COGS" DOUBLE,
  "CommAmount" DOUBLE,
  "CommRate" DOUBLE,
  "ConNote" TEXT(20) COLLATE NOCASE,
  "COReference" TEXT(255) COLLATE NOCASE,
  "Courier" TEXT(30) COLLATE NOCASE,
  "CustCode" TEXT(20) COLLATE NOCASE,
  "Cut" BOOLEAN,
  "Date" DATETIME,
  "DelAd1" TEXT(40) COLLATE NOCASE,
  "DelAd2" TEXT(40) COLLATE NOCASE,
  "DelAd3" TEXT(40) COLLATE NOCASE,
  "DelNme" TEXT(40) COLLATE NOCASE,
  "DeptCode" TEXT(255) COLLATE NOCASE,
  "discount" DOUBLE,
  "Disputed" TEXT(255) COLLATE NOCASE,
  "DontPost" BOOLEAN,
  "Drawer" TEXT(40) COLLATE NOCASE,
  "duedate" DATETIME,
  "Duty" DOUBLE,
  "EDIPartnerAdd" TEXT(50) COLLATE NOCASE,
  "EnterBy" TEXT(10) COLLATE NOCASE,
  "EnteredFrom" TEXT(255) COLLATE NOCASE,
  "EntryDate" TEXT(255) COLLATE NOCASE,
  "EntryTime" TEXT(255) COLLATE NOCASE,
  "ExRate" DOUBLE,
  "filestatus" TEXT(255) COLLATE NOCASE,
  "Freight" DOUBLE,
  "GLCode" TEXT(20) COLLATE NOCASE,
  "GLCtrl" TEXT(255) COLLATE NOCASE,
  "GLPresented" BOOLEAN,
  "GLStatus" TEXT(255) COLLATE NOCASE,
  "GLUpdateStock" BOOLEAN,
  "GST" DOUBLE,
  "Hold" BOOLEAN,
  "ID" TEXT(255) COLLATE NOCASE,
  "Insurance" DOUBLE,
  "Internal" BOOLEAN,
  "InvNo" TEXT(20) COLLATE NOCASE,
  "InvoicedBy" TEXT(10) COLLATE NOCASE,
  "Items" TEXT(255) COLLATE NOCASE,
  "JobStatus" TEXT(20) COLLATE NOCASE,
  "JrnlNo" TEXT(255) COLLATE NOCASE,
  "Labour" DOUBLE,
  "LastModified" DATETIME,
  "LastPaid" DATETIME,
  "LastPDAmt" TEXT(255) COLLATE NOCASE,
  "Message" TEXT(100) COLLATE NOCASE,
  "Name" TEXT(40) COLLATE NOCASE,
  "NoGL" BOOLEAN,
  "Note1" TEXT(60) COLLATE NOCASE,
  "Note3" TEXT(255) COLLATE NOCASE,
  "Note4" TEXT(60) COLLATE NOCASE,
  "NSCOGS" DOUBLE,
  "OrderNo" TEXT(20) COLLATE NOCASE,
  "OrderStatus" TEXT(10) COLLATE NOCASE,
  "OrderUserID" TEXT(10) COLLATE NOCASE,
  "Packed" BOOLEAN,
  "PackedBy" TEXT(10) COLLATE NOCASE,
  "PackSlip" TEXT(20) COLLATE NOCASE,
  "Paid" DOUBLE,
  "Parts" DOUBLE,
  "PayDate" DATETIME,
  "PayDays" LONG,
  "PbsTime" DATETIME,
  "Period" LONG,
  "Picked" BOOLEAN,
  "PmtBatch" TEXT(255) COLLATE NOCASE,
  "PmtMethod" TEXT(1) COLLATE NOCASE,
  "Prepayments" DOUBLE,
  "Printed" BOOLEAN,
  "PrintedCopies" LONG,
  "PriorPayments" DOUBLE,
  "Profit" DOUBLE,
  "Reason" TEXT(60) COLLATE NOCASE,
  "received" DOUBLE,
  "Reference" TEXT(30) COLLATE NOCASE,
  "RefNote" TEXT(60) COLLATE NOCASE,
  "RetailTax" DOUBLE,
  "Rounding" DOUBLE,
  "SalesMan" TEXT(10) COLLATE NOCASE,
  "SalesTax" DOUBLE,
  "ShiftNo" LONG,
  "Ship" TEXT(20) COLLATE NOCASE,
  "ShipDate" DATETIME,
  "Source" TEXT(255) COLLATE NOCASE,
  "Status" TEXT(2) COLLATE NOCASE,
  "SubTotal" DOUBLE,
  "SuppCode" TEXT(20) COLLATE NOCASE,
  "Suspended" BOOLEAN,
  "TaxA" DOUBLE,
  "TaxB" DOUBLE,
  "TaxC" DOUBLE,
  "TaxD" DOUBLE,
  "TaxE" DOUBLE,
  "TaxF" DOUBLE,
  "TaxG" DOUBLE,
  "TaxH" DOUBLE,
  "TaxNumber" TEXT(20) COLLATE NOCASE,
  "Tendered" DOUBLE,
  "Terms" TEXT(20) COLLATE NOCASE,
  "ToArea" TEXT(255) COLLATE NOCASE,
  "Total" DOUBLE,
  "TrnDate" TEXT(255) COLLATE NOCASE,
  "trntype" TEXT(255) COLLATE NOCASE,
  "unpaid" DOUBLE,
  "UserID" TEXT(10) COLLATE NOCASE,
  "Weight" TEXT(10) COLLATE NOCASE,
  "Year" LONG
);
CREATE UNIQUE INDEX "PbsTrans.UID" ON "PbsTrans" ("UID");
CREATE INDEX "PbsTrans.ID" ON "PbsTrans" ("ID");

CREATE TABLE "StkTrans" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "AltPart" TEXT(20) COLLATE NOCASE,
  "BatchNo" LONG,
  "BkOrd" DOUBLE,
  "Category" TEXT(20) COLLATE NOCASE,
  "CommitQty" DOUBLE,
  "Cost" DOUBLE,
  "CutQty" DOUBLE,
  "DeptCode" TEXT(10) COLLATE NOCASE,
  "Desc" TEXT(60) COLLATE NOCASE,
  "Disc" TEXT(10) COLLATE NOCASE,
  "DueDate" DATETIME,
  "DutyRate" DOUBLE,
  "EnteredFrom" TEXT(20) COLLATE NOCASE,
  "FOB" DOUBLE,
  "Freight" DOUBLE,
  "FromArea" TEXT(20) COLLATE NOCASE,
  "GLCode" TEXT(255) COLLATE NOCASE,
  "GLStatus" TEXT(255) COLLATE NOCASE,
  "GrpCode" TEXT(10) COLLATE NOCASE,
  "GST" DOUBLE,
  "Hour" DOUBLE,
  "ID" TEXT(20) COLLATE NOCASE,
  "InStkQty" DOUBLE,
  "interco" BOOLEAN,
  "InvNo" TEXT(20) COLLATE NOCASE,
  "InvPrice" DOUBLE,
  "KitUpdated" BOOLEAN,
  "LastModified" DATETIME,
  "LaybyOrd" TEXT(10) COLLATE NOCASE,
  "LaybyRef" TEXT(10) COLLATE NOCASE,
  "Lne" LONG,
  "Location" TEXT(20) COLLATE NOCASE,
  "Nett" DOUBLE,
  "Ord" DOUBLE,
  "OrderNo" TEXT(20) COLLATE NOCASE,
  "PackSize" TEXT(20) COLLATE NOCASE,
  "PackSlip" TEXT(20) COLLATE NOCASE,
  "Part" TEXT(20) COLLATE NOCASE,
  "PartsLabour" TEXT(1) COLLATE NOCASE,
  "PreTaxPrice" DOUBLE,
  "Price" DOUBLE,
  "Profit" DOUBLE,
  "PromoLine" BOOLEAN,
  "PromoNote" TEXT(60) COLLATE NOCASE,
  "Reference" TEXT(30) COLLATE NOCASE,
  "RefNote" TEXT(60) COLLATE NOCASE,
  "RefPrice" DOUBLE,
  "RetailTax" DOUBLE,
  "RfcQty" DOUBLE,
  "SalesMan" TEXT(10) COLLATE NOCASE,
  "SalesTax" DOUBLE,
  "SelectYN" BOOLEAN,
  "SerialNo" TEXT(30) COLLATE NOCASE,
  "SerialNumbers" TEXT(255) COLLATE NOCASE,
  "ShipDate" DATETIME,
  "Source" TEXT(255) COLLATE NOCASE,
  "Status" TEXT(2) COLLATE NOCASE,
  "StockOrder" BOOLEAN,
  "StoreID" TEXT(20) COLLATE NOCASE,
  "SubGroup" TEXT(10) COLLATE NOCASE,
  "Supp" DOUBLE,
  "supppart" TEXT(20) COLLATE NOCASE,
  "suspended" BOOLEAN,
  "TaxCode" TEXT(1) COLLATE NOCASE,
  "TaxPerc" DOUBLE,
  "TaxPrice" DOUBLE,
  "TaxStatus" TEXT(1) COLLATE NOCASE,
  "ToArea" TEXT(20) COLLATE NOCASE,
  "trntype" TEXT(2) COLLATE NOCASE,
  "UserID" TEXT(10) COLLATE NOCASE,
  "WHQty" DOUBLE
);
CREATE UNIQUE INDEX "StkTrans.UID" ON "StkTrans" ("UID");
CREATE INDEX "StkTrans.ID" ON "StkTrans" ("ID");
CREATE INDEX "StkTrans.Part" ON "StkTrans" ("Part");

CREATE TABLE "COInv" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CustCode" TEXT(255) COLLATE NOCASE,
  "CustomerPart" TEXT(255) COLLATE NOCASE,
  "DateOrdered" DATETIME,
  "DateSupplied" DATETIME,
  "Description" TEXT(60) COLLATE NOCASE,
  "InvoiceNumber" TEXT(255) COLLATE NOCASE,
  "Lne" LONG,
  "OrderNumber" TEXT(255) COLLATE NOCASE,
  "PackSlip" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "PriceOrdered" DOUBLE,
  "PriceSupplied" DOUBLE,
  "QtyOrdered" DOUBLE,
  "QtySupplied" DOUBLE,
  "Status" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "COInv.UID" ON "COInv" ("UID");
CREATE INDEX "COInv.COPart" ON "COInv" ("CustCode", "PackSlip", "Part");

CREATE TABLE "SOInv" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "DateOrdered" TEXT(255) COLLATE NOCASE,
  "DateSupplied" DATETIME,
  "Description" TEXT(60) COLLATE NOCASE,
  "InvoiceNumber" TEXT(255) COLLATE NOCASE,
  "Lne" LONG,
  "OrderNo" TEXT(255) COLLATE NOCASE,
  "OrderNumber" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "PriceOrdered" DOUBLE,
  "PriceSupplied" DOUBLE,
  "QtyOrdered" DOUBLE,
  "QtySupplied" DOUBLE,
  "Status" TEXT(255) COLLATE NOCASE,
  "SuppCode" TEXT(255) COLLATE NOCASE,
  "SupplierPart" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "SOInv.UID" ON "SOInv" ("UID");
CREATE INDEX "SOInv.SOPart" ON "SOInv" ("SuppCode", "OrderNumber", "Part");

CREATE TABLE "InvPmt" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Amount" DOUBLE,
  "ApplyDate" DATETIME,
  "Batch" TEXT(255) COLLATE NOCASE,
  "ChequeNo" TEXT(255) COLLATE NOCASE,
  "CustSupp" TEXT(255) COLLATE NOCASE,
  "GLCode" TEXT(255) COLLATE NOCASE,
  "GST" DOUBLE,
  "Invno" TEXT(20) COLLATE NOCASE,
  "Reference" TEXT(30) COLLATE NOCASE,
  "TrnDate" DATETIME
);
CREATE UNIQUE INDEX "InvPmt.UID" ON "InvPmt" ("UID");
CREATE INDEX "InvPmt.Reference" ON "InvPmt" ("Reference");

CREATE TABLE "CsgnArea" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Area" TEXT(255) COLLATE NOCASE,
  "Batchno" LONG,
  "CreditNo" LONG,
  "Exclude" BOOLEAN,
  "GLDiv" TEXT(255) COLLATE NOCASE,
  "InvoiceNo" LONG,
  "JobNo" LONG,
  "Name" TEXT(255) COLLATE NOCASE,
  "PackSlipNo" LONG,
  "QuoteNo" LONG,
  "RFCNo" LONG,
  "SuppOrdNo" LONG,
  "TransferNo" LONG,
  "UseTransitArea" BOOLEAN,
  "DisableArea" BOOLEAN -- DraleRex.2.asmx.vb:273
);
CREATE UNIQUE INDEX "CsgnArea.UID" ON "CsgnArea" ("UID");
CREATE INDEX "CsgnArea.Area" ON "CsgnArea" ("Area");

CREATE TABLE "Markup" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Pc1" DOUBLE,
  "Pc2" DOUBLE,
  "Pc3" DOUBLE,
  "Pc4" DOUBLE,
  "Pc5" DOUBLE,
  "Pc6" DOUBLE,
  "Roundto" TEXT(255) COLLATE NOCASE,
  "Code" TEXT(255) COLLATE NOCASE -- index Code, DraleRex.12.asmx.vb:124
);
CREATE UNIQUE INDEX "Markup.UID" ON "Markup" ("UID");
CREATE INDEX "Markup.Code" ON "Markup" ("Code");

CREATE TABLE "Group" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "code" TEXT(255) COLLATE NOCASE,
  "Name" TEXT(255) COLLATE NOCASE,
  "PriceDisc1" DOUBLE,
  "PriceDisc2" DOUBLE,
  "PriceDisc3" DOUBLE,
  "PriceDisc4" DOUBLE,
  "PriceDisc5" DOUBLE
);
CREATE UNIQUE INDEX "Group.UID" ON "Group" ("UID");
CREATE INDEX "Group.Code" ON "Group" ("code");

CREATE TABLE "PriceLvl" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CostDisc" TEXT(255) COLLATE NOCASE,
  "PriceDisc1" TEXT(255) COLLATE NOCASE,
  "PriceDisc2" TEXT(255) COLLATE NOCASE,
  "PriceDisc3" TEXT(255) COLLATE NOCASE,
  "PriceDisc4" TEXT(255) COLLATE NOCASE,
  "PriceDisc5" TEXT(255) COLLATE NOCASE,
  "Code" TEXT(255) COLLATE NOCASE, -- index Code, DraleRex.13.asmx.vb:208
  "SuppCode" TEXT(255) COLLATE NOCASE -- index SuppCode, DraleRex.13.asmx.vb:206
);
CREATE UNIQUE INDEX "PriceLvl.UID" ON "PriceLvl" ("UID");
CREATE INDEX "PriceLvl.Code" ON "PriceLvl" ("Code");
CREATE INDEX "PriceLvl.SuppCode" ON "PriceLvl" ("SuppCode", "Code");

CREATE TABLE "SubGroup" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "code" TEXT(255) COLLATE NOCASE,
  "name" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "SubGroup.UID" ON "SubGroup" ("UID");

CREATE TABLE "Salesman" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Code" TEXT(255) COLLATE NOCASE,
  "Name" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "Salesman.UID" ON "Salesman" ("UID");

CREATE TABLE "SerialNumbers" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "CustCode" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "PurchaseDate" DATETIME,
  "PurchaseInvoice" DOUBLE,
  "Reference" TEXT(255) COLLATE NOCASE,
  "SaleDate" DATETIME,
  "SaleInvoice" TEXT(255) COLLATE NOCASE,
  "SerialNumber" TEXT(255) COLLATE NOCASE,
  "SuppCode" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "SerialNumbers.UID" ON "SerialNumbers" ("UID");

CREATE TABLE "PartList" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "BarCode" TEXT(255) COLLATE NOCASE,
  "Brand" TEXT(255) COLLATE NOCASE,
  "Cost" DOUBLE,
  "CustCode" TEXT(255) COLLATE NOCASE,
  "CustomerName" TEXT(255) COLLATE NOCASE,
  "Date" DATETIME,
  "DelAd1" TEXT(255) COLLATE NOCASE,
  "DelAd2" TEXT(255) COLLATE NOCASE,
  "DelAd3" TEXT(255) COLLATE NOCASE,
  "Description" TEXT(255) COLLATE NOCASE,
  "Lne" LONG,
  "Nett" DOUBLE,
  "OrderNo" TEXT(255) COLLATE NOCASE,
  "Part" TEXT(255) COLLATE NOCASE,
  "PartListNo" TEXT(255) COLLATE NOCASE,
  "Price" DOUBLE,
  "Qty" DOUBLE,
  "Reference" TEXT(255) COLLATE NOCASE,
  "RefPrice" DOUBLE,
  "ReportCode" TEXT(255) COLLATE NOCASE,
  "SKU" TEXT(255) COLLATE NOCASE,
  "Supplier" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "PartList.UID" ON "PartList" ("UID");
CREATE INDEX "PartList.PRefLine" ON "PartList" ("PartListNo", "Reference", "Lne");

CREATE TABLE "Summary" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "cogsgenmtd" DOUBLE,
  "cogsmtd" DOUBLE,
  "custinvgenmtd" DOUBLE,
  "custinvmtd" DOUBLE,
  "customer30days" DOUBLE,
  "customer60days" DOUBLE,
  "customer90days" DOUBLE,
  "customercurrent" DOUBLE,
  "customerfuture" DOUBLE,
  "customeropenbalance" DOUBLE,
  "customeropenfwd" DOUBLE,
  "customertotal" DOUBLE,
  "custrecgenmtd" DOUBLE,
  "lastpostinguid" TEXT(255) COLLATE NOCASE,
  "month" LONG,
  "paymentsmtd" DOUBLE,
  "productopenbalance" DOUBLE,
  "producttotal" DOUBLE,
  "profitgenmtd" DOUBLE,
  "profitmtd" DOUBLE,
  "purchasesgenmtd" DOUBLE,
  "purchasesmtd" DOUBLE,
  "receiptsmtd" DOUBLE,
  "salesgenmtd" DOUBLE,
  "salesmtd" DOUBLE,
  "stocktakemtd" DOUBLE,
  "suppinvgenmtd" DOUBLE,
  "suppinvmtd" DOUBLE,
  "supplier30days" DOUBLE,
  "supplier60days" DOUBLE,
  "supplier90days" DOUBLE,
  "suppliercurrent" DOUBLE,
  "supplierfuture" DOUBLE,
  "supplieropenbalance" DOUBLE,
  "supplieropenfwd" DOUBLE,
  "suppliertotal" DOUBLE,
  "supppmtgenmtd" DOUBLE,
  "year" LONG
);
CREATE UNIQUE INDEX "Summary.UID" ON "Summary" ("UID");

CREATE TABLE "Brand" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "Code" TEXT(255) COLLATE NOCASE,
  "Name" TEXT(255) COLLATE NOCASE, -- DraleRex_Oscar.vb:89
  "DisplayOnline" BOOLEAN -- DraleRex_Oscar.vb:97
);
CREATE UNIQUE INDEX "Brand.UID" ON "Brand" ("UID");

CREATE TABLE "Category" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "SubCategory" TEXT(255) COLLATE NOCASE,
  "Category" TEXT(255) COLLATE NOCASE, -- DraleRex_Oscar.vb:283
  "PriceLvl01" TEXT(255) COLLATE NOCASE, -- DraleRex_Oscar.vb:300
  "PriceLvl02" TEXT(255) COLLATE NOCASE, -- DraleRex_Oscar.vb:302
  "PriceLvl03" TEXT(255) COLLATE NOCASE -- DraleRex_Oscar.vb:305
);
CREATE UNIQUE INDEX "Category.UID" ON "Category" ("UID");

CREATE TABLE "PpAdHoc" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "part" TEXT(255) COLLATE NOCASE,
  "YYear" TEXT(255) COLLATE NOCASE, -- ChartDetails.aspx.vb:80
  "SalAmt" DOUBLE, -- ChartDetails.aspx.vb:88
  "CurrBal" DOUBLE -- ChartDetails.aspx.vb:92
);
CREATE UNIQUE INDEX "PpAdHoc.UID" ON "PpAdHoc" ("UID");

CREATE TABLE "Gledger" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "GLCode" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "Gledger.UID" ON "Gledger" ("UID");
CREATE INDEX "Gledger.GLCode" ON "Gledger" ("GLCode");

CREATE TABLE "GlTrn" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "ID" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "GlTrn.UID" ON "GlTrn" ("UID");
CREATE INDEX "GlTrn.ID" ON "GlTrn" ("ID");

CREATE TABLE "GlGrph" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "GLCode" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "GlGrph.UID" ON "GlGrph" ("UID");
CREATE INDEX "GlGrph.GLCode" ON "GlGrph" ("GLCode");

CREATE TABLE "GLType" (
  "UID" INTEGER PRIMARY KEY AUTOINCREMENT,
  "GLType" TEXT(255) COLLATE NOCASE
);
CREATE UNIQUE INDEX "GLType.UID" ON "GLType" ("UID");
CREATE INDEX "GLType.GLType" ON "GLType" ("GLType");
