-- Stand-in for the practice database (SQL Server), which is not to be had here: the plainest
-- MariaDB tables and the stored procedures that KHMaintainClientContact and MaritalStatus call.
-- Each procedure takes its parameters in the order the code passes them.

CREATE TABLE Matters (
    Code VARCHAR(10) NOT NULL PRIMARY KEY,
    ClientCode VARCHAR(10) NOT NULL
);

CREATE TABLE ClientContacts (
    ClientCode VARCHAR(10) NOT NULL,
    ContactNumber INT NOT NULL,
    Address VARCHAR(500), Initials VARCHAR(10), FullName VARCHAR(100), Salutation VARCHAR(100),
    Title VARCHAR(20), County VARCHAR(50), EmailAddress VARCHAR(100), FaxNumber VARCHAR(30),
    FirstName VARCHAR(50), HomePhone VARCHAR(30), Mobile VARCHAR(30), Occupation VARCHAR(50),
    PostalCode VARCHAR(20), DXREF VARCHAR(50), PPSNumber VARCHAR(20), Surname VARCHAR(50),
    WorkPhone VARCHAR(30), BankName VARCHAR(100), BankAddress VARCHAR(500), BankSortCode VARCHAR(20),
    BankAccNo VARCHAR(30), IBAN VARCHAR(40), BIC VARCHAR(20), BankType CHAR(1), MStatus VARCHAR(10),
    DOB DATE, DateofDeath DATE, MarriageDate DATE,
    PRIMARY KEY (ClientCode, ContactNumber)
);

CREATE TABLE MaritalStatuses (
    Code VARCHAR(10) NOT NULL PRIMARY KEY,
    MaritialStatus VARCHAR(50) NOT NULL
);

INSERT INTO MaritalStatuses (Code, MaritialStatus) VALUES
    ('S', 'Single'), ('M', 'Married'), ('P', 'Separated'), ('D', 'Divorced'), ('W', 'Widowed'),
    ('C', 'Civil Partnership');

DELIMITER //

