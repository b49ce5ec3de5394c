-- The central DCSONLINE database: report AMC per licence key and device. Ships with no rows,
-- so every device is free (unpaid) until a row with a ReportAMCExpiry from today on is added.
CREATE TABLE tblReportAMC (
  id int PRIMARY KEY,
  cdkey nvarchar(50),
  deviceid nvarchar(100),
  ReportAMCExpiry datetime
)
GO
