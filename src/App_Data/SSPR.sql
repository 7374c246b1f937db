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
