-- velvatix.sdf
-- SQL Server Compact reference parts (App_Data\velvatix.sdf or DBLocation\velvatix.sdf), GetRefPartsSQLDX (Online.12).
CREATE TABLE "RefPart" (
  "BarCode" TEXT(20) COLLATE NOCASE,
  "Brand" TEXT(20) COLLATE NOCASE,
  "CompressedPart" TEXT(20) COLLATE NOCASE,
  "Cost" CURRENCY DEFAULT 0,
  "Desc" TEXT(50) COLLATE NOCASE,
  "MfgCode" TEXT(20) COLLATE NOCASE,
  "OEM" TEXT(20) COLLATE NOCASE,
  "PackSize" TEXT(20) COLLATE NOCASE,
  "Part" TEXT(20) COLLATE NOCASE,
  "PriceA" CURRENCY DEFAULT 0,
  "PriceB" CURRENCY DEFAULT 0,
  "PriceC" CURRENCY DEFAULT 0,
  "PriceD" CURRENCY DEFAULT 0,
  "Status" TEXT(10) COLLATE NOCASE
);
