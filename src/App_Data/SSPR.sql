-- SSPR database for MariaDB / MySQL: tables behind the entity sets of Database1Entities (Database1.csdl/ssdl/msl),
-- the QView view, the udp* procedures that the model imports, and the seed rows.
-- Load it into an empty database (scripts/db-start.sh does): mariadb <database> < SSPR.sql
-- Procedures take their values as parameters only. Inside a procedure a parameter hides a column of the same name,
-- so every column below is written with its table alias where a parameter shares its name.
-- Status values returned by the procedures: 0 = OK, 1 = the user, question or domain was not found.

SET NAMES utf8mb4;

DROP VIEW IF EXISTS QView;
DROP TABLE IF EXISTS UserActivity;
DROP TABLE IF EXISTS Questions;
DROP TABLE IF EXISTS Users;
DROP TABLE IF EXISTS DomainAliases;
DROP TABLE IF EXISTS Domains;
DROP TABLE IF EXISTS CannedQuestions;
DROP TABLE IF EXISTS Config;
DROP TABLE IF EXISTS EmailSettings;

-- Settings, one row per ConfigIDs.ConfigID (ID = the enum value); BValue holds the value as DType says.
CREATE TABLE Config (
    ID           INT           NOT NULL,
    Setting      VARCHAR(128)  NOT NULL,
    BValue       BLOB          NULL,
    DType        VARCHAR(16)   NOT NULL,
    Description  VARCHAR(1024) NULL,
    DisplayOrder INT           NOT NULL DEFAULT 0,
    ModifyTime   DATETIME      NOT NULL,
    CreateTime   DATETIME      NOT NULL,
    PRIMARY KEY (ID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Directory domains the site serves; BData holds the connection data of the Domain class's NotMapped fields.
CREATE TABLE Domains (
    ID           INT           NOT NULL AUTO_INCREMENT,
    DomainName   VARCHAR(256)  NOT NULL,
    DisplayOrder INT           NOT NULL DEFAULT 0,
    ModifyTime   DATETIME      NOT NULL,
    CreateTime   DATETIME      NOT NULL,
    Disabled     TINYINT(1)    NOT NULL DEFAULT 0,
    BData        BLOB          NULL,
    PRIMARY KEY (ID),
    UNIQUE KEY UX_Domains_DomainName (DomainName)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Other names a domain is known by (the AliasNam of the procedures may be either).
CREATE TABLE DomainAliases (
    ID           INT           NOT NULL AUTO_INCREMENT,
    Disabled     TINYINT(1)    NOT NULL DEFAULT 0,
    DisplayOrder INT           NOT NULL DEFAULT 0,
    `Alias`      VARCHAR(256)  NOT NULL,
    DomainID     INT           NOT NULL,
    CreateTime   DATETIME      NOT NULL,
    ModifyTime   DATETIME      NOT NULL,
    PRIMARY KEY (ID),
    UNIQUE KEY UX_DomainAliases_Alias (`Alias`),
    CONSTRAINT FK_DomainAliases_Domains FOREIGN KEY (DomainID) REFERENCES Domains (ID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE Users (
    ID               INT           NOT NULL AUTO_INCREMENT,
    DomainID         INT           NOT NULL,
    UserName         VARCHAR(256)  NOT NULL,
    Email            VARCHAR(320)  NULL,
    EmailAddl        VARCHAR(1024) NULL,
    Disabled         TINYINT(1)    NOT NULL DEFAULT 0,
    ModifyTime       DATETIME      NOT NULL,
    CreateTime       DATETIME      NOT NULL,
    LockoutTimeReset DATETIME      NULL,
    LockoutTimeSetup DATETIME      NULL,
    PRIMARY KEY (ID),
    UNIQUE KEY UX_Users_Domain_Name (DomainID, UserName),
    CONSTRAINT FK_Users_Domains FOREIGN KEY (DomainID) REFERENCES Domains (ID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE CannedQuestions (
    ID           INT           NOT NULL AUTO_INCREMENT,
    Question     VARCHAR(256)  NOT NULL,
    Disabled     TINYINT(1)    NOT NULL DEFAULT 0,
    DisplayOrder INT           NOT NULL DEFAULT 0,
    UsedCount    INT           NOT NULL DEFAULT 0,
    ModQuest     DATETIME      NOT NULL,
    ModDisab     DATETIME      NOT NULL,
    ModDispOrd   DATETIME      NOT NULL,
    ModUsed      DATETIME      NOT NULL,
    CreateTime   DATETIME      NOT NULL,
    DeleteTime   DATETIME      NULL,
    PRIMARY KEY (ID)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- A user's enrolled questions; BData is the encrypted record (canned question id, question, answer MD5, hint).
CREATE TABLE Questions (
    ID         INT          NOT NULL AUTO_INCREMENT,
    UserID     INT          NOT NULL,
    BData      BLOB         NULL,
    IpAddr     VARCHAR(45)  NULL,
    CreateTime DATETIME     NOT NULL,
    ModifyTime DATETIME     NOT NULL,
    PRIMARY KEY (ID),
    KEY IX_Questions_UserID (UserID),
    CONSTRAINT FK_Questions_Users FOREIGN KEY (UserID) REFERENCES Users (ID) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- What each user did and when (Code 100 user fetched, 200 question shown, 201 right answer, 202 wrong answer, ...).
CREATE TABLE UserActivity (
    ID         BIGINT       NOT NULL AUTO_INCREMENT,
    UserID     INT          NOT NULL,
    Code       INT          NOT NULL,
    AccessTime DATETIME     NOT NULL,
    Refnum     INT          NULL,
    IpAddr     VARCHAR(45)  NULL,
    PRIMARY KEY (ID),
    KEY IX_UserActivity_User_Time (UserID, AccessTime),
    CONSTRAINT FK_UserActivity_Users FOREIGN KEY (UserID) REFERENCES Users (ID) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- Rows of udpGetEmailSettings, returned in ID order (see Gbl.GetSettingsEmails).
CREATE TABLE EmailSettings (
    ID    INT           NOT NULL AUTO_INCREMENT,
    Name  VARCHAR(256)  NOT NULL,
    Value TEXT          NULL,
    PRIMARY KEY (ID),
    UNIQUE KEY UX_EmailSettings_Name (Name)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE VIEW QView AS
    SELECT u.ID AS UID, d.DomainName AS DNam, u.UserName AS UNam, q.ID AS QID, q.BData AS BData
    FROM Questions q
    JOIN Users u ON u.ID = q.UserID
    JOIN Domains d ON d.ID = u.DomainID;

DROP PROCEDURE IF EXISTS spUserGetOrAdd;
DROP PROCEDURE IF EXISTS udpUserIDGetOrAdd;
DROP PROCEDURE IF EXISTS udpUserIDGetOrAddNoEmail;
DROP PROCEDURE IF EXISTS udpUserIDGetOrAddNoAddlEmail;
DROP PROCEDURE IF EXISTS udpUserIDGet;
DROP PROCEDURE IF EXISTS udpUserGetByID;
DROP PROCEDURE IF EXISTS udpUserIDUpdateName;
DROP PROCEDURE IF EXISTS udpUpdateADEMail;
DROP PROCEDURE IF EXISTS udpUserADEMailUpdate;
DROP PROCEDURE IF EXISTS udpUserEmailAddlUpdate;
DROP PROCEDURE IF EXISTS udpUserActivity;
DROP PROCEDURE IF EXISTS udpUserActivitySince;
DROP PROCEDURE IF EXISTS udpUserLockoutReset;
DROP PROCEDURE IF EXISTS udpUserLockoutSetup;
DROP PROCEDURE IF EXISTS udpQUpsert;
DROP PROCEDURE IF EXISTS udpCQUsageUpdate;
DROP PROCEDURE IF EXISTS udpQDelete;
DROP PROCEDURE IF EXISTS udpGetEmailSettings;

DELIMITER //

-- Shared body of the three udpUserIDGetOrAdd* procedures: finds the user by name in the enabled domain that
-- AliasNam names (Domains.DomainName or DomainAliases.Alias), adds the user when absent (with the e-mails given),
-- records activity Actnum when it is not NULL, and returns the one result row.
CREATE PROCEDURE spUserGetOrAdd(IN UserNam VARCHAR(256), IN AliasNam VARCHAR(256), IN EmailMain VARCHAR(320),
                                IN EmailAddl VARCHAR(1024), IN Actnum INT, IN Refnum INT, IN IpAddr VARCHAR(45))
BEGIN
    DECLARE v_DomID INT;
    DECLARE v_ID INT;
    DECLARE v_Sts INT DEFAULT 0;
    DECLARE v_New INT DEFAULT 0;

    SET v_DomID = COALESCE(
        (SELECT d.ID FROM Domains d WHERE d.Disabled = 0 AND d.DomainName = AliasNam LIMIT 1),
        (SELECT a.DomainID FROM DomainAliases a JOIN Domains d ON d.ID = a.DomainID
          WHERE a.Disabled = 0 AND d.Disabled = 0 AND a.`Alias` = AliasNam LIMIT 1));
    IF v_DomID IS NULL OR UserNam IS NULL OR UserNam = '' THEN
        SET v_Sts = 1;
        SET v_ID = 0;
    ELSE
        SET v_ID = (SELECT u.ID FROM Users u WHERE u.DomainID = v_DomID AND u.UserName = UserNam LIMIT 1);
        IF v_ID IS NULL THEN
            INSERT INTO Users (DomainID, UserName, Email, EmailAddl, Disabled, ModifyTime, CreateTime)
                VALUES (v_DomID, UserNam, EmailMain, EmailAddl, 0, NOW(), NOW());
            SET v_ID = LAST_INSERT_ID();
            SET v_New = 1;
        END IF;
        IF Actnum IS NOT NULL THEN
            INSERT INTO UserActivity (UserID, Code, AccessTime, Refnum, IpAddr) VALUES (v_ID, Actnum, NOW(), Refnum, IpAddr);
        END IF;
    END IF;

    SELECT v_ID AS RetID, v_DomID AS RetDomID, u.UserName AS RetUserName, u.Email AS RetEmailMain,
           u.EmailAddl AS RetEmailAddl, v_Sts AS RetStsValue, v_New AS RetNewFlag,
           u.LockoutTimeReset AS RetLockoutTimeReset, u.LockoutTimeSetup AS RetLockoutTimeSetup
    FROM (SELECT 1 AS one) x LEFT JOIN Users u ON u.ID = v_ID;
END //

CREATE PROCEDURE udpUserIDGetOrAdd(IN UserNam VARCHAR(256), IN AliasNam VARCHAR(256), IN EmailMain VARCHAR(320),
                                   IN EmailAddl VARCHAR(1024))
BEGIN
    CALL spUserGetOrAdd(UserNam, AliasNam, EmailMain, EmailAddl, NULL, NULL, NULL);
END //

-- Records activity 100 (user fetched) with Refnum and IpAddr, as the caller does itself when it finds the user cached.
CREATE PROCEDURE udpUserIDGetOrAddNoEmail(IN UserNam VARCHAR(256), IN AliasNam VARCHAR(256), IN Refnum INT,
                                          IN IpAddr VARCHAR(45))
BEGIN
    CALL spUserGetOrAdd(UserNam, AliasNam, NULL, NULL, 100, Refnum, IpAddr);
END //

CREATE PROCEDURE udpUserIDGetOrAddNoAddlEmail(IN UserNam VARCHAR(256), IN AliasNam VARCHAR(256),
                                              IN EmailMain VARCHAR(320), IN IpAddr VARCHAR(45), IN Refnum INT)
BEGIN
    CALL spUserGetOrAdd(UserNam, AliasNam, EmailMain, NULL, 100, Refnum, IpAddr);
END //

CREATE PROCEDURE udpUserIDGet(IN UserNam VARCHAR(256), IN AliasNam VARCHAR(256))
BEGIN
    DECLARE v_DomID INT;
    DECLARE v_ID INT;
    DECLARE v_Sts INT DEFAULT 0;

    SET v_DomID = COALESCE(
        (SELECT d.ID FROM Domains d WHERE d.Disabled = 0 AND d.DomainName = AliasNam LIMIT 1),
        (SELECT a.DomainID FROM DomainAliases a JOIN Domains d ON d.ID = a.DomainID
          WHERE a.Disabled = 0 AND d.Disabled = 0 AND a.`Alias` = AliasNam LIMIT 1));
    SET v_ID = (SELECT u.ID FROM Users u WHERE u.DomainID = v_DomID AND u.UserName = UserNam LIMIT 1);
    IF v_ID IS NULL THEN
        SET v_ID = 0;
        SET v_Sts = 1;
    END IF;

    SELECT v_ID AS RetID, v_Sts AS RetStsValue, u.EmailAddl AS RetEmailAddl,
           u.Email AS RetEmailMain, u.UserName AS RetUserName, v_DomID AS RetDomID,
           u.LockoutTimeReset AS RetLockoutTimerReset, u.LockoutTimeSetup AS RetLockoutTimeSetup
    FROM (SELECT 1 AS one) x LEFT JOIN Users u ON u.ID = v_ID;
END //

CREATE PROCEDURE udpUserGetByID(IN UID INT)
BEGIN
    DECLARE v_ID INT;
    DECLARE v_Sts INT DEFAULT 0;

    SET v_ID = (SELECT u.ID FROM Users u WHERE u.ID = UID);
    IF v_ID IS NULL THEN
        SET v_ID = 0;
        SET v_Sts = 1;
    END IF;

    SELECT v_ID AS RetID, v_Sts AS RetStsValue, u.EmailAddl AS RetEmailAddl,
           u.Email AS RetEmailMain, u.UserName AS RetUserName, u.DomainID AS RetDomID,
           u.LockoutTimeReset AS RetLockoutTimeReset, u.LockoutTimeSetup AS RetLockoutTimeSetup
    FROM (SELECT 1 AS one) x LEFT JOIN Users u ON u.ID = v_ID;
END //

-- Renames the user and sets the main (directory) e-mail when one is given.
CREATE PROCEDURE udpUserIDUpdateName(IN UID INT, IN UserNam VARCHAR(256), IN ADEMail VARCHAR(320))
BEGIN
    DECLARE v_Sts INT DEFAULT 1;

    IF EXISTS (SELECT 1 FROM Users u WHERE u.ID = UID) THEN
        UPDATE Users u SET u.UserName = UserNam, u.Email = COALESCE(ADEMail, u.Email), u.ModifyTime = NOW()
            WHERE u.ID = UID;
        SET v_Sts = 0;
    END IF;
    SELECT v_Sts AS RetStsValue;
END //

-- Sets Users.Email of the user named UserNam in domain DomID.
CREATE PROCEDURE udpUpdateADEMail(IN UserNam VARCHAR(256), IN DomID INT, IN ADEMail VARCHAR(320), IN IpAddr VARCHAR(45))
BEGIN
    DECLARE v_ID INT;
    DECLARE v_Sts INT DEFAULT 1;
    DECLARE v_Sts2 INT DEFAULT 0;

    SET v_ID = (SELECT u.ID FROM Users u WHERE u.DomainID = DomID AND u.UserName = UserNam LIMIT 1);
    IF v_ID IS NOT NULL THEN
        UPDATE Users u SET u.Email = ADEMail, u.ModifyTime = NOW() WHERE u.ID = v_ID;
        SET v_Sts = 0;
    ELSE
        SET v_ID = 0;
    END IF;
    SELECT v_ID AS RetID, u.EmailAddl AS RetEmailAddl, v_Sts AS RetStsValue, v_Sts2 AS RetStsValue2
    FROM (SELECT 1 AS one) x LEFT JOIN Users u ON u.ID = v_ID;
END //

-- Sets Users.Email of user UserID.
CREATE PROCEDURE udpUserADEMailUpdate(IN UserID INT, IN ADEMail VARCHAR(320), IN IpAddr VARCHAR(45))
BEGIN
    DECLARE v_ID INT;
    DECLARE v_Sts INT DEFAULT 1;
    DECLARE v_Sts2 INT DEFAULT 0;

    SET v_ID = (SELECT u.ID FROM Users u WHERE u.ID = UserID);
    IF v_ID IS NOT NULL THEN
        UPDATE Users u SET u.Email = ADEMail, u.ModifyTime = NOW() WHERE u.ID = v_ID;
        SET v_Sts = 0;
    ELSE
        SET v_ID = 0;
    END IF;
    SELECT v_ID AS RetID, v_Sts AS RetStsValue, v_Sts2 AS RetStsValue2;
END //

-- Replaces the additional e-mail when the stored one is still origEmailAddl (NULL and '' count as the same).
-- RetFound = the row was changed; RetStsValue 1 = no such user; RetStsValue2 1 = the stored value differed.
CREATE PROCEDURE udpUserEmailAddlUpdate(IN UID INT, IN origEmailAddl VARCHAR(1024), IN newEmailAddl VARCHAR(1024),
                                        IN IpAddr VARCHAR(45))
BEGIN
    DECLARE v_Cur VARCHAR(1024);
    DECLARE v_Found TINYINT(1) DEFAULT 0;
    DECLARE v_Sts INT DEFAULT 0;
    DECLARE v_Sts2 INT DEFAULT 0;

    IF NOT EXISTS (SELECT 1 FROM Users u WHERE u.ID = UID) THEN
        SET v_Sts = 1;
    ELSE
        SET v_Cur = (SELECT COALESCE(u.EmailAddl, '') FROM Users u WHERE u.ID = UID);
        IF v_Cur = COALESCE(origEmailAddl, '') THEN
            UPDATE Users u SET u.EmailAddl = newEmailAddl, u.ModifyTime = NOW() WHERE u.ID = UID;
            SET v_Found = 1;
        ELSE
            SET v_Sts2 = 1;
        END IF;
    END IF;
    SELECT v_Found AS RetFound, v_Sts AS RetStsValue, v_Sts2 AS RetStsValue2;
END //

CREATE PROCEDURE udpUserActivity(IN UserID INT, IN Actnum INT, IN Refnum INT, IN IPAddr VARCHAR(45))
BEGIN
    DECLARE v_Sts INT DEFAULT 1;
    DECLARE v_Sts2 INT DEFAULT 0;

    IF EXISTS (SELECT 1 FROM Users u WHERE u.ID = UserID) THEN
        INSERT INTO UserActivity (UserID, Code, AccessTime, Refnum, IpAddr) VALUES (UserID, Actnum, NOW(), Refnum, IPAddr);
        SET v_Sts = 0;
    END IF;
    SELECT v_Sts AS RetStsValue, v_Sts2 AS RetStsValue2;
END //

CREATE PROCEDURE udpUserActivitySince(IN UserID INT, IN TarDate DATETIME)
BEGIN
    SELECT a.UserID, a.Code, a.AccessTime, a.Refnum
    FROM UserActivity a
    WHERE a.UserID = UserID AND a.AccessTime >= TarDate
    ORDER BY a.AccessTime, a.ID;
END //

CREATE PROCEDURE udpUserLockoutReset(IN UserID INT, IN LockoutTime DATETIME)
BEGIN
    DECLARE v_Sts INT DEFAULT 0;
    DECLARE v_Found TINYINT(1) DEFAULT 0;

    IF EXISTS (SELECT 1 FROM Users u WHERE u.ID = UserID) THEN
        UPDATE Users u SET u.LockoutTimeReset = LockoutTime, u.ModifyTime = NOW() WHERE u.ID = UserID;
        SET v_Found = 1;
    END IF;
    SELECT v_Sts AS RetStsValue, v_Found AS RetFound;
END //

CREATE PROCEDURE udpUserLockoutSetup(IN UserID INT, IN LockoutTime DATETIME)
BEGIN
    DECLARE v_Sts INT DEFAULT 0;
    DECLARE v_Found TINYINT(1) DEFAULT 0;

    IF EXISTS (SELECT 1 FROM Users u WHERE u.ID = UserID) THEN
        UPDATE Users u SET u.LockoutTimeSetup = LockoutTime, u.ModifyTime = NOW() WHERE u.ID = UserID;
        SET v_Found = 1;
    END IF;
    SELECT v_Sts AS RetStsValue, v_Found AS RetFound;
END //

-- QID 0 (or NULL) adds a question row for UserID and returns its new QID (retNewFlag 1); a QID above 0 replaces
-- that question's BData (retNewFlag 0). A missing user or question gives retNewFlag -1, status 1 and no row.
CREATE PROCEDURE udpQUpsert(IN QID INT, IN UserID INT, IN IpAddr VARCHAR(45), IN BData BLOB)
BEGIN
    DECLARE v_QID INT DEFAULT 0;
    DECLARE v_New INT DEFAULT -1;
    DECLARE v_Sts INT DEFAULT 1;
    DECLARE v_Rows INT DEFAULT 0;

    IF COALESCE(QID, 0) = 0 THEN
        IF EXISTS (SELECT 1 FROM Users u WHERE u.ID = UserID) THEN
            INSERT INTO Questions (UserID, BData, IpAddr, CreateTime, ModifyTime) VALUES (UserID, BData, IpAddr, NOW(), NOW());
            SET v_QID = LAST_INSERT_ID();
            SET v_New = 1;
            SET v_Sts = 0;
            SET v_Rows = 1;
        END IF;
    ELSEIF EXISTS (SELECT 1 FROM Questions q WHERE q.ID = QID AND q.UserID = UserID) THEN
        UPDATE Questions q SET q.BData = BData, q.IpAddr = IpAddr, q.ModifyTime = NOW() WHERE q.ID = QID;
        SET v_QID = QID;
        SET v_New = 0;
        SET v_Sts = 0;
        SET v_Rows = 1;
    END IF;
    SELECT v_QID AS retQID, v_New AS retNewFlag, v_Sts AS retStsValue1, v_Rows AS retRowsAffected;
END //

-- Adds IncVal to the usage count of canned question CQID; rowsAfftd = number of canned questions changed.
CREATE PROCEDURE udpCQUsageUpdate(IN CQID INT, IN IncVal INT, OUT rowsAfftd INT)
BEGIN
    SET rowsAfftd = (SELECT COUNT(*) FROM CannedQuestions c WHERE c.ID = CQID);
    UPDATE CannedQuestions c SET c.UsedCount = c.UsedCount + IncVal, c.ModUsed = NOW() WHERE c.ID = CQID;
END //

-- Deletes question QID of user UID and takes one off the usage count of its canned question CQID (when above 0).
-- rowsAfftd = questions deleted; RetStatus1 1 = no such question of that user; RetStatus2 1 = no such canned question.
CREATE PROCEDURE udpQDelete(IN QID INT, IN UID INT, IN CQID INT, IN IpAddr VARCHAR(45), OUT rowsAfftd INT)
BEGIN
    DECLARE v_Sts1 INT DEFAULT 1;
    DECLARE v_Sts2 INT DEFAULT 0;

    SET rowsAfftd = (SELECT COUNT(*) FROM Questions q WHERE q.ID = QID AND q.UserID = UID);
    IF rowsAfftd > 0 THEN
        DELETE q FROM Questions q WHERE q.ID = QID AND q.UserID = UID;
        SET v_Sts1 = 0;
        IF CQID > 0 THEN
            IF EXISTS (SELECT 1 FROM CannedQuestions c WHERE c.ID = CQID) THEN
                UPDATE CannedQuestions c SET c.UsedCount = GREATEST(c.UsedCount - 1, 0), c.ModUsed = NOW() WHERE c.ID = CQID;
            ELSE
                SET v_Sts2 = 1;
            END IF;
        END IF;
    END IF;
    SELECT v_Sts1 AS RetStatus1, v_Sts2 AS RetStatus2;
END //

CREATE PROCEDURE udpGetEmailSettings()
BEGIN
    SELECT e.Name, e.Value FROM EmailSettings e ORDER BY e.ID;
END //

DELIMITER ;

-- ---------------------------------------------------------------------------------------------------------------
-- Seed rows
-- ---------------------------------------------------------------------------------------------------------------
-- Config values are stored as ConfigIDs.CfgCvtStr reads them: DType "Int32"/"Int64" = little-endian binary integer,
-- "Boolean" = one byte (0 = False), "String" = UTF-8 text. spConfigSet takes the value as text and stores it so.
-- Config.ID is the ConfigIDs.ConfigID value. No licence data is stored here.
-- LicMPMD5 must be the MD5 of src/MasterPage.master as shipped (md5sum src/MasterPage.master, any case); when that
-- file changes this row must change with it, or the master page is renamed _corrupt- on its first request.
-- The Motd*Md5 / MP*Md5 rows are blank, so every page shows its own message panel and the built-in header and
-- footer images; a row holding the Base64 MD5 of the UTF-8 text of the page's Message_..._secured file shows that
-- file in the page's iframe instead.

DROP FUNCTION IF EXISTS fnInt32LE;
DROP PROCEDURE IF EXISTS spConfigSet;
DROP PROCEDURE IF EXISTS spDomainSet;

DELIMITER //

-- The 4 bytes of n, least significant first (as BitConverter.GetBytes(Int32) gives them).
CREATE FUNCTION fnInt32LE(n BIGINT) RETURNS VARBINARY(4) DETERMINISTIC NO SQL
    RETURN REVERSE(UNHEX(LPAD(HEX(n & 0xFFFFFFFF), 8, '0'))) //

-- Adds or replaces setting p_ID with p_Value (text) stored as p_DType says.
CREATE PROCEDURE spConfigSet(IN p_ID INT, IN p_Setting VARCHAR(128), IN p_DType VARCHAR(16), IN p_Value TEXT,
                             IN p_Description VARCHAR(1024))
BEGIN
    DECLARE v_B BLOB;

    CASE p_DType
        WHEN 'Int32' THEN SET v_B = fnInt32LE(CAST(p_Value AS SIGNED));
        WHEN 'Int64' THEN SET v_B = REVERSE(UNHEX(LPAD(HEX(CAST(p_Value AS SIGNED)), 16, '0')));
        WHEN 'Boolean' THEN SET v_B = UNHEX(IF(p_Value IN ('1', 'True', 'true'), '01', '00'));
        ELSE SET v_B = CAST(CONVERT(p_Value USING utf8mb4) AS BINARY);
    END CASE;
    INSERT INTO Config (ID, Setting, BValue, DType, Description, DisplayOrder, ModifyTime, CreateTime)
        VALUES (p_ID, p_Setting, v_B, p_DType, p_Description, p_ID, NOW(), NOW())
        ON DUPLICATE KEY UPDATE Setting = p_Setting, BValue = v_B, DType = p_DType, Description = p_Description,
                                ModifyTime = NOW();
END //

-- Adds domain p_Name with its connection data in Domains.BData (not encrypted), laid out as Gbl.dlDom names it:
-- eight Int32 little-endian slots (0 ContextType, 1 ContextOptions, 2-5 byte lengths of server, container,
-- user name and password, 6 port, 7 unused = 0) from byte 0, then from byte 32 the four texts in UTF-16LE
-- (Encoding.Unicode): server, container DN, user name, password.
CREATE PROCEDURE spDomainSet(IN p_Name VARCHAR(256), IN p_DisplayOrder INT, IN p_ContextType INT,
                             IN p_ContextOptions INT, IN p_Server VARCHAR(256), IN p_Port INT,
                             IN p_ContainerDN VARCHAR(256), IN p_Username VARCHAR(256), IN p_Password VARCHAR(256))
BEGIN
    DECLARE v_S BLOB DEFAULT CAST(CONVERT(p_Server USING utf16le) AS BINARY);
    DECLARE v_C BLOB DEFAULT CAST(CONVERT(p_ContainerDN USING utf16le) AS BINARY);
    DECLARE v_U BLOB DEFAULT CAST(CONVERT(p_Username USING utf16le) AS BINARY);
    DECLARE v_P BLOB DEFAULT CAST(CONVERT(p_Password USING utf16le) AS BINARY);
    DECLARE v_B BLOB;

    SET v_B = CONCAT(fnInt32LE(p_ContextType), fnInt32LE(p_ContextOptions), fnInt32LE(LENGTH(v_S)),
                     fnInt32LE(LENGTH(v_C)), fnInt32LE(LENGTH(v_U)), fnInt32LE(LENGTH(v_P)), fnInt32LE(p_Port),
                     fnInt32LE(0), v_S, v_C, v_U, v_P);
    INSERT INTO Domains (DomainName, DisplayOrder, ModifyTime, CreateTime, Disabled, BData)
        VALUES (p_Name, p_DisplayOrder, NOW(), NOW(), 0, v_B)
        ON DUPLICATE KEY UPDATE DisplayOrder = p_DisplayOrder, BData = v_B, Disabled = 0, ModifyTime = NOW();
END //

DELIMITER ;

CALL spConfigSet(1, 'LicUserWarnThreshold', 'Int32', '5', 'Remaining licensed users at or below which the administrators get a warning e-mail');
CALL spConfigSet(2, 'LicMPMD5', 'String', 'FAF5E6D89EE379FDF85B65B567C90BD6', 'MD5 (hex) of the shipped MasterPage.master; a different file is renamed _corrupt-');
CALL spConfigSet(3, 'LicMPMD5c', 'String', 'Version {0} - licensed to {1}', 'Licence line of the master page: {0} = version, {1} = licensee');
CALL spConfigSet(20, 'LkoutResetSQFail', 'Int32', '3', 'Reset: wrong answers per session before the session is locked out');
CALL spConfigSet(21, 'LkoutResetUnFail', 'Int32', '5', 'Reset: unknown user names per session / wrong answers per user in the window before lockout');
CALL spConfigSet(22, 'LkoutResetSessDuration', 'Int32', '15', 'Reset: session lockout, minutes');
CALL spConfigSet(23, 'LkoutResetUserDuration', 'Int32', '30', 'Reset: user lockout, minutes');
CALL spConfigSet(24, 'LkoutResetUserWindow', 'Int32', '30', 'Reset: window in which a user''s wrong answers are counted, minutes');
CALL spConfigSet(25, 'LkoutResetShowRemainThreshold', 'Int32', '2', 'Reset: show the tries left at or below this count');
CALL spConfigSet(26, 'LkoutResetSessShowUntil', 'Boolean', '1', 'Reset: show when the session lockout ends');
CALL spConfigSet(27, 'LkoutResetUserShowUntil', 'Boolean', '1', 'Reset: show when the user lockout ends');
CALL spConfigSet(28, 'LkoutSetupUnFail', 'Int32', '5', 'Setup: failed logins per session before lockout');
CALL spConfigSet(29, 'LkoutSetupSessDuration', 'Int32', '15', 'Setup: session lockout, minutes');
CALL spConfigSet(30, 'LkoutSetupUserDuration', 'Int32', '30', 'Setup: user lockout, minutes');
CALL spConfigSet(31, 'LkoutSetupSessWindow', 'Int32', '15', 'Window in which failures of a session are counted, minutes');
CALL spConfigSet(32, 'LkoutSetupShowRemainThreshold', 'Int32', '2', 'Setup: show the tries left at or below this count');
CALL spConfigSet(33, 'LkoutSetupSessShowUntil', 'Boolean', '1', 'Setup: show when the session lockout ends');
CALL spConfigSet(34, 'LkoutSetupUserShowUntil', 'Boolean', '1', 'Setup: show when the user lockout ends');
CALL spConfigSet(100, 'MotdAU', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(101, 'MotdAUMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(102, 'MotdAUHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(103, 'MotdAUScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(104, 'MotdEnrol', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(105, 'MotdEnrolMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(106, 'MotdEnrolHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(107, 'MotdEnrolScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(108, 'MotdHttps', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(109, 'MotdHttpsMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(110, 'MotdHttpsHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(111, 'MotdHttpsScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(112, 'MotdIS', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(113, 'MotdISMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(114, 'MotdISHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(115, 'MotdISScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(116, 'MotdLExc', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(117, 'MotdLExcMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(118, 'MotdLExcHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(119, 'MotdLExcScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(120, 'MotdLExp', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(121, 'MotdLExpMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(122, 'MotdLExpHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(123, 'MotdLExpScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(124, 'MotdLSR', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(125, 'MotdLSRMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(126, 'MotdLSRHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(127, 'MotdLSRScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(128, 'MotdLSS', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(129, 'MotdLSSMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(130, 'MotdLSSHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(131, 'MotdLSSScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(132, 'MotdLUR', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(133, 'MotdLURMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(134, 'MotdLURHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(135, 'MotdLURScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(136, 'MotdLUS', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(137, 'MotdLUSMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(138, 'MotdLUSHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(139, 'MotdLUSScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(140, 'MotdLogin1', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(141, 'MotdLogin1Md5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(142, 'MotdLogin1Height', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(143, 'MotdLogin1Scroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(144, 'MotdLogout', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(145, 'MotdLogoutMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(146, 'MotdLogoutHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(147, 'MotdLogoutScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(148, 'MotdNE', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(149, 'MotdNEMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(150, 'MotdNEHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(151, 'MotdNEScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(152, 'MotdNP', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(153, 'MotdNPMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(154, 'MotdNPHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(155, 'MotdNPScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(156, 'MotdPU', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(157, 'MotdPUMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(158, 'MotdPUHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(159, 'MotdPUScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(160, 'MotdReset', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(161, 'MotdResetMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(162, 'MotdResetHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(163, 'MotdResetScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(164, 'MotdResetExpiredMd5', 'String', '', 'Base64 MD5 of the session-expired message file text; blank = panel');
CALL spConfigSet(165, 'MotdResetExpiredHeight', 'Int32', '0', 'Height of the session-expired message iframe; 0 = as in the markup');
CALL spConfigSet(166, 'MotdResetExpiredScroll', 'String', 'auto', 'scrolling attribute of the session-expired message iframe');
CALL spConfigSet(167, 'MotdSQ', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(168, 'MotdSQMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(169, 'MotdSQHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(170, 'MotdSQScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(171, 'MotdTFQ', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(172, 'MotdTFQMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(173, 'MotdTFQHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(174, 'MotdTFQScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(175, 'MotdUA', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(176, 'MotdUAMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(177, 'MotdUAHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(178, 'MotdUAScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(179, 'MotdUD', 'String', '', 'Message file of the page (only its extension is used); blank = none');
CALL spConfigSet(180, 'MotdUDMd5', 'String', '', 'Base64 MD5 of the message file text; blank = show the page''s own panel');
CALL spConfigSet(181, 'MotdUDHeight', 'Int32', '0', 'Height of the message iframe in pixels; 0 = as in the markup');
CALL spConfigSet(182, 'MotdUDScroll', 'String', 'auto', 'scrolling attribute of the message iframe');
CALL spConfigSet(300, 'MPHdr', 'String', '', 'Master page header file (only its extension is used); blank = none');
CALL spConfigSet(301, 'MPHdrMd5', 'String', '', 'Base64 MD5 of that file''s text; blank = the built-in image');
CALL spConfigSet(302, 'MPHdrHeight', 'Int32', '0', 'Height of its iframe in pixels; 0 = as in the markup');
CALL spConfigSet(303, 'MPHdrScroll', 'String', 'no', 'scrolling attribute of its iframe');
CALL spConfigSet(304, 'MPFtr', 'String', '', 'Master page footer file (only its extension is used); blank = none');
CALL spConfigSet(305, 'MPFtrMd5', 'String', '', 'Base64 MD5 of that file''s text; blank = the built-in image');
CALL spConfigSet(306, 'MPFtrHeight', 'Int32', '0', 'Height of its iframe in pixels; 0 = as in the markup');
CALL spConfigSet(307, 'MPFtrScroll', 'String', 'no', 'scrolling attribute of its iframe');
CALL spConfigSet(400, 'EmailUserAlertCc', 'String', '', 'Cc of the alert e-mails to users');
CALL spConfigSet(401, 'EmailUserAlertBcc', 'String', '', 'Bcc of the alert e-mails to users');
CALL spConfigSet(402, 'SuppressLckOutAlert', 'Boolean', '0', 'Send no alert e-mail on a lockout');
CALL spConfigSet(403, 'SuppressLogin1Alert', 'Boolean', '0', 'Send no alert e-mail on a setup login');
CALL spConfigSet(404, 'SuppressQAccAlert', 'Boolean', '0', 'Send no alert e-mail when a question is shown');
CALL spConfigSet(405, 'SuppressQFailAlert', 'Boolean', '0', 'Send no alert e-mail on a wrong answer');
CALL spConfigSet(406, 'SuppressQPassAlert', 'Boolean', '0', 'Send no alert e-mail on a right answer');
CALL spConfigSet(407, 'EmailSepChrs', 'String', ',; ', 'Characters that separate e-mail addresses in a list');
CALL spConfigSet(408, 'EmailRegex', 'String', '', 'Pattern an e-mail address must match; blank = System.Net.Mail.MailAddress decides');
CALL spConfigSet(409, 'EmailSmtpHost', 'String', '127.0.0.1', 'SMTP server for e-mails the site sends itself');
CALL spConfigSet(410, 'EmailSmtpPort', 'Int32', '2525', 'Its port');
CALL spConfigSet(411, 'EmailSmtpSendOptions', 'Int32', '0', 'MailKit SecureSocketOptions: 0 None, 1 Auto, 2 SslOnConnect, 3 StartTls, 4 StartTlsWhenAvailable');
CALL spConfigSet(412, 'EmailSmtpFrom', 'String', 'sspr@ssprtest.local', 'Sender of those e-mails');
CALL spConfigSet(413, 'EmailSmtpUserName', 'String', '', 'SMTP user name; blank = no authentication');
CALL spConfigSet(414, 'EmailSmtpPassword', 'String', '', 'SMTP password');
CALL spConfigSet(500, 'L4SmtpTo', 'String', 'sspr-admin@ssprtest.local', 'Administrators: log e-mails and administrator warnings');
CALL spConfigSet(501, 'L4SmtpCC', 'String', '', 'Cc of the log e-mails');
CALL spConfigSet(502, 'L4SmtpBcc', 'String', '', 'Bcc of the log e-mails');
CALL spConfigSet(503, 'L4DatePattern', 'String', '.yyyy-MM-dd', 'log4net rolling file date pattern');
CALL spConfigSet(504, 'L4File', 'String', 'App_Data/Logs/SSPR.log', 'log4net log file');
CALL spConfigSet(505, 'L4MaxFileSize', 'Int64', '10485760', 'log4net largest log file, bytes');
CALL spConfigSet(506, 'L4MaxSizeRollBackups', 'Int32', '10', 'log4net rolled files kept');
CALL spConfigSet(507, 'L4RollingFileThresholdWeb', 'String', 'Info', 'log4net level of the log file');
CALL spConfigSet(508, 'L4SmtpAuthentication', 'String', 'None', 'log4net SMTP authentication: None, Basic or NTLM');
CALL spConfigSet(509, 'L4SmtpBufferSize', 'Int32', '1', 'log4net events per log e-mail');
CALL spConfigSet(510, 'L4SmtpEnableSsl', 'Boolean', '0', 'log4net SMTP over SSL');
CALL spConfigSet(511, 'L4SmtpFrom', 'String', 'sspr-log@ssprtest.local', 'Sender of the log e-mails');
CALL spConfigSet(512, 'L4SmtpPassword', 'String', '', 'log4net SMTP password');
CALL spConfigSet(513, 'L4SmtpPort', 'Int32', '2525', 'log4net SMTP port');
CALL spConfigSet(514, 'L4SmtpPriority', 'String', 'Normal', 'Priority of the log e-mails (Low, Normal, High)');
CALL spConfigSet(515, 'L4SmtpReplyTo', 'String', '', 'Reply-to of the log e-mails');
CALL spConfigSet(516, 'L4SmtpHost', 'String', '127.0.0.1', 'log4net SMTP server');
CALL spConfigSet(517, 'L4SmtpSubject', 'String', 'SSPR log', 'Subject of the log e-mails');
CALL spConfigSet(518, 'L4SmtpUsername', 'String', '', 'log4net SMTP user name');
CALL spConfigSet(519, 'L4SmtpThresholdWeb', 'String', 'Error', 'log4net level of the log e-mails');
CALL spConfigSet(520, 'L4EventApplicationName', 'String', 'SSPRWeb', 'log4net event log source');
CALL spConfigSet(521, 'L4EventLogName', 'String', 'Application', 'log4net event log');
CALL spConfigSet(522, 'L4EventLogThresholdWeb', 'String', 'Warn', 'log4net level of the event log');
CALL spConfigSet(600, 'DefaultDomainID', 'Int32', '1', 'Domain selected at first: position (from 1) in the list of enabled domains');
CALL spConfigSet(601, 'DomSepChrs', 'String', '\\', 'Characters that separate domain and user name');
CALL spConfigSet(700, 'MinQuestions', 'Int32', '3', 'Questions a user must enrol before a reset is possible');
CALL spConfigSet(701, 'MaxQuestions', 'Int32', '6', 'Most questions a user may enrol');
CALL spConfigSet(702, 'MinAnswers', 'Int32', '2', 'Right answers needed for a reset');
CALL spConfigSet(703, 'AllowHints', 'Boolean', '1', 'Users may store a hint with each answer');
CALL spConfigSet(704, 'AllowCustomQuestions', 'Boolean', '1', 'Users may write their own questions');
CALL spConfigSet(800, 'CentralServer', 'String', '127.0.0.1', 'Host of the central service');
CALL spConfigSet(801, 'CentralServerPort', 'Int32', '7890', 'Port of the central service');
CALL spConfigSet(802, 'SessionTimeoutMins', 'Int32', '20', 'Session timeout, minutes');
CALL spConfigSet(803, 'UsernameValidationRegex', 'String', '^[A-Za-z0-9._@-]{1,64}$', 'Pattern a user name must match');
CALL spConfigSet(804, 'WebpagesHTTPSRoot', 'String', '', 'Absolute https root of the pages; blank = the request''s own address');
CALL spConfigSet(805, 'AccountWarningDisplay', 'Int32', '0', 'Setup page account warnings: 0 own panel, 1 merged with the instructions');
CALL spConfigSet(806, 'SessionWarningDisplay', 'Int32', '0', 'Setup page session warnings: 0 own panel, 1 merged with the instructions');


-- The test domain: ContextType 1 (Domain), ContextOptions 1 (Negotiate), no service account.
CALL spDomainSet('SSPRTEST', 1, 1, 1, '127.0.0.1', 389, 'DC=ssprtest,DC=local', '', '');
INSERT INTO DomainAliases (Disabled, DisplayOrder, `Alias`, DomainID, CreateTime, ModifyTime)
    SELECT 0, 1, 'ssprtest.local', d.ID, NOW(), NOW() FROM Domains d WHERE d.DomainName = 'SSPRTEST';

INSERT INTO CannedQuestions (Question, Disabled, DisplayOrder, UsedCount, ModQuest, ModDisab, ModDispOrd, ModUsed, CreateTime) VALUES
    ('What was the name of your first pet?', 0, 1, 0, NOW(), NOW(), NOW(), NOW(), NOW()),
    ('In which city were you born?', 0, 2, 0, NOW(), NOW(), NOW(), NOW(), NOW()),
    ('What was the name of your first school?', 0, 3, 0, NOW(), NOW(), NOW(), NOW(), NOW()),
    ('What is your mother''s maiden name?', 0, 4, 0, NOW(), NOW(), NOW(), NOW(), NOW()),
    ('What was the make of your first car?', 0, 5, 0, NOW(), NOW(), NOW(), NOW(), NOW()),
    ('What is the name of the street you grew up on?', 0, 6, 0, NOW(), NOW(), NOW(), NOW(), NOW()),
    ('What was your childhood nickname?', 0, 7, 0, NOW(), NOW(), NOW(), NOW(), NOW()),
    ('Who was your favourite teacher?', 0, 8, 0, NOW(), NOW(), NOW(), NOW(), NOW());

-- udpGetEmailSettings: first the AppConfig.NumNonEmailStrings (10) other strings, in AppConfig.EmailStrings order;
-- then the e-mail strings "Email=<key>_<part>", each key's rows together (AppConfig.EmailStrDict(key), up to 30).
-- Gbl.GetSettingsEmails needs the total row count to be a multiple of 10: 10 + 20 keys x 2 rows.
INSERT INTO EmailSettings (Name, Value) VALUES
    ('AlertSubjectPrefix', 'SSPR: '),
    ('AlertGreeting', 'Hello {0},'),
    ('AlertIntro', 'This is a message from the self-service password reset site about the account {1}\\{0}.'),
    ('AlertClosing', 'If this was not you, please contact the help desk at once.'),
    ('AlertSignature', 'The self-service password reset site'),
    ('AlertFooter', 'This message was sent automatically; please do not reply to it.'),
    ('AlertTimeFormat', 'yyyy-MM-dd HH:mm:ss'),
    ('AlertIpAddressText', 'Request from address {0}'),
    ('AdminSubjectPrefix', 'SSPR administrator: '),
    ('AdminGreeting', 'Hello administrator,'),
    ('Email=ResetButton-Click_Lockout_Email_Subject', 'Password reset locked out'),
    ('Email=ResetButton-Click_Lockout_Email_Body', 'Too many tries were made to reset the password of your account; further tries are blocked for a while.'),
    ('Email=Setup-Load_Lockout_Email_Subject', 'Security question setup locked out'),
    ('Email=Setup-Load_Lockout_Email_Body', 'Too many failed logins were made to the security question setup of your account; further logins are blocked for a while.'),
    ('Email=SecurityQuestion_Shown_Email_Subject', 'Security question shown'),
    ('Email=SecurityQuestion_Shown_Email_Body', 'A security question of your account was shown during a password reset.'),
    ('Email=SecurityQuestion_Pass_Email_Subject', 'Security questions answered'),
    ('Email=SecurityQuestion_Pass_Email_Body', 'The security questions of your account were answered correctly during a password reset.'),
    ('Email=SecurityQuestion_Fail_Email_Subject', 'Security question answered wrongly'),
    ('Email=SecurityQuestion_Fail_Email_Body', 'A security question of your account was answered wrongly during a password reset.'),
    ('Email=SQ-Load_Session_RepeatLockout_Email_Subject', 'Password reset still locked out'),
    ('Email=SQ-Load_Session_RepeatLockout_Email_Body', 'Another try was made to reset the password of your account while resets are blocked.'),
    ('Email=SQ-Load_Session_Lockout_Email_Subject', 'Password reset locked out'),
    ('Email=SQ-Load_Session_Lockout_Email_Body', 'Too many wrong answers were given to the security questions of your account; further tries are blocked for a while.'),
    ('Email=SQ-LockUserOut_Email_Subject', 'Account locked out of password reset'),
    ('Email=SQ-LockUserOut_Email_Body', 'Your account is locked out of the password reset for a while after too many wrong answers.'),
    ('Email=SetupLogin2-Load_RepeatLockout_Email_Subject', 'Security question setup still locked out'),
    ('Email=SetupLogin2-Load_RepeatLockout_Email_Body', 'Another login to the security question setup of your account was tried while logins are blocked.'),
    ('Email=SetupLogin2-Load_Lockout_Email_Subject', 'Security question setup locked out'),
    ('Email=SetupLogin2-Load_Lockout_Email_Body', 'Too many failed logins were made to the security question setup of your account.'),
    ('Email=SetupLogin1-ButtonClick_Email_Subject', 'Security question setup login'),
    ('Email=SetupLogin1-ButtonClick_Email_Body', 'Someone started a login to the security question setup of your account.'),
    ('Email=SetupLogin2-ButtonClick_Lockout_Email_Subject', 'Security question setup locked out'),
    ('Email=SetupLogin2-ButtonClick_Lockout_Email_Body', 'A wrong password was given too often at the security question setup of your account.'),
    ('Email=SetupLogin2-ButtonClick_RepeatLockout_Email_Subject', 'Security question setup still locked out'),
    ('Email=SetupLogin2-ButtonClick_RepeatLockout_Email_Body', 'Another password was given at the security question setup of your account while logins are blocked.'),
    ('Email=NewPassword-AccountUnlocked_Email_Subject', 'Account unlocked'),
    ('Email=NewPassword-AccountUnlocked_Email_Body', 'Your account was unlocked through the self-service password reset site.'),
    ('Email=NewPassword-PasswordChanged_Email_Subject', 'Password changed'),
    ('Email=NewPassword-PasswordChanged_Email_Body', 'The password of your account was changed through the self-service password reset site.'),
    ('Email=Setup-SQDeleted_Email_Subject', 'Security question deleted'),
    ('Email=Setup-SQDeleted_Email_Body', 'A security question of your account was deleted.'),
    ('Email=Setup-PreparedQuestionAdded_Email_Subject', 'Security question added'),
    ('Email=Setup-PreparedQuestionAdded_Email_Body', 'A prepared security question was added to your account.'),
    ('Email=Setup-OwnQuestionAdded_Email_Subject', 'Security question added'),
    ('Email=Setup-OwnQuestionAdded_Email_Body', 'A security question of your own was added to your account.'),
    ('Email=Setup-UpdateEmail_Email_Subject', 'Additional e-mail address changed'),
    ('Email=Setup-UpdateEmail_Email_Body', 'The additional e-mail address of your account was changed.'),
    ('Email=SetupLogin2-LoginFail_Email_Subject', 'Security question setup login failed'),
    ('Email=SetupLogin2-LoginFail_Email_Body', 'A wrong password was given at the security question setup of your account.');
