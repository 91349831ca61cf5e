-- Stand-in for the CMS host's own tables and data: roles, users, module settings, user
-- profiles and the portal's file store. It can be run again on an existing database.

CREATE TABLE IF NOT EXISTS Roles (
    RoleId INT NOT NULL PRIMARY KEY,
    PortalId INT NOT NULL,
    RoleName VARCHAR(100) NOT NULL
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE IF NOT EXISTS Users (
    UserId INT NOT NULL PRIMARY KEY,
    PortalId INT NOT NULL,
    Username VARCHAR(100) NOT NULL,
    DisplayName VARCHAR(100) NOT NULL,
    FirstName VARCHAR(50) NOT NULL,
    LastName VARCHAR(50) NOT NULL,
    Email VARCHAR(100) NOT NULL,
    TimeZone INT NOT NULL DEFAULT 0
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE IF NOT EXISTS UserRoles (
    UserId INT NOT NULL,
    RoleId INT NOT NULL,
    PRIMARY KEY (UserId, RoleId)
);

CREATE TABLE IF NOT EXISTS ModuleSettings (
    ModuleId INT NOT NULL,
    SettingName VARCHAR(100) NOT NULL,
    SettingValue TEXT NULL,
    PRIMARY KEY (ModuleId, SettingName)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE IF NOT EXISTS Profile (
    UserId INT NOT NULL,
    NamingContainer VARCHAR(100) NOT NULL,
    SettingKey VARCHAR(100) NOT NULL,
    SettingValue TEXT NULL,
    PRIMARY KEY (UserId, NamingContainer, SettingKey)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE IF NOT EXISTS Files (
    FileId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    PortalId INT NOT NULL,
    Folder VARCHAR(255) NOT NULL,
    FileName VARCHAR(255) NOT NULL,
    UNIQUE KEY UX_Files (PortalId, Folder, FileName)
) DEFAULT CHARSET = utf8mb4;

INSERT IGNORE INTO Roles (RoleId, PortalId, RoleName) VALUES
    (0, 0, 'Administrators'), (1, 0, 'Registered Users'), (2, 0, 'Subscribers');

INSERT IGNORE INTO Users (UserId, PortalId, Username, DisplayName, FirstName, LastName, Email, TimeZone) VALUES
    (1, 0, 'admin', 'Administrator Account', 'Administrator', 'Account', 'admin@example.com', 60),
    (2, 0, 'member', 'Mia Member', 'Mia', 'Member', 'mia@example.com', 60);

INSERT IGNORE INTO UserRoles (UserId, RoleId) VALUES (1, 0), (1, 1), (2, 1), (2, 2);

INSERT IGNORE INTO ModuleSettings (ModuleId, SettingName, SettingValue) VALUES
    (2, 'PNC_CONTENT_USEABSOLUTEPATHS', 'true');

INSERT IGNORE INTO Profile (UserId, NamingContainer, SettingKey, SettingValue) VALUES
    (1, 'NC_SETTINGS', 'SHOW_ALL_LOCALES', 'FALSE');
