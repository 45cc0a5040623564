-- PBZPost.Mdb
-- Empty template that VELVATIX.StorePostingData copies to VELVATIXPost.Mdb when that file is missing.
CREATE TABLE "PostData" (
  "UID" COUNTER,
  "PostingData" MEMO COLLATE NOCASE,
  "PostingDate" DATETIME,
  "TransactionType" TEXT(10) COLLATE NOCASE
);
CREATE INDEX "PostData.UID" ON "PostData"("UID");
