-- Schema and seed of the travel administration database (T-SQL, SQL Server or the stand-in in stubs/).
CREATE TABLE [dbo].[Users] (
    [UserID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserName] nvarchar(50) NOT NULL,
    [Password] nvarchar(50) NOT NULL,
    [FullName] nvarchar(100) NULL,
    [UserLevel] int NOT NULL
);
CREATE TABLE [dbo].[UserLevelPermissions] (
    [UserLevelID] int NOT NULL,
    [TableName] nvarchar(255) NOT NULL,
    [Permission] int NOT NULL,
    PRIMARY KEY ([UserLevelID], [TableName])
);
CREATE TABLE [dbo].[Company] (
    [CompanyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name_Unused] nvarchar(255) NOT NULL
);
CREATE TABLE [dbo].[Country] (
    [CountryID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name_Unused] nvarchar(255) NOT NULL,
    [IsActiveWebsite] bit NOT NULL
);
CREATE TABLE [dbo].[City] (
    [CityID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CountryID] int NOT NULL,
    [Name_Unused] nvarchar(255) NOT NULL
);
CREATE TABLE [dbo].[CompanyBranch] (
    [BranchID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyID] int NOT NULL,
    [CompanyCountryID] int NULL,
    [CountryID] int NOT NULL,
    [CityID] int NOT NULL,
    [Name_Unused] nvarchar(255) NOT NULL,
    [Email] nvarchar(255) NULL,
    [Tele] nvarchar(50) NULL,
    [Fax] nvarchar(50) NULL,
    [WorkingHours] nvarchar(255) NULL,
    [GoogleMap] nvarchar(1000) NULL,
    [Show] bit NOT NULL,
    [Sort] int NULL,
    [UserID_Add] int NULL,
    [Date_Add] datetime NULL,
    [UserID_Edit] int NULL,
    [Date_Edit] datetime NULL
);
CREATE TABLE [dbo].[CompanyBranchDictionary] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BranchID] int NOT NULL,
    [LanguageID] int NOT NULL,
    [Name] nvarchar(255) NOT NULL
);
CREATE TABLE [dbo].[CompanyBranchContactDictionary] (
    [ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BranchID] int NOT NULL,
    [LanguageID] int NOT NULL,
    [ContactName] nvarchar(255) NOT NULL
);
CREATE TABLE [dbo].[Client] (
    [ClientID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyID] int NULL,
    [RegisteredFromApplicationID] int NULL,
    [ClientName] nvarchar(255) NOT NULL,
    [ClientCityID] int NULL,
    [ClientMail] nvarchar(255) NULL,
    [RegisterDate] datetime NULL,
    [UserID] int NULL
);

-- UserLevel -1 is the administrator. Permission bits: 1 add, 2 delete, 4 edit, 8 list.
INSERT INTO [dbo].[Users] ([UserName], [Password], [FullName], [UserLevel]) VALUES ('admin', 'admin123', 'Site Administrator', -1);
INSERT INTO [dbo].[Users] ([UserName], [Password], [FullName], [UserLevel]) VALUES ('agent', 'agent123', 'Travel Agent', 1);
INSERT INTO [dbo].[UserLevelPermissions] ([UserLevelID], [TableName], [Permission]) VALUES (1, 'CompanyBranch', 8);
INSERT INTO [dbo].[UserLevelPermissions] ([UserLevelID], [TableName], [Permission]) VALUES (1, 'Client', 9);
INSERT INTO [dbo].[Company] ([Name_Unused]) VALUES ('Nile Voyages');
INSERT INTO [dbo].[Company] ([Name_Unused]) VALUES ('Atlas Tours');
INSERT INTO [dbo].[Company] ([Name_Unused]) VALUES ('Blue Horizon Travel');
INSERT INTO [dbo].[Country] ([Name_Unused], [IsActiveWebsite]) VALUES ('Egypt', 1);
INSERT INTO [dbo].[Country] ([Name_Unused], [IsActiveWebsite]) VALUES ('Jordan', 1);
INSERT INTO [dbo].[Country] ([Name_Unused], [IsActiveWebsite]) VALUES ('Atlantis', 0);
INSERT INTO [dbo].[City] ([CountryID], [Name_Unused]) VALUES (1, 'Cairo');
INSERT INTO [dbo].[City] ([CountryID], [Name_Unused]) VALUES (1, 'Alexandria');
INSERT INTO [dbo].[City] ([CountryID], [Name_Unused]) VALUES (2, 'Amman');
INSERT INTO [dbo].[City] ([CountryID], [Name_Unused]) VALUES (2, 'Aqaba');
INSERT INTO [dbo].[City] ([CountryID], [Name_Unused]) VALUES (3, 'Poseidonia');
INSERT INTO [dbo].[CompanyBranch] ([CompanyID], [CompanyCountryID], [CountryID], [CityID], [Name_Unused], [Email], [Tele], [Fax], [WorkingHours], [GoogleMap], [Show], [Sort], [UserID_Add], [Date_Add]) VALUES (1, 1, 1, 1, 'Cairo Downtown', 'cairo@nile.example', '+20 2 555 0101', '+20 2 555 0102', '9:00-17:00', '', 1, 1, 1, '2024-03-01T10:00:00');
INSERT INTO [dbo].[Client] ([CompanyID], [RegisteredFromApplicationID], [ClientName], [ClientCityID], [ClientMail], [RegisterDate], [UserID]) VALUES (1, 1, 'Omar Haddad', 1, 'omar@example.com', '2024-05-02T09:30:00', 1);
INSERT INTO [dbo].[Client] ([CompanyID], [RegisteredFromApplicationID], [ClientName], [ClientCityID], [ClientMail], [RegisterDate], [UserID]) VALUES (2, 2, 'Lina Nassar', 3, 'lina@example.com', '2024-06-11T14:00:00', 1);
INSERT INTO [dbo].[Client] ([CompanyID], [RegisteredFromApplicationID], [ClientName], [ClientCityID], [ClientMail], [RegisterDate], [UserID]) VALUES (1, 1, 'Karim Saleh', 2, 'karim@example.com', '2024-07-20T08:15:00', 2);
INSERT INTO [dbo].[Client] ([CompanyID], [RegisteredFromApplicationID], [ClientName], [ClientCityID], [ClientMail], [RegisterDate], [UserID]) VALUES (3, 2, 'Sara Mansour', 4, 'sara@example.com', '2024-08-05T16:45:00', 2);
