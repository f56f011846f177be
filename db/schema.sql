-- Integration database: channels, request staging and the XML of every request, reply and poll.
CREATE TABLE tbl_channel (
    Channel_ID INT IDENTITY(1,1) PRIMARY KEY,
    Channel_Name NVARCHAR(100) NOT NULL,
    Channel_UserId NVARCHAR(100) NOT NULL,
    Channel_Pwd NVARCHAR(100) NOT NULL
)
GO
CREATE TABLE tbl_xml_data_staging (
    Request_ID INT IDENTITY(1,1) PRIMARY KEY,
    Integration_Type INT NOT NULL,
    Interface_Name NVARCHAR(100),
    Request_Status INT NOT NULL,
    Request_PickTime DATETIME,
    Request_CreatedFrom NVARCHAR(100),
    Request_CreatedBy NVARCHAR(100),
    Request_ProcessTime DATETIME,
    Request_CompleteTime DATETIME
)
GO
-- Request_XML_Type: 0 request, 1 reply, 2 queued reply, 3 poll request, 4 poll reply
CREATE TABLE tbl_xml_data (
    Request_ID INT NOT NULL,
    Request_XML_Type INT NOT NULL,
    Request_XML NVARCHAR(MAX)
)
GO
CREATE PROCEDURE USPChannelExists @ChannelName NVARCHAR(100)
AS
SELECT COUNT(*) FROM tbl_channel WHERE Channel_Name = @ChannelName;
GO
CREATE PROCEDURE USPChannelLogin @ChannelName NVARCHAR(100), @ChannelUserId NVARCHAR(100), @ChannelPwd NVARCHAR(100)
AS
SELECT COUNT(*) FROM tbl_channel WHERE Channel_Name = @ChannelName AND Channel_UserId = @ChannelUserId AND Channel_Pwd = @ChannelPwd;
GO
CREATE PROCEDURE UspCreateRequest @Integration_Type INT, @Interface_Name NVARCHAR(100), @Request_Status INT, @Request_PickTime DATETIME,
    @Request_CreatedFrom NVARCHAR(100), @Request_CreatedBy NVARCHAR(100), @Request_XML_Type INT, @Request_XML NVARCHAR(MAX)
AS
DECLARE @Request_ID INT;
INSERT INTO tbl_xml_data_staging (Integration_Type, Interface_Name, Request_Status, Request_PickTime, Request_CreatedFrom, Request_CreatedBy)
    VALUES (@Integration_Type, @Interface_Name, @Request_Status, @Request_PickTime, @Request_CreatedFrom, @Request_CreatedBy);
SET @Request_ID = SCOPE_IDENTITY();
INSERT INTO tbl_xml_data (Request_ID, Request_XML_Type, Request_XML) VALUES (@Request_ID, @Request_XML_Type, @Request_XML);
SELECT @Request_ID AS Request_ID;
GO
CREATE PROCEDURE UspGetXMLDataByRequestID @Request_ID INT, @Integration_Type INT, @Request_XML_Type INT
AS
SELECT d.Request_XML FROM tbl_xml_data d INNER JOIN tbl_xml_data_staging s ON s.Request_ID = d.Request_ID
    WHERE d.Request_ID = @Request_ID AND s.Integration_Type = @Integration_Type AND d.Request_XML_Type = @Request_XML_Type;
GO
CREATE PROCEDURE UspSaveRequestResponseXML @Request_ID INT, @Request_XML_Type INT, @Request_XML NVARCHAR(MAX)
AS
INSERT INTO tbl_xml_data (Request_ID, Request_XML_Type, Request_XML) VALUES (@Request_ID, @Request_XML_Type, @Request_XML);
GO
CREATE PROCEDURE UspUpdateRequestStatusByReqId @Request_ID INT, @Request_Status INT, @ColumnName NVARCHAR(50)
AS
UPDATE tbl_xml_data_staging SET Request_Status = @Request_Status,
    Request_ProcessTime = CASE WHEN @ColumnName = 'Request_ProcessTime' THEN GETDATE() ELSE Request_ProcessTime END,
    Request_CompleteTime = CASE WHEN @ColumnName = 'Request_CompleteTime' THEN GETDATE() ELSE Request_CompleteTime END
    WHERE Request_ID = @Request_ID;
GO
