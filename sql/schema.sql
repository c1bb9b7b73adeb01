CREATE TABLE dokument (Dokumentid VARCHAR(50) PRIMARY KEY, Partnernr VARCHAR(50), Datum DATETIME);
CREATE TABLE dokumentinfo (dokumentinfonr INT AUTO_INCREMENT PRIMARY KEY, Dokumentid VARCHAR(50), Feldwert VARCHAR(255), Mitarbeiternr INT);
CREATE TABLE doks (DokumentID VARCHAR(50) PRIMARY KEY, Dokument LONGBLOB);
CREATE TABLE covid_mail (id INT AUTO_INCREMENT PRIMARY KEY, Empfaenger VARCHAR(255), erstelltam DATETIME);
CREATE VIEW View_Covid_Mail AS SELECT * FROM covid_mail;
DELIMITER //
-- fnkt 1 finds documents, fnkt 2 stores a document's value (param3: 0 insert, 1 update)
CREATE PROCEDURE sp_plugin_dokwert_korrektur(fnkt INT, param1 VARCHAR(255), param2 VARCHAR(255), param3 VARCHAR(255),
  param4 VARCHAR(255), param5 VARCHAR(255), OUT keyvalue INT, OUT ReturnCode INT)
BEGIN
  DECLARE n INT;
  SET keyvalue = 0, ReturnCode = 0;
  IF fnkt = 1 THEN
    SELECT d.Dokumentid, d.Partnernr, d.Datum, i.dokumentinfonr, i.Feldwert
    FROM dokument d LEFT JOIN dokumentinfo i ON i.Dokumentid = d.Dokumentid
    WHERE (param1 = '' OR d.Partnernr = param1) AND (param2 = '' OR d.Dokumentid = param2)
      AND (param3 = '' OR DATE(d.Datum) = param3) AND (param4 <> '1' OR i.dokumentinfonr IS NULL)
    ORDER BY d.Dokumentid;
  ELSEIF param3 = '0' THEN
    INSERT INTO dokumentinfo (Dokumentid, Feldwert, Mitarbeiternr) VALUES (param1, param2, param5);
    SET keyvalue = LAST_INSERT_ID();
  ELSE
    SELECT COUNT(*), IFNULL(MAX(dokumentinfonr), param4) INTO n, keyvalue FROM dokumentinfo WHERE Dokumentid = param1;
    IF n > 1 THEN SET ReturnCode = 1;
    ELSE UPDATE dokumentinfo SET Feldwert = param2, Mitarbeiternr = param5 WHERE Dokumentid = param1;
    END IF;
  END IF;
END //
