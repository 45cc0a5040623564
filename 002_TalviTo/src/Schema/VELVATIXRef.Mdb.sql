-- VELVATIXRef.Mdb
-- Reference parts (DBLocation\VELVATIXRef.Mdb), read by GetProductRefStatus and filled by ImportProducts/ImportDTSProducts.
CREATE TABLE "Category" (
  "GroupCode" TEXT(20) COLLATE NOCASE,
  "SubCategoryName" TEXT(50) COLLATE NOCASE
);
CREATE INDEX "Category.GroupCode" ON "Category"("GroupCode");
CREATE TABLE "RefPart" (
  "BarCode" TEXT(20) COLLATE NOCASE,
  "Brand" TEXT(20) COLLATE NOCASE,
  "Category" TEXT(20) COLLATE NOCASE,
  "Cost" CURRENCY DEFAULT 0,
  "Desc" TEXT(50) COLLATE NOCASE,
  "MfgCode" TEXT(20) COLLATE NOCASE,
  "OEM" TEXT(20) COLLATE NOCASE,
  "PackSize" TEXT(20) COLLATE NOCASE,
  "Part" TEXT(20) COLLATE NOCASE,
  "PriceA" CURRENCY DEFAULT 0,
  "Status" TEXT(10) COLLATE NOCASE,
  "SubCategory" TEXT(50) COLLATE NOCASE
);
CREATE INDEX "RefPart.OEM" ON "RefPart"("OEM");
CREATE INDEX "RefPart.BarCode" ON "RefPart"("BarCode");
