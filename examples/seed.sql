-- One channel for the example requests
INSERT INTO tbl_channel (Channel_Name, Channel_UserId, Channel_Pwd) VALUES ('BRANCH', 'branchuser', 'branchpwd');
GO