-- Text of one attribute of the XML that the dialog sends, with the XML escapes undone.
CREATE FUNCTION XmlAttribute(pXML TEXT, pPath VARCHAR(100)) RETURNS TEXT DETERMINISTIC
    RETURN REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(ExtractValue(pXML, pPath),
        '&lt;', '<'), '&gt;', '>'), '&quot;', '"'), '&apos;', ''''), '&#xD;', '\r'), '&#xA;', '\n'),
        '&amp;', '&')//

-- Search: <search><andor><andorfield name="code" andor="and" search="..."/></andor></search>
CREATE PROCEDURE ky_NETSPXMLMatterSearch2(IN pSearch TEXT)
BEGIN
    SELECT Code, ClientCode FROM Matters
    WHERE Code = XmlAttribute(pSearch, '//andorfield[@name="code"]/@search');
END//

-- Copies the contact with this email to client pNewCase as its next contact number; no row when
-- no contact has that email.
CREATE PROCEDURE ky_NETSPCopyClientContactByEmailToNewClient(IN pEmailAddress VARCHAR(100), IN pNewCase VARCHAR(10))
BEGIN
    DECLARE nNext INT;
    DECLARE nCopied INT;
    SELECT COALESCE(MAX(ContactNumber), 0) + 1 INTO nNext FROM ClientContacts WHERE ClientCode = pNewCase;
    INSERT INTO ClientContacts
    SELECT pNewCase, nNext, Address, Initials, FullName, Salutation, Title, County, EmailAddress,
           FaxNumber, FirstName, HomePhone, Mobile, Occupation, PostalCode, DXREF, PPSNumber, Surname,
           WorkPhone, BankName, BankAddress, BankSortCode, BankAccNo, IBAN, BIC, BankType, MStatus,
           DOB, DateofDeath, MarriageDate
    FROM ClientContacts WHERE pEmailAddress <> '' AND EmailAddress = pEmailAddress
    ORDER BY ClientCode, ContactNumber LIMIT 1;
    SET nCopied = ROW_COUNT();
    SELECT nNext AS AddedClientContactNumber FROM DUAL WHERE nCopied > 0;
END//

CREATE PROCEDURE ky_NETCONFetchOtherContactDetails2(IN pClientCode VARCHAR(10), IN pCLNUMCONTACT INT)
BEGIN
    SELECT * FROM ClientContacts WHERE ClientCode = pClientCode AND ContactNumber = pCLNUMCONTACT;
END//

CREATE PROCEDURE ky_NETCONFetchMaritalStatus(IN pAssociateCode VARCHAR(10))
BEGIN
    SELECT Code, MaritialStatus FROM MaritalStatuses ORDER BY Code;
END//

-- XML: <CC CLCODE=".." CLNUMCONTACT=".." .../>. Without CLNUMCONTACT the contact is added as the
-- client's next contact number, and that number is returned; with it, that contact is updated.
-- Dates come as yyyyMMdd; a missing one is no date.
CREATE PROCEDURE ky_NETSPXMLSaveClientContact(IN pXML TEXT)
BEGIN
    DECLARE sClientCode VARCHAR(10) DEFAULT XmlAttribute(pXML, '/CC/@CLCODE');
    DECLARE nNumber INT DEFAULT NULLIF(XmlAttribute(pXML, '/CC/@CLNUMCONTACT'), '');
    DECLARE bAdd BOOLEAN DEFAULT nNumber IS NULL;
    IF bAdd THEN
        SELECT COALESCE(MAX(ContactNumber), 0) + 1 INTO nNumber FROM ClientContacts WHERE ClientCode = sClientCode;
        INSERT INTO ClientContacts (ClientCode, ContactNumber) VALUES (sClientCode, nNumber);
    END IF;
    UPDATE ClientContacts SET
        Initials = XmlAttribute(pXML, '/CC/@CLINITS'), Title = XmlAttribute(pXML, '/CC/@CLTITLE'),
        FullName = XmlAttribute(pXML, '/CC/@CLNAMECON'), FirstName = XmlAttribute(pXML, '/CC/@FIRSTNAME'),
        Surname = XmlAttribute(pXML, '/CC/@SURNAME'), Salutation = XmlAttribute(pXML, '/CC/@CLSALUTE'),
        PPSNumber = XmlAttribute(pXML, '/CC/@PPSNo'), Address = XmlAttribute(pXML, '/CC/@Address'),
        County = XmlAttribute(pXML, '/CC/@County'), PostalCode = XmlAttribute(pXML, '/CC/@PostalCode'),
        DXREF = XmlAttribute(pXML, '/CC/@DXREF'), HomePhone = XmlAttribute(pXML, '/CC/@HomePhone'),
        WorkPhone = XmlAttribute(pXML, '/CC/@WorkPhone'), FaxNumber = XmlAttribute(pXML, '/CC/@FaxNumber'),
        Mobile = XmlAttribute(pXML, '/CC/@Mobile'), EmailAddress = XmlAttribute(pXML, '/CC/@EmailAddress'),
        Occupation = XmlAttribute(pXML, '/CC/@Occupation'), BankName = XmlAttribute(pXML, '/CC/@BankName'),
        BankAddress = XmlAttribute(pXML, '/CC/@BankAddress'), BankSortCode = XmlAttribute(pXML, '/CC/@BankSortCode'),
        BankAccNo = XmlAttribute(pXML, '/CC/@BankAccNo'), IBAN = XmlAttribute(pXML, '/CC/@IBAN'),
        BIC = XmlAttribute(pXML, '/CC/@BIC'), BankType = NULLIF(XmlAttribute(pXML, '/CC/@BankType'), ''),
        MStatus = NULLIF(XmlAttribute(pXML, '/CC/@MartialStatus'), ''),
        DOB = STR_TO_DATE(NULLIF(XmlAttribute(pXML, '/CC/@Dob'), ''), '%Y%m%d'),
        DateofDeath = STR_TO_DATE(NULLIF(XmlAttribute(pXML, '/CC/@DateofDeath'), ''), '%Y%m%d'),
        MarriageDate = STR_TO_DATE(NULLIF(XmlAttribute(pXML, '/CC/@MarrigeDate'), ''), '%Y%m%d')
    WHERE ClientCode = sClientCode AND ContactNumber = nNumber;
    IF bAdd THEN
        SELECT nNumber AS AddedClientContactNumber;
    END IF;
END//

CREATE PROCEDURE ky_NETCONDeleteOtherContacts(IN pClientCode VARCHAR(20), IN pNumContact INT, OUT pResult VARCHAR(10))
BEGIN
    DELETE FROM ClientContacts WHERE ClientCode = pClientCode AND ContactNumber = pNumContact;
    SET pResult = ROW_COUNT();
END//

DELIMITER ;
