-- Queue tables for the tests: one with statements that the server refuses, one without
-- RequestParameters, and one whose first captured parameter differs from the Parameters table.
CREATE TABLE FailQueue (QueryID int IDENTITY(1,1) PRIMARY KEY, TextData nvarchar(max) NULL, RequestParameters nvarchar(max) NULL)
GO
INSERT INTO FailQueue (TextData, RequestParameters) VALUES (N'SELECT FROM [Adventure Works]', N''), (N'', N''), (N'', N''), (N'', N'')
GO
CREATE TABLE NoParams (QueryID int IDENTITY(1,1) PRIMARY KEY, TextData nvarchar(max) NULL)
GO
CREATE TABLE ParamQueue (QueryID int IDENTITY(1,1) PRIMARY KEY, TextData nvarchar(max) NULL, RequestParameters nvarchar(max) NULL)
GO
INSERT INTO ParamQueue (TextData, RequestParameters) VALUES
 (N'SELECT FROM [Adventure Works] WHERE STRTOMEMBER(@Year)', N'<Parameters xmlns="urn:schemas-microsoft-com:xml-analysis"><Parameter><Name>Year</Name><Value>[Date].[Calendar Year].&amp;[2005]</Value></Parameter></Parameters>'),
 (N'SELECT FROM [Adventure Works] WHERE STRTOMEMBER(@Year)', N'<Parameters xmlns="urn:schemas-microsoft-com:xml-analysis"><Parameter><Name>Year</Name><Value>[Date].[Calendar Year].&amp;[2008]</Value></Parameter></Parameters>')
GO
