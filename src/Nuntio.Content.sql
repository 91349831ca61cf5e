-- Schema of the module for MariaDB: its content and change-log tables and the stored
-- procedures that ContentController calls. It can be run again on an existing database.

CREATE TABLE IF NOT EXISTS Nuntio_Content (
    ContentId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ModuleId INT NOT NULL,
    Locale VARCHAR(20) NOT NULL,
    Content LONGTEXT NULL,
    Title VARCHAR(255) NULL,
    Role VARCHAR(100) NOT NULL,
    Priority INT NOT NULL DEFAULT 1,
    CreatedBy INT NOT NULL,
    CreatedDate DATETIME NOT NULL,
    IsPublished TINYINT(1) NOT NULL DEFAULT 0,
    IsFallback TINYINT(1) NOT NULL DEFAULT 0,
    Version INT NULL,
    KEY IX_Nuntio_Content_Module (ModuleId)
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE IF NOT EXISTS Nuntio_ContentLog (
    EntryId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    ContentId INT NOT NULL,
    ModuleId INT NOT NULL,
    CreatedDate DATETIME NOT NULL,
    CreatedBy INT NOT NULL,
    UserComment TEXT NULL,
    Comment VARCHAR(50) NOT NULL,
    KEY IX_Nuntio_ContentLog_Module (ModuleId)
) DEFAULT CHARSET = utf8mb4;

DELIMITER //

DROP PROCEDURE IF EXISTS Nuntio_Content_List //
CREATE PROCEDURE Nuntio_Content_List(IN p_ModuleId INT)
BEGIN
    SELECT * FROM Nuntio_Content WHERE ModuleId = p_ModuleId ORDER BY Priority, Role, Locale, Version, ContentId;
END //

DROP PROCEDURE IF EXISTS Nuntio_Content_Add //
CREATE PROCEDURE Nuntio_Content_Add(IN p_ModuleId INT, IN p_Locale VARCHAR(20), IN p_Content LONGTEXT, IN p_Title VARCHAR(255),
    IN p_Role VARCHAR(100), IN p_Priority INT, IN p_CreatedBy INT, IN p_CreatedDate DATETIME, IN p_IsPublished TINYINT(1),
    IN p_IsFallback TINYINT(1), IN p_Version INT)
BEGIN
    INSERT INTO Nuntio_Content (ModuleId, Locale, Content, Title, Role, Priority, CreatedBy, CreatedDate, IsPublished, IsFallback, Version)
    VALUES (p_ModuleId, p_Locale, p_Content, p_Title, p_Role, p_Priority, p_CreatedBy, p_CreatedDate, p_IsPublished, p_IsFallback, p_Version);
    SELECT LAST_INSERT_ID();
END //

DROP PROCEDURE IF EXISTS Nuntio_Content_Update //
CREATE PROCEDURE Nuntio_Content_Update(IN p_ContentId INT, IN p_ModuleId INT, IN p_Locale VARCHAR(20), IN p_Content LONGTEXT,
    IN p_Title VARCHAR(255), IN p_Role VARCHAR(100), IN p_Priority INT, IN p_CreatedBy INT, IN p_CreatedDate DATETIME,
    IN p_IsPublished TINYINT(1), IN p_IsFallback TINYINT(1), IN p_Version INT)
BEGIN
    UPDATE Nuntio_Content SET ModuleId = p_ModuleId, Locale = p_Locale, Content = p_Content, Title = p_Title, Role = p_Role,
        Priority = p_Priority, CreatedBy = p_CreatedBy, CreatedDate = p_CreatedDate, IsPublished = p_IsPublished,
        IsFallback = p_IsFallback, Version = p_Version
    WHERE ContentId = p_ContentId;
END //

DROP PROCEDURE IF EXISTS Nuntio_Content_Delete //
CREATE PROCEDURE Nuntio_Content_Delete(IN p_ContentId INT)
BEGIN
    DELETE FROM Nuntio_ContentLog WHERE ContentId = p_ContentId;
    DELETE FROM Nuntio_Content WHERE ContentId = p_ContentId;
END //

DROP PROCEDURE IF EXISTS Nuntio_Content_UpdatePriority //
CREATE PROCEDURE Nuntio_Content_UpdatePriority(IN p_ContentId INT, IN p_Priority INT)
BEGIN
    UPDATE Nuntio_Content SET Priority = p_Priority WHERE ContentId = p_ContentId;
END //

DROP PROCEDURE IF EXISTS Nuntio_Content_GetHighestPriority //
CREATE PROCEDURE Nuntio_Content_GetHighestPriority(IN p_ModuleId INT)
BEGIN
    SELECT COALESCE(MAX(Priority), 0) FROM Nuntio_Content WHERE ModuleId = p_ModuleId;
END //

-- Adds Version where it is missing and numbers the rows without one, per module, locale and
-- role, in the order they were added.
DROP PROCEDURE IF EXISTS Nuntio_Content_UpgradeDatabase //
CREATE PROCEDURE Nuntio_Content_UpgradeDatabase()
BEGIN
    ALTER TABLE Nuntio_Content ADD COLUMN IF NOT EXISTS Version INT NULL;
    UPDATE Nuntio_Content c
    JOIN (SELECT ContentId, ROW_NUMBER() OVER (PARTITION BY ModuleId, Locale, Role ORDER BY ContentId) AS n
          FROM Nuntio_Content) v ON v.ContentId = c.ContentId
    SET c.Version = v.n
    WHERE c.Version IS NULL;
END //

DROP PROCEDURE IF EXISTS Nuntio_ContentLog_Add //
CREATE PROCEDURE Nuntio_ContentLog_Add(IN p_ContentId INT, IN p_ModuleId INT, IN p_CreatedDate DATETIME, IN p_CreatedBy INT,
    IN p_UserComment TEXT, IN p_Comment VARCHAR(50))
BEGIN
    INSERT INTO Nuntio_ContentLog (ContentId, ModuleId, CreatedDate, CreatedBy, UserComment, Comment)
    VALUES (p_ContentId, p_ModuleId, p_CreatedDate, p_CreatedBy, p_UserComment, p_Comment);
    SELECT LAST_INSERT_ID();
END //

DROP PROCEDURE IF EXISTS Nuntio_ContentLog_List //
CREATE PROCEDURE Nuntio_ContentLog_List(IN p_ModuleId INT, IN p_Locale VARCHAR(20), IN p_Role VARCHAR(100))
BEGIN
    SELECT l.EntryId, l.ContentId, l.ModuleId, l.CreatedDate, l.CreatedBy, l.UserComment, l.Comment,
        c.Title, c.Content, c.Version, c.Locale
    FROM Nuntio_ContentLog l JOIN Nuntio_Content c ON c.ContentId = l.ContentId
    WHERE l.ModuleId = p_ModuleId AND c.Locale = p_Locale AND c.Role = p_Role
    ORDER BY l.CreatedDate DESC, l.EntryId DESC;
END //

DELIMITER ;
