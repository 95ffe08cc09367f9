-- The main database's tables and procedures, in MariaDB's dialect. It can be loaded again: it
-- keeps the rows that are there.

CREATE TABLE IF NOT EXISTS tblRequest (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    Request_XML LONGTEXT NOT NULL,
    Interface_Mode INT NOT NULL,
    Integration_Type INT NOT NULL,
    Request_CreatedFrom VARCHAR(100) NOT NULL,
    CoreBankingSecureParam VARCHAR(500) NULL,
    PrimaryIdentifierParam VARCHAR(500) NULL,
    Interface_Name VARCHAR(100) NOT NULL DEFAULT '',
    SubtypeID VARCHAR(100) NOT NULL DEFAULT '',
    Is_Pending INT NOT NULL DEFAULT 1,
    Pick_Token CHAR(36) NULL
);

CREATE TABLE IF NOT EXISTS tblSecureKeyData (
    SecureKey VARCHAR(100) PRIMARY KEY,
    UserName VARCHAR(200) NOT NULL,
    Password VARCHAR(500) NOT NULL
);

DELIMITER //

-- Marks the pending requests that the arguments select (NULL: no filter; recordcount NULL or
-- below 1: no limit) as no longer pending, then returns them in ID order and their distinct
-- Request_CreatedFrom values. A failure answers with one row of ErrorNumber and ErrorMessage.
CREATE OR REPLACE PROCEDURE UspPickPendingRequest(IN recordcount INT, IN RequestId INT, IN InterfaceName VARCHAR(100), IN SubInterface VARCHAR(100))
BEGIN
    DECLARE vToken CHAR(36) DEFAULT UUID();
    DECLARE EXIT HANDLER FOR SQLEXCEPTION
    BEGIN
        GET DIAGNOSTICS CONDITION 1 @ErrorNumber = MYSQL_ERRNO, @ErrorMessage = MESSAGE_TEXT;
        SELECT @ErrorNumber AS ErrorNumber, @ErrorMessage AS ErrorMessage;
    END;
    IF recordcount IS NULL OR recordcount < 1 THEN
        SET recordcount = 2147483647;
    END IF;
    UPDATE tblRequest SET Is_Pending = 0, Pick_Token = vToken
     WHERE Is_Pending = 1 AND (RequestId IS NULL OR ID = RequestId)
       AND (InterfaceName IS NULL OR Interface_Name = InterfaceName)
       AND (SubInterface IS NULL OR SubtypeID = SubInterface)
     ORDER BY ID LIMIT recordcount;
    SELECT ID, Request_XML, Interface_Mode, Integration_Type, Request_CreatedFrom, CoreBankingSecureParam,
           PrimaryIdentifierParam, Interface_Name, SubtypeID
      FROM tblRequest WHERE Pick_Token = vToken ORDER BY ID;
    SELECT DISTINCT Request_CreatedFrom FROM tblRequest WHERE Pick_Token = vToken ORDER BY Request_CreatedFrom;
END//

CREATE OR REPLACE PROCEDURE UspGetPendingRequest(IN CoreBankCompatibilityMode INT, IN recordcount INT, IN RequestId INT)
BEGIN
    CALL UspPickPendingRequest(recordcount, RequestId, NULL, NULL);
END//

CREATE OR REPLACE PROCEDURE UspGetPendingRequest_SubInterface(IN CoreBankCompatibilityMode INT, IN recordcount INT, IN Interface VARCHAR(100), IN SubInterface VARCHAR(100))
BEGIN
    CALL UspPickPendingRequest(recordcount, NULL, Interface, SubInterface);
END//

CREATE OR REPLACE PROCEDURE Usp_GetInterfaceNameWithSubType()
BEGIN
    SELECT DISTINCT Interface_Name, SubtypeID FROM tblRequest WHERE Is_Pending = 1 ORDER BY Interface_Name, SubtypeID;
END//

DELIMITER ;
