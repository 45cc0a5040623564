-- Pricing.mdb
-- Trade price list read through OleDb by GetSCAPartsDX (Online.12).
CREATE TABLE "Pricing" (
  "BarCode" TEXT(20) COLLATE NOCASE,
  "Brand" TEXT(20) COLLATE NOCASE,
  "Desc" TEXT(50) COLLATE NOCASE,
  "Part" TEXT(20) COLLATE NOCASE,
  "Price" CURRENCY DEFAULT 0,
  "RefPrice" CURRENCY DEFAULT 0,
  "SPCode" TEXT(20) COLLATE NOCASE,
  "Supplier" TEXT(50) COLLATE NOCASE
);
