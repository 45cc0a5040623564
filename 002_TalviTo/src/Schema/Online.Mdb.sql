-- Online.Mdb
-- Web orders (DBLocation\Online.Mdb), written by UpdateCustomerOrder (Online.9).
CREATE TABLE "Orders" (
  "CustCode" TEXT(10) COLLATE NOCASE,
  "Date" DATETIME,
  "Description" TEXT(120) COLLATE NOCASE,
  "Nett" CURRENCY DEFAULT 0,
  "Ord" DOUBLE DEFAULT 0,
  "OrderNo" TEXT(20) COLLATE NOCASE,
  "PackSlip" TEXT(20) COLLATE NOCASE,
  "Part" TEXT(20) COLLATE NOCASE,
  "Price" CURRENCY DEFAULT 0
);
