-- Progress.mdb
-- Import progress (application folder\Progress.mdb), UpdateProgress/DisplayProgress (WebService1).
CREATE TABLE "Status" (
  "ProgressCount" LONG DEFAULT 0,
  "TaskID" TEXT(20) COLLATE NOCASE
);
CREATE INDEX "Status.TaskID" ON "Status"("TaskID");
