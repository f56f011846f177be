-- Test data: one channel, and a procedure for NewDal's three getDataTableBySP forms (output parameter included)
INSERT INTO tbl_channel (Channel_Name, Channel_UserId, Channel_Pwd) VALUES ('TESTCH', 'tester', 'secret');
GO
CREATE PROCEDURE UspTestEcho @Name NVARCHAR(100) = 'none', @Number INT = 0, @Total INT = NULL OUTPUT
AS
SELECT @Name AS Name, @Number AS Number;
SET @Total = @Number + 1;
GO
